' Checks for ActiveSync support by sending an OPTIONS request with no body to the bare service URL
' and looking for MS-Server-ActiveSync in the reply's header text. PrepareRequest returns an empty
' string, so RequestData holds headers only.
Imports System.Net

Public Class OptionsTest
	 Inherits VerificationTest

    Public Overrides ReadOnly Property Id() As String
        Get
            Return "OptionsTest"
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return "ActiveSync Support"
        End Get
    End Property

    Protected Overrides ReadOnly Property FailureMessage() As String
        Get
            Return "The server does not support ActiveSync"
        End Get
    End Property
    Protected Overrides ReadOnly Property SuccessMessage() As String
        Get
            Return "The server supports ActiveSync"
        End Get
    End Property


    Protected Overrides Function GetRequestUrl(ByVal Config As TargetConfiguration) As String
        Return Config.ServiceUrl
    End Function
    Protected Overrides Function PrepareRequest(ByVal Request As WebRequest) As String
        Request.Method = "OPTIONS"
 		Return String.Empty
    End Function
    Protected Overrides Sub VerifyResponse(ByVal Response As WebResponse)

        ' Execute has already filled ResponseData with the response header text before calling
        ' this, so the response stream itself is never read here.
        If Not Me.ResponseData.Contains("MS-Server-ActiveSync") Then
            Throw New Exception("The server does not support ActiveSync")
        End If

    End Sub
    
End Class
