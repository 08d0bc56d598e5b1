''' <summary>
''' Runs the library's tests as a caller does, against the ActiveSync stand-in from stubs/ (or, for
''' replies that are not ActiveSync's, a bare HttpListener) on a free loopback port.
''' </summary>
Public Class ActiveSyncServiceTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own temporary root with
    ''' CONFIG and Mailbox folders. Dispose deletes that root recursively after stopping every
    ''' server.
    ''' </summary>
    Private ReadOnly Root As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly ConfigFolder As String = Path.Combine(Root, "CONFIG")
    Private ReadOnly Servers As New List(Of ActiveSyncServer.ActiveSyncServer)
    Private ReadOnly Listener As New HttpListener

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "Mailbox", "Inbox"))
        Directory.CreateDirectory(Path.Combine(Root, "Mailbox", "Sent Items"))
        Directory.CreateDirectory(ConfigFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Servers.ForEach(Sub(Server) Server.Stop())
        Listener.Close()
        Directory.Delete(Root, True)
    End Sub

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 makes the OS choose an unused loopback port. Stopping the probe frees
        ' that port for the server that is started next.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    ''' <summary>Starts the stand-in for account alice, password secret; returns its host:port.</summary>
    Private Function StartService(Optional ByVal ActiveSyncFolder As Boolean = True, Optional ByVal WindowsAuthentication As Boolean = False) As String
        If ActiveSyncFolder Then Directory.CreateDirectory(Path.Combine(ConfigFolder, "ActiveSync"))
        Dim Port As Integer = FreePort()
        Dim Server As New ActiveSyncServer.ActiveSyncServer(Port, ConfigFolder, Path.Combine(Root, "Mailbox"), "alice", "secret", WindowsAuthentication)
        Server.Start()
        Servers.Add(Server)
        Return "127.0.0.1:" & Port
    End Function

    ''' <summary>Answers one request with 200 and the given body; returns its host:port.</summary>
    Private Function ServeOnce(ByVal ContentType As String, ByVal Body As Byte()) As String
        Dim Port As Integer = FreePort()
        Listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", Port))
        Listener.Start()
        ' The background task answers exactly one request, with status 200 and the given content
        ' type and body. A second request to the same port would get no reply.
        Task.Run(Sub()
                     Dim Context As HttpListenerContext = Listener.GetContext()
                     Context.Response.ContentType = ContentType
                     Context.Response.ContentLength64 = Body.Length
                     Context.Response.OutputStream.Write(Body, 0, Body.Length)
                     Context.Response.Close()
                 End Sub)
        Return "127.0.0.1:" & Port
    End Function

    <Fact>
    Public Sub OptionsTestPassesWhenTheServiceOffersActiveSync()
        Dim Test As New OptionsTest
        Assert.True(Test.Execute(New TargetConfiguration(StartService(), False, "alice", "secret")))
        Assert.Equal("The server supports ActiveSync", Test.ResultMessage)
        Assert.Contains("MS-Server-ActiveSync", Test.ResponseData)
    End Sub

    <Fact>
    Public Sub FolderSyncTestPassesWhenTheServiceAnswersTheCommand()
        Dim Test As New FolderSyncTest
        Assert.True(Test.Execute(New TargetConfiguration(StartService(), False, "alice", "secret")))
        Assert.Equal("FolderSync command succeeded", Test.ResultMessage)
        ' RequestData ends with the XML body the library sent, which carries sync key 0. The WBXML
        ' reply has no text form, so ResponseData ends with a placeholder.
        Assert.EndsWith("<FolderSync><SyncKey>0</SyncKey></FolderSync>", Test.RequestData)
        Assert.EndsWith("[Non-textual content]", Test.ResponseData)
    End Sub

    <Theory>
    <InlineData("wrong")>
    <InlineData("")>
    Public Sub RejectedCredentialsAreAnalysedAsSuch(ByVal Password As String)
        Dim Config As New TargetConfiguration(StartService(), False, "alice", Password)
        For Each Test As VerificationTest In New VerificationTest() {New OptionsTest, New FolderSyncTest}
            Assert.False(Test.Execute(Config))
            Assert.True(Test.CommunicationFailure)
            Assert.Equal("Failure communicating with the ActiveSync service", Test.ResultMessage)
            Assert.StartsWith("CylaTia ActiveSync has rejected these credentials.", Test.VerificationErrorAnalysis)
        Next
    End Sub

    <Fact>
    Public Sub AWindowsAuthenticationChallengeIsPutDownToTheVirtualDirectory()
        Dim Test As New OptionsTest
        Assert.False(Test.Execute(New TargetConfiguration(StartService(WindowsAuthentication:=True), False, "alice", "secret")))
        Assert.StartsWith("The IIS virtual directory configuration is invalid.", Test.VerificationErrorAnalysis)
    End Sub

    <Fact>
    Public Sub AMissingActiveSyncFolderIsNamedAndARerunReportsOnlyItsOwnResult()
        Dim Test As New FolderSyncTest
        Dim Config As New TargetConfiguration(StartService(ActiveSyncFolder:=False), False, "alice", "secret")
        Assert.False(Test.Execute(Config))
        Assert.True(Test.Executed)
        Assert.False(Test.CommunicationFailure)
        Assert.Contains("a folder called ActiveSync does not exist under your CONFIG folder", Test.VerificationErrorAnalysis)

        Directory.CreateDirectory(Path.Combine(ConfigFolder, "ActiveSync"))
        ' The same Test object runs a second time after the folder is created. The null
        ' VerificationError shows that the first run's error is not carried over.
        Assert.True(Test.Execute(Config))
        Assert.Null(Test.VerificationError)
        Assert.Equal("FolderSync command succeeded", Test.ResultMessage)
    End Sub

    <Fact>
    Public Sub AReplyWithoutTheActiveSyncHeaderFailsTheOptionsTest()
        Dim Test As New OptionsTest
        ' ServeOnce answers 200 with HTML and no MS-Server-ActiveSync header. The empty account
        ' and password send no credentials.
        Assert.False(Test.Execute(New TargetConfiguration(ServeOnce("text/html", Text.Encoding.UTF8.GetBytes("<html>It works</html>")), False, "", "")))
        Assert.False(Test.CommunicationFailure)
        Assert.Equal("The server does not support ActiveSync", Test.ResultMessage)
    End Sub

    <Theory>
    <InlineData(New Byte() {3, 1, 106, 0, 0, 7, 86, 76, 3, 50, 0, 1, 82, 3, 49, 0}, "FolderSync response unexpected content")>
    <InlineData(New Byte() {3, 1, 106, 0}, "FolderSync response unexpected length")>
    Public Sub AFolderSyncReplyThatIsNotTheExpectedOneFails(ByVal Body As Byte(), ByVal ErrorMessage As String)
        Dim Test As New FolderSyncTest
        Assert.False(Test.Execute(New TargetConfiguration(ServeOnce("application/vnd.ms-sync.wbxml", Body), False, "", "")))
        Assert.Equal("The server did not respond as expected to a FolderSync command", Test.ResultMessage)
        Assert.Equal(ErrorMessage, Test.VerificationError.Message)
        Assert.Equal(String.Empty, Test.VerificationErrorAnalysis)
    End Sub

End Class
