' Stand-in for Microsoft Graph and its sign-in at login.microsoftonline.com, for tests and tries only.
' It is an HTTP proxy on 127.0.0.1: it answers CONNECT with TLS under a self-signed certificate that
' its start makes with openssl and trusts with cert-sync --user, and serves one mailbox from a JSON
' file, read afresh for each request and written back after each change.
' Start: mono GraphStandIn.exe PORT MAILBOX.json
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Module Program
    Private MailboxFile As String
    Private Certificate As X509Certificate2
    Private ReadOnly Token As String = Guid.NewGuid().ToString("N")

    Sub Main(ByVal args() As String)
        MailboxFile = args(1)
        Dim Pem As String = Path.GetTempPath() & "GraphStandIn"
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=GraphStandIn-" & Token & " -addext subjectAltName=DNS:login.microsoftonline.com,DNS:graph.microsoft.com -addext basicConstraints=critical,CA:TRUE -keyout " & Pem & ".key -out " & Pem & ".pem")
        Run("openssl", "pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass:x -inkey " & Pem & ".key -in " & Pem & ".pem -out " & Pem & ".pfx")
        Run("cert-sync", "--quiet --user " & Pem & ".pem")
        Certificate = New X509Certificate2(Pem & ".pfx", "x")
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Listener.Start()
        Console.WriteLine("Graph stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim Client = Listener.AcceptTcpClient()
            Task.Run(Sub() Serve(Client))
        Loop
    End Sub

    Private Sub Run(ByVal Command As String, ByVal Arguments As String)
        Process.Start(New ProcessStartInfo(Command, Arguments) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    ''' <summary>
    ''' Reads a request's head up to its empty line; Nothing when the client closed.
    ''' </summary>
    Private Function ReadHead(ByVal Stream As Stream) As String
        Dim Head As New StringBuilder
        Do Until Head.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim Value = Stream.ReadByte()
            If Value < 0 Then Return Nothing
            Head.Append(ChrW(Value))
        Loop
        Return Head.ToString()
    End Function

    Private Sub Send(ByVal Stream As Stream, ByVal Text As String)
        Dim Bytes = Encoding.UTF8.GetBytes(Text)
        Stream.Write(Bytes, 0, Bytes.Length)
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Try
            Using Tunnel As New SslStream(Client.GetStream())
                ReadHead(Client.GetStream())
                Send(Client.GetStream(), "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Tunnel.AuthenticateAsServer(Certificate)
                Do
                    Dim Head = ReadHead(Tunnel)
                    If Head Is Nothing Then Exit Do
                    Console.WriteLine(Head.Split(vbCr)(0))
                    If Head.Contains("100-continue") Then Send(Tunnel, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    Dim Body(CInt(Val(Regex.Match(Head, "Content-Length: *(\d+)", RegexOptions.IgnoreCase).Groups(1).Value)) - 1) As Byte
                    Dim Got = 0
                    Do While Got < Body.Length
                        Got += Tunnel.Read(Body, Got, Body.Length - Got)
                    Loop
                    Dim Status = 200, Type = "application/json", Reply As String
                    SyncLock Certificate
                        Reply = Answer(Head, Encoding.UTF8.GetString(Body), Status, Type)
                    End SyncLock
                    Send(Tunnel, "HTTP/1.1 " & Status & " Stand-in" & vbCrLf & "Content-Type: " & Type & vbCrLf & "Content-Length: " & Encoding.UTF8.GetByteCount(Reply) & vbCrLf & vbCrLf & Reply)
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Real Graph error bodies carry a string code and a message, while this stub puts the HTTP
    ''' status number in code and sends no message.
    ''' </summary>
    Private Function GraphError(ByRef Status As Integer, ByVal Code As Integer) As String
        Status = Code
        Return "{""error"":{""code"":""" & Code & """}}"
    End Function

    ''' <summary>
    ''' Answers one request of the sign-in or of Graph from the mailbox file.
    ''' </summary>
    Private Function Answer(ByVal Head As String, ByVal Body As String, ByRef Status As Integer, ByRef Type As String) As String
        Dim Target = Head.Split(" "c)(1).Split({"?"c}, 2)
        Dim Query = If(Target.Length > 1, Uri.UnescapeDataString(Target(1)), "")
        Dim Parts = Target(0).Split("/"c).Select(AddressOf Uri.UnescapeDataString).ToArray()
        Dim Box = JObject.Parse(File.ReadAllText(MailboxFile))
        If Parts(1) = "common" Then 'instance discovery
            Return "{""tenant_discovery_endpoint"":""https://login.microsoftonline.com/common/v2.0/.well-known/openid-configuration"",""metadata"":[]}"
        ElseIf Parts(1) <> "v1.0" Then '/{tenant}/oauth2/v2.0/token
            Dim Form = Body.Split("&"c).ToDictionary(Function(Field) Field.Split("="c)(0), Function(Field) Uri.UnescapeDataString(Field.Split("="c)(1).Replace("+", " ")))
            If Parts(1) = Box("tenant").ToString() AndAlso Form("client_id") = Box("clientId").ToString() AndAlso Form("client_secret") = Box("clientSecret").ToString() Then
                ' Real sign-in returns a JWT, while this stub returns its random Token, and later
                ' requests only need to contain it after Bearer anywhere in the head.
                Return "{""token_type"":""Bearer"",""expires_in"":3600,""access_token"":""" & Token & """}"
            End If
            Status = 401
            Return "{""error"":""invalid_client"",""error_description"":""AADSTS7000215: Invalid client secret provided.""}"
        ElseIf Not Head.Contains("Bearer " & Token) Then
            Return GraphError(Status, 401)
        ElseIf Parts(3) <> Box("mailbox").ToString() Then
            Return GraphError(Status, 404)
        End If
        '/v1.0/users/{mailbox}/...
        Dim Folders = Box("folders"), Messages = CType(Box("messages"), JArray)
        If Parts(4) = "mailFolders" And Parts.Length = 5 Then 'mailFolders?$filter=displayName eq '...'
            Dim Name = Regex.Match(Query, "displayName eq '(.*)'").Groups(1).Value.Replace("''", "'")
            Return New JObject(New JProperty("value", Folders.Where(Function(Folder) Folder("displayName").ToString() = Name))).ToString()
        ElseIf Parts(4) = "mailFolders" And Parts.Length = 6 Then 'mailFolders/inbox
            ' Real Graph resolves the well-known name inbox whatever the folder's display name is,
            ' while this stub takes the first folder displayed as Inbox in any letter case.
            Dim Inbox = Folders.FirstOrDefault(Function(Folder) Folder("displayName").ToString().ToLower() = "inbox")
            Return If(Inbox?.ToString(), GraphError(Status, 404))
        ElseIf Parts(4) = "mailFolders" Then 'mailFolders/{id}/messages, with $filter=isRead ne ...
            ' Only an isRead ne clause of $filter is honoured here and any other query text is
            ' ignored, unlike real Graph, which evaluates the whole OData expression.
            Dim IsRead = Regex.Match(Query, "isRead ne (\w+)", RegexOptions.IgnoreCase).Groups(1).Value.ToLower()
            Return New JObject(New JProperty("value", Messages.Where(Function(Message) Message("folder").ToString() = Parts(5) AndAlso Message("isRead").ToString().ToLower() <> IsRead).Select(Function(Message) New JObject(CType(Message, JObject).Properties().Where(Function(Field) Field.Name <> "attachments"))))).ToString()
        End If
        'messages/{id}...
        Dim Mail = Messages.FirstOrDefault(Function(Message) Message("id").ToString() = Parts(5))
        If Mail Is Nothing Then Return GraphError(Status, 404)
        If Head.StartsWith("DELETE") Then
            Mail.Remove()
            Status = 204
        ElseIf Head.StartsWith("PATCH") Then
            CType(Mail, JObject).Merge(JObject.Parse(Body))
        ElseIf Parts.Last() = "move" Then
            ' The message keeps its id here, unlike real Graph, which by default returns the moved
            ' message under a new id.
            Mail("folder") = JObject.Parse(Body).GetValue("destinationId", StringComparison.OrdinalIgnoreCase)
            Status = 201
        ElseIf Parts.Last() = "attachments" Then
            For Each Item In Mail("attachments")
                If Item("@odata.type") Is Nothing Then Item("@odata.type") = "#microsoft.graph.fileAttachment"
            Next
            Return New JObject(New JProperty("value", Mail("attachments"))).ToString()
        ElseIf Parts.Last() = "$value" Then 'the message as MIME text
            Type = "text/plain"
            Return "From: " & Mail("from")("emailAddress")("address").ToString() & vbCrLf & "Subject: " & Mail("subject").ToString() & vbCrLf & "Date: " & CDate(Mail("sentDateTime")).ToString("r") & vbCrLf &
                "Content-Type: text/html; charset=utf-8" & vbCrLf & vbCrLf & Mail("body")("content").ToString()
        End If
        File.WriteAllText(MailboxFile, Box.ToString())
        Return If(Status = 204, "", Mail.ToString())
    End Function
End Module
