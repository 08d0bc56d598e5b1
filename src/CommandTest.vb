' Turns one named command into a test: Command supplies the Id, the display and result text, and
' the Cmd query parameter of the request URL. PrepareRequest posts an XML document whose root
' element is named after the command and whose children come from the derived class's
' BuildRequestDocument. VerifyResponse passes only when the response body starts with the derived
' class's ExpectedResponseStart bytes.
Imports System.Xml
Imports System.Net
Public MustInherit Class CommandTest
	 Inherits VerificationTest

    Public MustOverride ReadOnly Property Command() As String
    Protected MustOverride Sub BuildRequestDocument(ByVal RequestDocument As XmlDocument)
    Protected MustOverride ReadOnly Property ExpectedResponseStart() As Byte()

    Public Overrides ReadOnly Property Id() As String
        Get
            ' With Command "FolderSync" this yields "FolderSyncTest".
            Return String.Format("{0}Test", Command)
        End Get
    End Property
    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return String.Format("{0} Command Test", Command)
        End Get
    End Property

    Protected Overrides ReadOnly Property FailureMessage() As String
        Get
            Return String.Format("The server did not respond as expected to a {0} command", Command)
        End Get
    End Property
    Protected Overrides ReadOnly Property SuccessMessage() As String
        Get
            Return String.Format("{0} command succeeded", Command)
        End Get
    End Property


    Protected Overrides Function GetRequestUrl(ByVal Config As TargetConfiguration) As String
        ' Appends the fixed device id and the command, e.g.
        ' "{ServiceUrl}?DeviceId=MEVerification&Cmd=FolderSync".
        Return String.Format("{0}?DeviceId=MEVerification&Cmd={1}", Config.ServiceUrl, Command)
    End Function
    Protected Overrides Function PrepareRequest(ByVal Request As System.Net.WebRequest) As String
        ' Method and content type are set before GetRequestStream is called, because request
        ' headers can no longer be changed once that stream has been opened.
        Request.Method = "POST"
        Request.ContentType = "text/xml"

        Dim RequestDocument As New XmlDocument
        RequestDocument.AppendChild(RequestDocument.CreateElement(Command))
        ' The root element exists before the derived class is called, so it can add its children
        ' under DocumentElement.
        Me.BuildRequestDocument(RequestDocument)

        Dim RequestStream As New System.IO.StreamWriter(Request.GetRequestStream)
        Dim RequestText As String = RequestDocument.OuterXml
        RequestStream.Write(RequestText)
        ' Closing the writer flushes the text and ends the request body before Execute calls
        ' GetResponse; Execute appends the returned XML to RequestData.
        RequestStream.Close()

        Return RequestText

    End Function
    Protected Overrides Sub VerifyResponse(ByVal Response As System.Net.WebResponse)

        Dim ResponseStream As System.IO.Stream = Response.GetResponseStream

        Dim ExpectedResponse As Byte() = Me.ExpectedResponseStart
        Dim ActualResponseStart As Byte() = New Byte(ExpectedResponse.Length) {}
        ' Only the prefix length is requested; if this single Read returns any other count, the
        ' response is rejected before any byte is compared.
        If ResponseStream.Read(ActualResponseStart, 0, ExpectedResponse.Length) <> ExpectedResponse.Length Then
            Throw New Exception(String.Format("{0} response unexpected length", Command))
        End If

        'Check response start equals required. (byte for byte comparison)
        Dim i As Integer
        Dim OK As Boolean = True
        For i = 0 To ExpectedResponse.Length - 1
            If ActualResponseStart(i) <> ExpectedResponse(i) Then
                OK = False
                Exit For
            End If
        Next
        If Not OK Then
            Throw New Exception(String.Format("{0} response unexpected content", Command))
        End If

    End Sub
End Class
