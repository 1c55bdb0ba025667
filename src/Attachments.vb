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
    ''' Writes the TIF at tifPath as a PDF with one page for each TIFF page, deletes the TIF and
    ''' returns the PDF's path.
    ''' </summary>
    Public Function TIF2PDF(ByVal tifPath As String) As String
        Dim pdfPath As String = Path.ChangeExtension(tifPath, ".pdf")
        Using Tif = Image.Load(tifPath), Document As New PdfDocument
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
            Document.Save(pdfPath)
        End Using
        File.Delete(tifPath)
        Return pdfPath
    End Function

    ''' <summary>
    ''' Writes the text on one page of a new PDF at pdfPath.
    ''' </summary>
    Public Sub Text2PDF(ByVal Text As String, ByVal pdfPath As String)
        Using Document As New PdfDocument
            Dim Page = Document.AddPage()
            Using Graphics = XGraphics.FromPdfPage(Page)
                Call New XTextFormatter(Graphics).DrawString(Text, New XFont("DejaVu Sans", 11), XBrushes.Black, New XRect(50, 50, Page.Width.Point - 100, Page.Height.Point - 100))
            End Using
            Document.Save(pdfPath)
        End Using
    End Sub
End Module

Public Module TMPmove_merge

    ''' <summary>
    ''' Merges the PDFs in filePaths, in their order, into one PDF in eMailAttachmentPath for the two
    ''' "email and attachments in one file" options, else moves each there, with its index file.
    ''' </summary>
    Public Sub MoveMerge(ByVal optionName As String, ByVal filePaths() As String)
        If IsMergeOption(optionName) Then
            Dim mergedPath As String = eMailAttachmentPath & UniqueGUID.myGUID() & ".pdf"
            WriteToLogFile("Merge " & filePaths.Length & " files to " & mergedPath)
            Using Document As New PdfDocument
                For Each filePath In filePaths
                    Using Part = PdfReader.Open(filePath, PdfDocumentOpenMode.Import)
                        For Each Page In Part.Pages
                            Document.AddPage(Page)
                        Next
                    End Using
                    File.Delete(filePath)
                    File.Delete(filePath & ".idx")
                Next
                Document.Save(mergedPath)
            End Using
            CreateMailIndexFile(mergedPath)
        Else
            For Each filePath In filePaths
                WriteToLogFile("Move " & filePath & " to " & eMailAttachmentPath)
                File.Move(filePath, eMailAttachmentPath & Path.GetFileName(filePath))
                File.Move(filePath & ".idx", eMailAttachmentPath & Path.GetFileName(filePath) & ".idx")
            Next
        End If
    End Sub

    ' True for "email and attachments in one file (email first page)" and "(email last page)"
    Public Function IsMergeOption(ByVal optionName As String) As Boolean
        Return optionName Like "email and attachments in one file (email * page)"
    End Function

    ''' <summary>
    ''' Writes filePath & ".idx" with the mail's values, one "name=value" line each.
    ''' </summary>
    Public Sub CreateMailIndexFile(ByVal filePath As String)
        File.WriteAllLines(filePath & ".idx", {"From=" & OutgoingSMTPtoAddress, "To=" & MailtoAddress, "Subject=" & OutgoingSMTPsubject, "Sent=" & OutgoingSMTPsentdate, "Profile=" & emailProfileName})
    End Sub
End Module
