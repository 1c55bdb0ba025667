' Pulls messages from one mail folder of a shared mailbox through Microsoft Graph and stores their
' accepted file attachments on disk. It can also save a raw message backup, merge the attachments
' and message body into PDFs, mark messages as read, move or delete them, send an auto reply, and
' purge old messages from the move-to folder. DownloadGraphMailAsync drives the whole flow: it
' calls BuildGraphClient first, which fills the shared GraphServiceClient field that every later
' call uses, and it uses RemoveUnwantedChar to clean attachment names before they go into file
' paths. Per-message values such as OutgoingSMTPsubject, OutgoingSMTPbody, SuccessMail,
' AttachmentFileCount and MailUID live in shared fields that are set before the calls that follow
' them for the same message. ReadyForNextRow is set to "1" on every way out of the download.
Imports Azure.Core
Imports Azure.Identity
Imports Microsoft.Graph
Imports Microsoft.Graph.Models
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Kiota.Authentication.Azure
Imports Microsoft.Graph.Users.Item.Messages.Item.Move
Imports System.ServiceProcess

Public Class Graph

    ''' <summary>
    ''' Builds a ClientSecretCredential from eMailServer, eMailUsername and eMailPassword, which
    ''' fill the tenant, client id and secret positions of that constructor, and wraps it in a Graph
    ''' client. The client is assigned to the shared GraphServiceClient field as well as returned,
    ''' so it must run before any other Graph call here, and each call replaces the previous client.
    ''' </summary>
    Private Shared Function BuildGraphClient()
        Dim SecretCredential = New ClientSecretCredential(
        eMailServer, eMailUsername, eMailPassword)
        GraphServiceClient = New GraphServiceClient(New AzureIdentityAuthenticationProvider(SecretCredential))
        Return GraphServiceClient
    End Function

    ''' <summary>
    ''' Keeps only word characters, dots, at signs and hyphens. For example, "my scan (1).pdf"
    ''' becomes "myscan1.pdf". If the regex times out, the result is an empty string, so callers
    ''' then get a path made only of the folder and GUID parts.
    ''' </summary>
    Public Shared Function RemoveUnwantedChar(ByVal strIn As String) As String
        Dim result As String
        Try
            result = Regex.Replace(strIn, "[^\w\.@-]", "")
        Catch e As RegexMatchTimeoutException
            result = String.Empty
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it, and the method runs on its own after
    ''' the first Await. Callers can only see that it has finished through ReadyForNextRow.
    ''' </summary>
    Public Shared Async Sub DownloadGraphMailAsync()
        WriteToLogFile("Start Graph download from profile " & emailProfileName)
        Try
            BuildGraphClient()
            Dim FolderId As String = InboxFolderID
            Dim EmailMoveToFolder As String = emailMoveToFolderID

            Dim ResultOBJ
            ' Without an inbox folder id no request can be built, so the run ends here.
            ' ReadyForNextRow is set by hand because Exit Sub skips the assignment at the end of
            ' the method.
            If FolderId Is Nothing Then
                WriteToLogFile("Could not get FolderID, skip importing")
                ReadyForNextRow = "1"
                Exit Sub
            Else
                WriteToLogFile("Get all email from " & SharedMailboxEmail)
                ' "Unseen" asks Graph only for messages whose isRead is not true, and "Seen" only
                ' for those whose isRead is not false. Any other value applies no filter.
                If eMailfilter = "Unseen" Then 'only get unseen email
                    WriteToLogFile("emailfilter is set to 'Unseen'")
                    ResultOBJ = Await GraphServiceClient.Users(SharedMailboxEmail).MailFolders(FolderId).Messages.GetAsync(Sub(requestConfiguration)
                                                                                                                               requestConfiguration.QueryParameters.Filter = "isRead ne True"
                                                                                                                           End Sub)
                ElseIf eMailfilter = "Seen" Then 'only process seen email
                    WriteToLogFile("emailfilter is set to 'Seen'")
                    ResultOBJ = Await GraphServiceClient.Users(SharedMailboxEmail).MailFolders(FolderId).Messages.GetAsync(Sub(requestConfiguration)
                                                                                                                               requestConfiguration.QueryParameters.Filter = "isRead ne false"
                                                                                                                           End Sub)
                Else 'No filter, get all email
                    WriteToLogFile("emailfilter is set to 'All'")
                    ResultOBJ = Await GraphServiceClient.Users(SharedMailboxEmail).MailFolders(FolderId).Messages.GetAsync()
                End If

                ' ResultOBJ has no declared type, so Value is resolved late-bound. Only the
                ' messages in this single response are processed, and no next-page link is
                ' followed.
                Dim MailList As List(Of Message) = ResultOBJ.Value
                For Each mailItem As Message In MailList
                    Dim tmpattachmentFilesList As New ArrayList
                    ' A missing subject is replaced with the text "Nothing", so the log line and
                    ' the later reply always have a subject string.
                    If mailItem.Subject = Nothing Then
                        OutgoingSMTPsubject = "Nothing"
                    Else
                        OutgoingSMTPsubject = mailItem.Subject
                    End If
                    WriteToLogFile("Subject: " & OutgoingSMTPsubject)

                    WriteToLogFile("From: " & mailItem.From.EmailAddress.Address.ToString())
                    ' The sender's address is stored as the outgoing "to" address, so any reply
                    ' sent later for this message goes to its sender.
                    OutgoingSMTPtoAddress = mailItem.From.EmailAddress.Address.ToString()

                    WriteToLogFile("Sent: " & mailItem.SentDateTime.ToString())
                    OutgoingSMTPsentdate = mailItem.SentDateTime.ToString()

                    ' MailtoAddress is overwritten on each pass, so after the loop it holds the
                    ' last To recipient only.
                    For Each toRecipient As Recipient In mailItem.ToRecipients
                        WriteToLogFile("To: " & toRecipient.EmailAddress.Address.ToString())
                        MailtoAddress = toRecipient.EmailAddress.Address
                    Next

                    WriteToLogFile("Try to get bodytext")
                    OutgoingSMTPbody = mailItem.Body.Content
                    ' Collects an OK or NG status for each attachment. SendAutoReplyTemplate
                    ' receives this list when the message has more than one attachment.
                    Dim mailAttachmentFiles As New AttachmentFiles
                    mailAttachmentFiles.FileNameHeader = "File Names"
                    mailAttachmentFiles.FileStatusHeader = "Status"

                    ' The backup is enabled only when this registry value is "1". The file is
                    ' named with a yyyyMMdd_ date prefix, a GUID and .eml, inside a folder per
                    ' profile. A failed backup is logged and does not stop processing of the
                    ' message.
                    If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then  'Save email on disk - NOT a spool file 
                        Try
                            WriteToLogFile("Try to save EML file on disk")
                            My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)
                            Dim filePath As String = BackUpeMailPath & emailProfileName & "\" & Format(DateTime.Now, "yyyyMMdd_") & UniqueGUID.myGUID() & ".eml"
                            ' Content.GetAsync returns the message as a raw MIME stream, which is
                            ' copied unchanged into the .eml file.
                            Using DownloadStream As IO.Stream = Await GraphServiceClient.Users(SharedMailboxEmail).Messages(mailItem.Id).Content.GetAsync()
                                Using backupFileStream As New FileStream(filePath, FileMode.Create)
                                    DownloadStream.CopyTo(backupFileStream)
                                End Using
                            End Using
                            WriteToLogFile("Backup email to disk")
                        Catch ex As Exception
                            WriteToLogFile("ERROR:" & ex.Message)
                        End Try
                    End If

                    'Get the attachments of the email message
                    Dim messageAttachmentsResult = Await GraphServiceClient.Users(SharedMailboxEmail).Messages(mailItem.Id).Attachments.GetAsync()
                    Dim messageAttachments As List(Of Attachment) = messageAttachmentsResult.Value
                    ' The attachment count is stored before the loop, and later it decides between
                    ' the template reply and the plain reply.
                    AttachmentFileCount = messageAttachments.Count
                    For Each attItem As Attachment In messageAttachments
                        ' InStrRev gives the 1-based position of the last dot, and Mid takes up to 3
                        ' characters after it. For example, "scan.tiff" gives position 5, Mid(.., 6, 3)
                        ' is "tif", and UCase makes it "TIF". Only file attachments carry bytes to save.
                        If TypeOf attItem Is FileAttachment AndAlso eMailattachmentFile.Contains(UCase(Mid(attItem.Name, InStrRev(attItem.Name, ".") + 1, 3))) Then
                            Dim filePath As String 'file name with path
                            WriteToLogFile("Try downloading file: " & attItem.Name)
                            ' In "Attachments only" mode the file goes straight to the target
                            ' folder. Every other mode stages it in a TMP subfolder so it can be
                            ' converted, merged or moved later. The GUID prefix keeps attachments
                            ' with the same name from overwriting each other.
                            If DownloadOption = "Attachments only" Then
                                filePath = eMailAttachmentPath & UniqueGUID.myGUID() & RemoveUnwantedChar(attItem.Name)
                            Else 'move attachment to temp folder 
                                filePath = eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID() & RemoveUnwantedChar(attItem.Name) 'only filename without return / folder
                                My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                            End If
                            WriteToLogFile("Save correct attachment file to " & filePath)
                            File.WriteAllBytes(filePath, CType(attItem, FileAttachment).ContentBytes)
                            If DownloadOption <> "Attachments only" Then
                                ' The test looks for ".TIF" anywhere in the upper-cased path, so
                                ' ".tiff" files match too.
                                If UCase(filePath).Contains(".TIF") Then 'check if file format is TIF, if yes convert to PDF
                                    WriteToLogFile("Try to convert TIF to PDF")
                                    ' filePath becomes the path returned by TIF2PDF. The index file
                                    ' and the merge list below use that returned path.
                                    filePath = TIF2PDF.TIF2PDF(filePath)
                                End If
                                ' Only staged files join the merge list, so in "Attachments only"
                                ' mode the list stays empty.
                                tmpattachmentFilesList.Add(filePath) 'add filename to list of files per email (if more then one attachment type per email)
                            End If
                            ' SuccessMail stays "1" from the first accepted attachment until it is
                            ' reset at the end of this message.
                            SuccessMail = "1"
                            CreateMailIndexFile(filePath)
                            WriteToLogFile("Add files to list of OK attachments")
                            mailAttachmentFiles.Items.Add(New AttachmentItem(attItem.Name, AttachmentFileStatusOK))
                        Else
                            ' This branch takes attachments that are not files, such as item
                            ' attachments, as well as files whose extension is not accepted. Only
                            ' file attachments can be kept, and only when SaveUnknownAttachment is
                            ' "1".
                            If SaveUnknownAttachment = "1" AndAlso TypeOf attItem Is FileAttachment Then
                                ' Attachment type is not accepted, save it in a different folder
                                WriteToLogFile("Save wrong filetype to " & SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID() & RemoveUnwantedChar(attItem.Name))
                                My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                File.WriteAllBytes(SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID() & RemoveUnwantedChar(attItem.Name), CType(attItem, FileAttachment).ContentBytes)
                            End If
                            WriteToLogFile("Try add " & attItem.Name & " to NG attachments")
                            mailAttachmentFiles.Items.Add(New AttachmentItem(attItem.Name, AttachmentFileStatusNG))
                        End If
                        WriteToLogFile("Get next attachment")
                    Next

                    'Move attachment from TMP to network folder (MERGE or NOT)
                    If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                        WriteToLogFile("Downloadoption = " & DownloadOption)
                    Else
                        ' A fresh MailUID names the body PDF for this message.
                        MailUID = UniqueGUID.myGUID()
                        If TMPmove_merge.IsMergeOption(DownloadOption) Then
                            My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                            ' The tag-stripping regex removes anything between angle brackets. For
                            ' example, "<p>Hi</p>" becomes "Hi". The result is written as a body
                            ' PDF.
                            TIF2PDF.Text2PDF(Regex.Replace(OutgoingSMTPbody, "<[^>]*>", ""), eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If
                        ' The body PDF goes to index 0 for the "first page" option and after the
                        ' last attachment for the "last page" option, which sets its place in the
                        ' merged file.
                        If DownloadOption = "email and attachments in one file (email first page)" Then
                            tmpattachmentFilesList.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf") 'add mail content to collection for merging
                        End If
                        If DownloadOption = "email and attachments in one file (email last page)" Then
                            tmpattachmentFilesList.Insert(tmpattachmentFilesList.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf") 'add mail content to collection for merging
                        End If
                        ' ToArray with GetType(String) produces a String array rather than an
                        ' Object array.
                        TMPmove_merge.MoveMerge(DownloadOption, tmpattachmentFilesList.ToArray(GetType(String)))
                    End If

                    ''''''''''Set emails to 'IsRead'
                    If DoNotSetEmailToSeen = "1" Then
                        WriteToLogFile("leave email seen/unseen")
                    Else
                        WriteToLogFile("Set email to 'IsRead'")
                        ' Wait blocks until the read flag is updated, so the flag is set before
                        ' the message is moved or deleted.
                        GraphServiceClient.Users(SharedMailboxEmail).Messages(mailItem.Id).PatchAsync(New Message With {.IsRead = True}).Wait()
                    End If

                    Try
                        ' If the move or delete fails, only the error is logged, and the auto
                        ' reply below still runs for this message.
                        If emailDeleteMove Then 'Move email to other folder on same server
                            WriteToLogFile("Move email to other folder: " & emailDeleteMoveBox)
                            Await GraphServiceClient.Users(SharedMailboxEmail).Messages(mailItem.Id).Move.PostAsync(New MovePostRequestBody With {.DestinationId = EmailMoveToFolder})

                        Else 'Delete email
                            WriteToLogFile("Delete email from server")
                            GraphServiceClient.Users(SharedMailboxEmail).Messages(mailItem.Id).DeleteAsync().Wait()
                        End If
                    Catch ex As Exception
                        WriteToLogFile("ERROR: " & ex.Message)
                    End Try

                    'Send auto reply to sender 
                    If EnableAutoReply = "1" Then
                        WriteToLogFile("Send an autoreply")
                        ' A message with more than one attachment gets the template reply, which
                        ' lists each attachment's status. A message with zero or one attachment
                        ' gets the plain reply.
                        If AttachmentFileCount > 1 Then
                            SendAutoReplyTemplate(mailAttachmentFiles)
                        Else
                            SendAutoReply()
                        End If
                    Else
                        WriteToLogFile("Do not send an autoreply")
                    End If
                    ' Resetting SuccessMail here keeps one message's success from carrying over to
                    ' the next.
                    SuccessMail = "0"
                    WriteToLogFile("Reset successmail value and goto next mail")

                Next
                ' Delete old email from backup folder
                If emailDeleteMove = True And eMailDelOldBackupFiles = True Then
                    WriteToLogFile("Delete old email from backup = true")
                    If DelBackupFilesDateTime = Nothing Or DelBackupFilesDateTime < Now.Date Then
                        WriteToLogFile("Delete from backup folder: " & emailDeleteMoveBox)
                        ' Result blocks until the folder listing arrives. Only the first page of
                        ' that listing is checked.
                        Dim backupMessagesResult As Object = GraphServiceClient.Users(SharedMailboxEmail).MailFolders(EmailMoveToFolder).Messages.GetAsync().Result
                        For Each itemMessage In backupMessagesResult.Value
                            ' For example, with eMailDelOldBackupDays = 30, messages created more
                            ' than 30 days before the current time are deleted. The members are
                            ' resolved late-bound, because backupMessagesResult is an Object.
                            If itemMessage.createdDateTime < Now.AddDays(-eMailDelOldBackupDays) Then
                                WriteToLogFile("Delete old backupfile with subject:" & itemMessage.Subject)
                                GraphServiceClient.Users(SharedMailboxEmail).Messages(itemMessage.Id).DeleteAsync().Wait()
                            Else
                                WriteToLogFile("Do NOT delete old backupfile with subject:" & itemMessage.Subject & "Email Date: " & itemMessage.createdDateTime.ToString() & " > " & Now.AddDays(-eMailDelOldBackupDays))
                            End If

                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception that is not caught inside the loop ends the whole run, including the
            ' remaining messages. ReadyForNextRow is "1" after either the normal path or this
            ' error path.
            WriteToLogFile("ERROR: " & ex.Message)
            ReadyForNextRow = "1"
        End Try
        ReadyForNextRow = "1"
    End Sub
End Class
