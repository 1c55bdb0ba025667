Imports PdfSharpCore.Drawing
Imports PdfSharpCore.Drawing.Layout
Imports PdfSharpCore.Pdf
Imports PdfSharpCore.Pdf.IO
Imports SixLabors.ImageSharp

Public Module UniqueGUID
    Public Function myGUID() As String
        Return Guid.NewGuid().ToString("N")
    End Function
End Module

' The files of one mail with their status, for the table of the template auto-reply
Public Class AttachmentFiles
    Public FileNameHeader, FileStatusHeader As String
    Public Items As New List(Of AttachmentItem)
End Class

Public Class AttachmentItem
    Public Name, Status As String

    Public Sub New(ByVal Name As String, ByVal Status As String)
        Me.Name = Name
        Me.Status = Status
    End Sub
End Class

Public Module TIF2PDF

    ''' <summary>
    ''' Writes the TIF at daFile as a PDF with one page for each TIFF page, deletes the TIF and
    ''' returns the PDF's path.
    ''' </summary>
    Public Function TIF2PDF(ByVal daFile As String) As String
        Dim daEnd As String = Path.ChangeExtension(daFile, ".pdf")
        Using Tif = Image.Load(daFile), Document As New PdfDocument
            For FrameIndex = 0 To Tif.Frames.Count - 1
                Dim Png As New MemoryStream
                Tif.Frames.CloneFrame(FrameIndex).SaveAsPng(Png)
                Dim Page = Document.AddPage()
                Using Picture = XImage.FromStream(Function() New MemoryStream(Png.ToArray()))
                    Page.Width = Picture.PointWidth
                    Page.Height = Picture.PointHeight
                    Using Graphics = XGraphics.FromPdfPage(Page)
                        Graphics.DrawImage(Picture, 0, 0)
                    End Using
                End Using
            Next
            Document.Save(daEnd)
        End Using
        File.Delete(daFile)
        Return daEnd
    End Function

    ''' <summary>
    ''' Writes the text on one page of a new PDF at daEnd.
    ''' </summary>
    Public Sub Text2PDF(ByVal Text As String, ByVal daEnd As String)
        Using Document As New PdfDocument
            Dim Page = Document.AddPage()
            Using Graphics = XGraphics.FromPdfPage(Page)
                Call New XTextFormatter(Graphics).DrawString(Text, New XFont("DejaVu Sans", 11), XBrushes.Black, New XRect(50, 50, Page.Width.Point - 100, Page.Height.Point - 100))
            End Using
            Document.Save(daEnd)
        End Using
    End Sub
End Module

Public Module TMPmove_merge

    ''' <summary>
    ''' Merges the PDFs in daFiles, in their order, into one PDF in eMailAttachmentPath for the two
    ''' "email and attachments in one file" options, else moves each there, with its index file.
    ''' </summary>
    Public Sub MoveMerge(ByVal daOption As String, ByVal daFiles() As String)
        If IsMergeOption(daOption) Then
            Dim daEnd As String = eMailAttachmentPath & UniqueGUID.myGUID() & ".pdf"
            WriteToLogFile("Merge " & daFiles.Length & " files to " & daEnd)
            Using Document As New PdfDocument
                For Each daFile In daFiles
                    Using Part = PdfReader.Open(daFile, PdfDocumentOpenMode.Import)
                        For Each Page In Part.Pages
                            Document.AddPage(Page)
                        Next
                    End Using
                    File.Delete(daFile)
                    File.Delete(daFile & ".idx")
                Next
                Document.Save(daEnd)
            End Using
            CreateMailIndexFile(daEnd)
        Else
            For Each daFile In daFiles
                WriteToLogFile("Move " & daFile & " to " & eMailAttachmentPath)
                File.Move(daFile, eMailAttachmentPath & Path.GetFileName(daFile))
                File.Move(daFile & ".idx", eMailAttachmentPath & Path.GetFileName(daFile) & ".idx")
            Next
        End If
    End Sub

    ' True for "email and attachments in one file (email first page)" and "(email last page)"
    Public Function IsMergeOption(ByVal daOption As String) As Boolean
        Return daOption Like "email and attachments in one file (email * page)"
    End Function

    ''' <summary>
    ''' Writes daFile & ".idx" with the mail's values, one "name=value" line each.
    ''' </summary>
    Public Sub CreateMailIndexFile(ByVal daFile As String)
        File.WriteAllLines(daFile & ".idx", {"From=" & OutgoingSMTPtoAddress, "To=" & MailtoAddress, "Subject=" & OutgoingSMTPsubject, "Sent=" & OutgoingSMTPsentdate, "Profile=" & emailProfileName})
    End Sub
End Module
