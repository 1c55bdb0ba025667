Imports System.Net.Mail

Public Module AutoReply

    ''' <summary>
    ''' Tells the sender whether the attachment of the mail was accepted.
    ''' </summary>
    Public Sub SendAutoReply()
        SendReply("")
    End Sub

    ''' <summary>
    ''' As SendAutoReply, with a table of the mail's files and their status.
    ''' </summary>
    Public Sub SendAutoReplyTemplate(ByVal mailAttachmentFiles As AttachmentFiles)
        Dim Table As String = "<table border=""1""><tr><th>" & mailAttachmentFiles.FileNameHeader & "</th><th>" & mailAttachmentFiles.FileStatusHeader & "</th></tr>"
        For Each Item In mailAttachmentFiles.Items
            Table &= "<tr><td>" & Item.Name & "</td><td>" & Item.Status & "</td></tr>"
        Next
        SendReply(Table & "</table>")
    End Sub

    ''' <summary>
    ''' Sends the reply from MailtoAddress to OutgoingSMTPtoAddress; with a table the body is HTML.
    ''' </summary>
    Private Sub SendReply(ByVal Table As String)
        Dim Text As String = "Your email """ & OutgoingSMTPsubject & """ sent " & OutgoingSMTPsentdate & " was received. "
        If SuccessMail = "1" Then
            Text &= "Your attachment was accepted."
        Else
            Text &= "No attachment was accepted. Accepted file types: " & eMailattachmentFile
        End If
        Using Reply As New MailMessage(MailtoAddress, OutgoingSMTPtoAddress, "Re: " & OutgoingSMTPsubject, Text)
            If Table <> "" Then
                Reply.Body = "<p>" & Text & "</p>" & Table
                Reply.IsBodyHtml = True
            End If
            Using Smtp As New SmtpClient(OutgoingSMTPserver, OutgoingSMTPport)
                Smtp.Send(Reply)
            End Using
        End Using
        WriteToLogFile("Autoreply sent to " & OutgoingSMTPtoAddress)
    End Sub
End Module
