''' <summary>
''' Holds the target host, the scheme choice and the account details for a verification run, and
''' builds the ActiveSync endpoint from them.
''' </summary>
Public Class TargetConfiguration
	 
    Private _Host As String
    Private _SSL As Boolean
    Private _AccountName As String
    Private _Password As String
    Private _Credentials As System.Net.NetworkCredential

    Public Sub New(ByVal Host As String, ByVal SSL As Boolean, ByVal AccountName As String, ByVal Password As String)
        _SSL = SSL
        _Host = Host
        _AccountName = AccountName
        _Password = Password
        ' Credentials are created only when both account name and password are non-empty;
        ' otherwise Credentials stays Nothing and Execute assigns Nothing to each request.
        If String.IsNullOrEmpty(AccountName) = False And String.IsNullOrEmpty(Password) = False Then
            _Credentials = New System.Net.NetworkCredential(AccountName, Password)
        End If
    End Sub

    Public ReadOnly Property Host() As String
        Get
            Return _Host
        End Get
    End Property

    Public ReadOnly Property SSL() As Boolean
        Get
            Return _SSL
        End Get
    End Property

    Public ReadOnly Property ServiceUrl() As String
        Get
            Return String.Format("{0}://{1}/Microsoft-Server-ActiveSync", IIf(Me.SSL, "https", "http"), Me.Host)
        End Get
    End Property

    Public ReadOnly Property AccountName() As String
        Get
            Return _AccountName
        End Get
    End Property
    Public ReadOnly Property Password() As String
        Get
            Return _Password
        End Get
    End Property
    Public ReadOnly Property Credentials() As System.Net.NetworkCredential
        Get
            Return _Credentials
        End Get
    End Property
End Class
