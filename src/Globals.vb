Imports Microsoft.Graph
Imports Microsoft.Graph.Models.ODataErrors

Public Module Globals

    ' Settings of the profile that runs; MailService fills each from the element of its name in Profiles.xml.
    ' eMailServer is the tenant ID, eMailUsername the client ID and eMailPassword the client secret.
    Public eMailServer, eMailUsername, eMailPassword, emailProfileName, SharedMailboxEmail, eMailfilter As String
    Public eMailattachmentFile, eMailAttachmentPath, DownloadOption, SaveUnknownAttachment, SaveUnknownAttachmentPath As String
    Public BackUpeMailPath, DoNotSetEmailToSeen, emailDeleteMoveBox, EnableAutoReply, OutgoingSMTPserver As String
    Public emailDeleteMove, eMailDelOldBackupFiles As Boolean
    Public eMailDelOldBackupDays, OutgoingSMTPport As Integer

    ' Values of the mail that runs
    Public OutgoingSMTPsubject, OutgoingSMTPtoAddress, OutgoingSMTPsentdate, OutgoingSMTPbody, MailtoAddress, MailUID As String
    Public SuccessMail As String = "0"
    Public AttachmentFileCount As Integer

    Public Const AttachmentFileStatusOK As String = "Accepted"
    Public Const AttachmentFileStatusNG As String = "Rejected"
    ' "0" while Graph.DownloadGraphMailAsync runs a profile, "1" when it is done
    Public ReadyForNextRow As String = "1"
    Public DelBackupFilesDateTime As Date
    Public GraphServiceClient As GraphServiceClient

    ''' <summary>
    ''' The ID of the shared mailbox's inbox, or Nothing where Graph has none.
    ''' </summary>
    Public ReadOnly Property InboxFolderID As String
        Get
            Try
                Return GraphServiceClient.Users(SharedMailboxEmail).MailFolders("inbox").GetAsync().GetAwaiter().GetResult().Id
            Catch ex As ODataError
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The ID of the folder whose display name is emailDeleteMoveBox, or Nothing where Graph has none.
    ''' </summary>
    Public ReadOnly Property emailMoveToFolderID As String
        Get
            Try
                Return GraphServiceClient.Users(SharedMailboxEmail).MailFolders.GetAsync(Sub(requestConfiguration) requestConfiguration.QueryParameters.Filter = "displayName eq '" & Replace(emailDeleteMoveBox, "'", "''") & "'").GetAwaiter().GetResult().Value.FirstOrDefault()?.Id
            Catch ex As ODataError
                Return Nothing
            End Try
        End Get
    End Property

    Public Sub WriteToLogFile(ByVal Text As String)
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eMailService.log"), Format(Now, "yyyy-MM-dd HH:mm:ss ") & Text & vbCrLf)
    End Sub
End Module
