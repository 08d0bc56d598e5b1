' Stand-in for a mail server's ActiveSync service, for the tests and the example only: a small
' HttpListener on 127.0.0.1 that answers OPTIONS and the FolderSync command from its CONFIG and
' mailbox folders, behind Basic authentication (or a Windows authentication challenge).

''' <summary>
''' Serves http://127.0.0.1:Port/Microsoft-Server-ActiveSync until Stop is called.
''' </summary>
Public Class ActiveSyncServer

    Private Const ServicePath As String = "/Microsoft-Server-ActiveSync"

    Private ReadOnly _ConfigFolder As String
    Private ReadOnly _MailboxFolder As String
    Private ReadOnly _AccountName As String
    Private ReadOnly _Password As String
    Private ReadOnly _WindowsAuthentication As Boolean
    Private ReadOnly _Listener As New HttpListener

    Public Sub New(ByVal Port As Integer, ByVal ConfigFolder As String, ByVal MailboxFolder As String, ByVal AccountName As String, ByVal Password As String, ByVal WindowsAuthentication As Boolean)
        _ConfigFolder = ConfigFolder
        _MailboxFolder = MailboxFolder
        _AccountName = AccountName
        _Password = Password
        _WindowsAuthentication = WindowsAuthentication
        _Listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", Port))
    End Sub

    Public Sub Start()
        _Listener.Start()
        Dim ListenThread As New Threading.Thread(AddressOf Listen)
        ListenThread.IsBackground = True
        ListenThread.Start()
    End Sub

    Public Sub [Stop]()
        _Listener.Close()
    End Sub

    Private Sub Listen()
        Do
            Dim Context As HttpListenerContext
            Try
                Context = _Listener.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Try
                Answer(Context.Request, Context.Response)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
            End Try
            Context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(ByVal Request As HttpListenerRequest, ByVal Response As HttpListenerResponse)
        ' Windows authentication here is only a challenge. Every request gets a 401 offering
        ' Negotiate and NTLM, whatever it sends, and no handshake is ever completed. A real
        ' IIS-hosted ActiveSync service would go on to authenticate a client that answers the
        ' challenge.
        If _WindowsAuthentication Then
            Response.AddHeader("WWW-Authenticate", "Negotiate")
            Response.AppendHeader("WWW-Authenticate", "NTLM")
            Reply(Response, 401, "text/html", "<html><body>401 - Unauthorized: Access is denied.</body></html>")
        ElseIf Not IsAuthorized(Request.Headers("Authorization")) Then
            Response.AddHeader("WWW-Authenticate", "Basic Realm=""MEHTTPMail""")
            Reply(Response, 401, "text/plain", "Access denied")
        ElseIf Not String.Equals(Request.Url.AbsolutePath, ServicePath, StringComparison.OrdinalIgnoreCase) Then
            Reply(Response, 404, "text/plain", "Not found")
        ElseIf Request.HttpMethod = "OPTIONS" Then
            Response.AddHeader("MS-Server-ActiveSync", "14.1")
            Response.AddHeader("MS-ASProtocolVersions", "2.5,12.0,12.1,14.0,14.1")
            ' Only FolderSync is advertised, and any other Cmd gets a 501. A real ActiveSync
            ' server lists and answers many commands.
            Response.AddHeader("MS-ASProtocolCommands", "FolderSync")
            Reply(Response, 200, Nothing, "")
        ElseIf Request.HttpMethod <> "POST" Then
            Reply(Response, 405, "text/plain", "Method not allowed")
        ElseIf Request.QueryString("Cmd") <> "FolderSync" Then
            Reply(Response, 501, "text/plain", "Command not implemented")
        Else
            Dim SyncKey As Integer
            If Not TryReadSyncKey(Request.InputStream, SyncKey) Then
                Reply(Response, 400, "text/plain", "Bad request")
            ElseIf Not Directory.Exists(Path.Combine(_ConfigFolder, "ActiveSync")) Then
                Reply(Response, 200, Nothing, "")
            Else
                Response.ContentType = "application/vnd.ms-sync.wbxml"
                Dim Body As Byte() = FolderSyncReply(SyncKey)
                Response.ContentLength64 = Body.Length
                Response.OutputStream.Write(Body, 0, Body.Length)
            End If
        End If
    End Sub

    Private Function IsAuthorized(ByVal Authorization As String) As Boolean
        If Authorization Is Nothing OrElse Not Authorization.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        Try
            Dim Pair As String = Encoding.UTF8.GetString(Convert.FromBase64String(Authorization.Substring(6).Trim()))
            Return Pair = _AccountName & ":" & _Password
        Catch ex As FormatException
            Return False
        End Try
    End Function

    Private Shared Sub Reply(ByVal Response As HttpListenerResponse, ByVal StatusCode As Integer, ByVal ContentType As String, ByVal Text As String)
        Response.StatusCode = StatusCode
        If ContentType IsNot Nothing Then Response.ContentType = ContentType
        Dim Body As Byte() = Encoding.UTF8.GetBytes(Text)
        Response.ContentLength64 = Body.Length
        Response.OutputStream.Write(Body, 0, Body.Length)
    End Sub

    ''' <summary>
    ''' Reads &lt;FolderSync&gt;&lt;SyncKey&gt;n&lt;/SyncKey&gt;&lt;/FolderSync&gt;; False for any other body.
    ''' </summary>
    Private Shared Function TryReadSyncKey(ByVal Body As Stream, ByRef SyncKey As Integer) As Boolean
        Dim Document As New XmlDocument
        Try
            Document.Load(Body)
        Catch ex As XmlException
            Return False
        End Try
        Dim SyncKeyNode As XmlNode = Document.SelectSingleNode("/FolderSync/SyncKey")
        Return SyncKeyNode IsNot Nothing AndAlso Integer.TryParse(SyncKeyNode.InnerText, SyncKey)
    End Function

    ' WBXML codes of the FolderHierarchy code page (7); a tag with content is its code Or &H40.
    Private Const DisplayNameTag As Byte = &H7, ServerIdTag As Byte = &H8, ParentIdTag As Byte = &H9, TypeTag As Byte = &HA
    Private Const StatusTag As Byte = &HC, ChangesTag As Byte = &HE, AddTag As Byte = &HF, SyncKeyTag As Byte = &H12
    Private Const FolderSyncTag As Byte = &H16, CountTag As Byte = &H17
    Private Const EndToken As Byte = &H1, InlineStringToken As Byte = &H3

    ''' <summary>
    ''' The WBXML FolderSync reply: status 1, the next sync key and one Add per mailbox folder.
    ''' </summary>
    Private Function FolderSyncReply(ByVal SyncKey As Integer) As Byte()
        ' Every FolderSync reply lists all mailbox folders as Adds, whatever sync key arrives, and
        ' the new key is always the old one plus one. A real server reports only the changes made
        ' since the key it is given.
        Dim Folders As String() = Directory.GetDirectories(_MailboxFolder).Select(AddressOf Path.GetFileName).OrderBy(Function(Name) Name, StringComparer.Ordinal).ToArray()
        Dim Wbxml As New MemoryStream
        ' Version 1.3, unknown public identifier, UTF-8, empty string table, then SWITCH_PAGE 7.
        Wbxml.Write({&H3, &H1, &H6A, &H0, &H0, &H7}, 0, 6)
        Wbxml.WriteByte(FolderSyncTag Or &H40)
        WriteElement(Wbxml, StatusTag, "1")
        WriteElement(Wbxml, SyncKeyTag, CStr(SyncKey + 1))
        Wbxml.WriteByte(ChangesTag Or &H40)
        WriteElement(Wbxml, CountTag, CStr(Folders.Length))
        For i As Integer = 0 To Folders.Length - 1
            Wbxml.WriteByte(AddTag Or &H40)
            WriteElement(Wbxml, ServerIdTag, CStr(i + 1))
            WriteElement(Wbxml, ParentIdTag, "0")
            WriteElement(Wbxml, DisplayNameTag, Folders(i))
            WriteElement(Wbxml, TypeTag, If(Folders(i) = "Inbox", "2", "12"))
            Wbxml.WriteByte(EndToken)
        Next
        Wbxml.WriteByte(EndToken)
        Wbxml.WriteByte(EndToken)
        Return Wbxml.ToArray()
    End Function

    Private Shared Sub WriteElement(ByVal Wbxml As Stream, ByVal Tag As Byte, ByVal Value As String)
        Wbxml.WriteByte(Tag Or &H40)
        Wbxml.WriteByte(InlineStringToken)
        Dim ValueBytes As Byte() = Encoding.UTF8.GetBytes(Value)
        Wbxml.Write(ValueBytes, 0, ValueBytes.Length)
        Wbxml.WriteByte(0)
        Wbxml.WriteByte(EndToken)
    End Sub

    ''' <summary>
    ''' PORT CONFIG_FOLDER MAILBOX_FOLDER ACCOUNT PASSWORD [--windows-auth]; runs until Ctrl+C.
    ''' </summary>
    Public Shared Function Main(ByVal Args As String()) As Integer
        If Args.Length < 5 Then
            Console.Error.WriteLine("usage: ActiveSyncServer PORT CONFIG_FOLDER MAILBOX_FOLDER ACCOUNT PASSWORD [--windows-auth]")
            Return 2
        End If
        Dim Server As New ActiveSyncServer(CInt(Args(0)), Args(1), Args(2), Args(3), Args(4), Args.Contains("--windows-auth"))
        Dim Stopped As New Threading.ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(Sender, e)
                                               e.Cancel = True
                                               Stopped.Set()
                                           End Sub
        Server.Start()
        Console.WriteLine("ActiveSync stand-in listening on http://127.0.0.1:{0}{1}", Args(0), ServicePath)
        Stopped.WaitOne()
        Server.Stop()
        Return 0
    End Function

End Class
