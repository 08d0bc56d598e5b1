''' <summary>
''' Checks that SSL selects an https ServiceUrl with the ActiveSync path, and that an empty password
''' yields null Credentials.
''' </summary>
Public Class TargetConfigurationTests

    <Fact>
    Public Sub SslPicksHttpsAndAnEmptyPasswordLeavesNoCredentials()
        Dim Config As New TargetConfiguration("mail.example.test:8443", True, "alice", "")
        Assert.Equal("https://mail.example.test:8443/Microsoft-Server-ActiveSync", Config.ServiceUrl)
        Assert.Null(Config.Credentials)
    End Sub

End Class
