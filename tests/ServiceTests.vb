Imports eMailService
Imports Newtonsoft.Json.Linq
Imports PdfSharpCore.Pdf.IO
Imports Xunit

' Against the stand-ins that .ci/run starts: Graph on /tmp/mailbox.json, SMTP into /tmp/smtp
Public Class ServiceTests
    ''' <summary>
    ''' Read before the first RunProfiles call overwrites Profiles.xml, so every Profile copy starts
    ''' from the shipped first Profile element.
    ''' </summary>
    Private Shared ReadOnly Sample As XElement = XElement.Load(Here("Profiles.xml")).Element("Profile")
    Private Const Work As String = "/tmp/eMailService/"

    Private Shared Function Here(Name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name)
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with an empty work folder
    ''' and no log, and the log assertions see only that test's run.
    ''' </summary>
    Public Sub New()
        If Directory.Exists(Work) Then Directory.Delete(Work, True)
        Directory.CreateDirectory(Work & "Attachments")
        File.Delete(Here("eMailService.log"))
    End Sub

    ''' <summary>
    ''' JObject.FromObject turns this into the mailbox JSON that Graph requests are answered from;
    ''' Days back-dates both dates, and each name becomes a file attachment.
    ''' </summary>
    Private Shared Function Mail(Id As String, Folder As String, IsRead As Boolean, Days As Integer, ParamArray Files() As String) As Object
        Return New With {.id = Id, .folder = Folder, .subject = "Mail " & Id, .isRead = IsRead, .createdDateTime = Now.AddDays(-Days), .sentDateTime = Now.AddDays(-Days),
            .from = New With {.emailAddress = New With {.address = "sender@example.com"}}, .toRecipients = {New With {.emailAddress = New With {.address = "shared@example.com"}}},
            .body = New With {.contentType = "html", .content = "<p>Body of " & Id & "</p>"}, .attachments = Files.Select(Function(Name) New With {.name = Name, .contentBytes = Content(Name)})}
    End Function

    Private Shared Function Content(Name As String) As Byte()
        If Name.EndsWith(".pdf") Then TIF2PDF.Text2PDF("Attachment", Work & Name)
        ' ImageMagick writes the two canvases as a two-page TIFF, white then black, so scan.tif
        ' later yields two PDF pages.
        If Name.EndsWith(".tif") Then Process.Start("convert", "xc:white xc:black " & Work & Name).WaitForExit()
        Return If(File.Exists(Work & Name), File.ReadAllBytes(Work & Name), {1, 2})
    End Function

    Private Shared Function Profile(ParamArray Settings() As String) As XElement
        Dim Result As New XElement(Sample)
        For Each Setting In Settings
            ' Each setting is name=value, and only the text up to a second = is kept, so values
            ' must not contain =.
            Result.SetElementValue(Setting.Split("="c)(0), Setting.Split("="c)(1))
        Next
        Return Result
    End Function

    ' Lays the mailbox, runs the profiles and returns the mailbox's messages afterwards by id
    Private Shared Function RunProfiles(Messages() As Object, ParamArray Profiles() As XElement) As Dictionary(Of String, JToken)
        ' f-inbox is displayed as Inbox and f-done as Processed, and the tests expect handled
        ' mails to land in f-done.
        File.WriteAllText("/tmp/mailbox.json", JObject.FromObject(New With {.tenant = "sample-tenant", .clientId = "sample-client", .clientSecret = "sample-secret", .mailbox = "shared@example.com",
            .folders = {New With {.id = "f-inbox", .displayName = "Inbox"}, New With {.id = "f-done", .displayName = "Processed"}}, .messages = Messages}).ToString())
        Call New XElement("Profiles", Profiles).Save(Here("Profiles.xml"))
        ' RunProfiles waits on ReadyForNextRow after each row, so all profiles have finished when
        ' it returns.
        MailService.RunProfiles()
        ' Re-read after the run because the mailbox file is rewritten after each change; deleted
        ' messages are simply missing here.
        Return JObject.Parse(File.ReadAllText("/tmp/mailbox.json"))("messages").ToDictionary(Function(Message) Message("id").ToString())
    End Function

    Private Shared Function PdfText(Pdf As String, Page As Integer) As String
        Dim Text = Process.Start(New ProcessStartInfo("pdftotext", "-f " & Page & " -l " & Page & " " & Pdf & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Return Text.StandardOutput.ReadToEnd()
    End Function

    <Fact>
    Public Sub StartRunsEachProfileAfterAWrongSecretAndAMissingMailbox()
        ' The first profile fails sign-in, and the second names an unknown mailbox, gets 404 and
        ' finds no inbox ID; only the third, which deletes instead of moving, can remove m1.
        Dim Messages = RunProfiles({Mail("m1", "f-inbox", False, 1)}, Profile("eMailPassword=wrong"), Profile("SharedMailboxEmail=nobody@example.com"), Profile("emailDeleteMove=False"))
        Dim Log = File.ReadAllText(Here("eMailService.log"))
        Assert.Contains("ERROR: ClientSecretCredential authentication failed", Log)
        Assert.Contains("Could not get FolderID, skip importing", Log)
        Assert.False(Messages.ContainsKey("m1"))
    End Sub

    <Fact>
    Public Sub UnseenMailsAreSavedBackedUpMarkedReadMovedAndOldOnesPurged()
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", "1")
        Dim M1 = JObject.FromObject(Mail("m1", "f-inbox", False, 1, "a.pdf", "scan.tif", "b.docx", "c.gz"))
        ' An item attachment named Fwd.pdf, which the expected file list below leaves out despite
        ' its .pdf name.
        M1("attachments").Last.AddAfterSelf(JObject.Parse("{'@odata.type': '#microsoft.graph.itemAttachment', 'name': 'Fwd.pdf'}"))
        Dim Messages = RunProfiles({M1, Mail("m2", "f-inbox", False, 1), Mail("m3", "f-inbox", True, 1),
                                    Mail("old", "f-done", True, 31), Mail("new", "f-done", True, 29)}, Profile())
        For Each Id In {"m1", "m2", "new"}
            ' m1 and m2 were unseen in Inbox; new, 29 days old, stays, while old, 31 days old, is
            ' purged.
            Assert.Equal("f-done True", Messages(Id)("folder").ToString() & " " & Messages(Id)("isRead").ToString())
        Next
        Assert.Equal("f-inbox", Messages("m3")("folder").ToString())
        Assert.False(Messages.ContainsKey("old"))
        ' Two backups, for the unseen m1 and m2, while the read m3 stays untouched in Inbox.
        Assert.Equal(2, Directory.GetFiles(Work & "Backup/Sample", "*.eml").Length)
        ' Substring(32) drops the 32-character GUID prefix; outside the merge options the TIF
        ' stays a TIF, and b.docx and c.gz are not in this folder.
        Assert.Equal({"a.pdf", "a.pdf.idx", "scan.tif", "scan.tif.idx"}, Directory.GetFiles(Work & "Attachments").Select(Function(Name) Path.GetFileName(Name).Substring(32)).OrderBy(Function(Name) Name))
        Assert.Single(Directory.GetFiles(Work & "Unknown/Sample", "*b.docx"))
    End Sub

    <Fact>
    Public Sub MergePutsTheMailFirstOrLastAndTheTifPagesAfterThePdf()
        For Each Position In {"first", "last"}
            RunProfiles({Mail("m1", "f-inbox", False, 1, "a.pdf", "scan.tif")}, Profile("DownloadOption=email and attachments in one file (email " & Position & " page)"))
            Dim Merged = Directory.GetFiles(Work & "Attachments", "*.pdf").Single()
            Assert.True(File.Exists(Merged & ".idx"))
            Assert.Empty(Directory.GetFiles(Work & "Attachments/TMP"))
            ' Four pages: one for the mail, one for a.pdf and two for the two TIFF frames.
            Assert.Equal(4, PdfReader.Open(Merged, PdfDocumentOpenMode.Import).PageCount)
            ' With the mail first, the mail is page 1 and a.pdf page 2; with it last, a.pdf is
            ' page 1 and the mail page 4.
            Assert.Contains("Attachment", PdfText(Merged, If(Position = "first", 2, 1)))
            Assert.Contains("Body", PdfText(Merged, If(Position = "first", 1, 4)))
            File.Delete(Merged)
        Next
    End Sub

    <Fact>
    Public Sub AutoReplyTellsAcceptedListsFilesOrNamesTheAcceptedTypes()
        ' Drops replies of earlier runs so each Single below finds exactly one reply per subject.
        Array.ForEach(Directory.GetFiles("/tmp/smtp/new"), AddressOf File.Delete)
        RunProfiles({Mail("r1", "f-inbox", False, 1, "a.pdf"), Mail("r2", "f-inbox", False, 1, "a.pdf", "b.docx"), Mail("r3", "f-inbox", False, 1, "b.docx")}, Profile("EnableAutoReply=1"))
        Dim Replies = Directory.GetFiles("/tmp/smtp/new").Select(AddressOf File.ReadAllText).ToArray()
        Dim Reply = Function(Id As String) Replies.Single(Function(Text) Text.Contains("Subject: Re: Mail " & Id))
        ' r1's reply is plain text, while r2's holds the HTML table of both files, and r3's names
        ' the sample profile's accepted types.
        Assert.Contains("text/plain", Reply("r1"))
        Assert.Contains("Your attachment was accepted.", Reply("r1"))
        Assert.Contains("<tr><td>a.pdf</td><td>Accepted</td></tr><tr><td>b.docx</td><td>Rejected</td></tr>", Reply("r2"))
        Assert.Contains("No attachment was accepted. Accepted file types: PDF;TIF", Reply("r3"))
    End Sub
End Class
