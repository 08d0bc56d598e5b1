''' <summary>
''' Runs the FolderSync command through CommandTest: the request body carries a single SyncKey of 0,
''' and the response must begin with a fixed 14-byte prefix. It replaces the base display name with
''' fixed text. After a failure it gives a specific diagnosis when the response headers declare an
''' empty body, and otherwise uses the base analysis.
''' </summary>
Public Class FolderSyncTest
	 Inherits CommandTest

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Command() As String
        Get
            Return "FolderSync"
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return "Folder Synchronisation"
        End Get
    End Property

    Protected Overrides ReadOnly Property ExpectedResponseStart() As Byte()
        Get
            ' CommandTest.VerifyResponse compares these 14 bytes one by one against the start of
            ' the response body; a new array is built on each read.
            Dim FolderSyncOK As Byte() = {3, _
                                          1, _
                                          106, _
                                          0, _
                                          0, _
                                          7, _
                                          86, _
                                          76, _
                                          3, _
                                          49, _
                                          0, _
                                          1, _
                                          82, _
                                          3}
            Return FolderSyncOK
        End Get
    End Property

    Protected Overrides Sub BuildRequestDocument(ByVal RequestDocument As System.Xml.XmlDocument)
        ' DocumentElement is the <FolderSync> root created by CommandTest.PrepareRequest, so the
        ' body sent is <FolderSync><SyncKey>0</SyncKey></FolderSync>.
        Dim RequestSyncKey As System.Xml.XmlNode = RequestDocument.DocumentElement.AppendChild(RequestDocument.CreateElement("SyncKey"))
        RequestSyncKey.InnerText = "0"
    End Sub

    Public Overrides ReadOnly Property VerificationErrorAnalysis() As String
        Get
            Dim ErrorAnalysis As String = String.Empty
            ' ResponseData begins with the response headers as "Name: value" lines, so this
            ' matches a response whose header declares an empty body.
            If Me.ResponseData.Contains("Content-Length: 0") Then
                ' This happens when the particular FolderSync fails on the server
                ErrorAnalysis = "The FolderSync command test failed. This could be because a folder called ActiveSync does not exist under your CONFIG folder. You should verify that this folder exists and re-run the test."
            Else
                ErrorAnalysis = MyBase.VerificationErrorAnalysis
            End If
            Return ErrorAnalysis

        End Get
    End Property
End Class
