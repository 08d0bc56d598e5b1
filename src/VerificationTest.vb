' Runs one HTTP exchange against an ActiveSync endpoint and records the outcome. Execute gets the
' URL from the derived class, lets it configure the request and write any body, then sends it. It
' keeps header and text-body dumps of both sides and passes the response to the derived
' VerifyResponse. Every exception, from the network or from verification, is stored in
' VerificationError rather than propagated. ResultMessage and VerificationErrorAnalysis read that
' recorded state, so they only make sense after Execute has run.
Imports System.Net

'VerificationTest executes an ActiveSync request, customised by a derived class.

Public MustInherit Class VerificationTest

	Public MustOverride ReadOnly Property Id() As String
    Public MustOverride ReadOnly Property DisplayName() As String
    Protected MustOverride ReadOnly Property SuccessMessage() As String
    Protected MustOverride ReadOnly Property FailureMessage() As String

    Protected MustOverride Function GetRequestUrl(ByVal Config As TargetConfiguration) As String
    Protected MustOverride Function PrepareRequest(ByVal Request As WebRequest) As String
    Protected MustOverride Sub VerifyResponse(ByVal Response As WebResponse)
    ''' <summary>
    ''' Returns True only when every step, including VerifyResponse, completes without an exception.
    ''' </summary>
    Public Function Execute(ByVal Config As TargetConfiguration) As Boolean

        ' Resetting every recorded field first lets the same instance run again without results
        ' from an earlier run leaking into this one.
        Me.Success = False
        Me.CommunicationFailure = False
        Me._RequestData = String.Empty
        Me._ResponseData = String.Empty
        Me.VerificationError = Nothing

        Try

            Dim Request As WebRequest = WebRequest.Create(GetRequestUrl(Config))
            Request.Credentials = Config.Credentials

            ' Captured before PrepareRequest runs, so it shows the headers as they stand before
            ' the derived class changes the request.
            Me._RequestData = Me.GetRequestData(Request)

            'The following may throw validation exceptions for specific tests
            Me._RequestData += Me.PrepareRequest(Request)

            Dim Response As WebResponse

            Try
                ' Only failures raised here count as communication failures; an exception from
                ' PrepareRequest, including one from opening the request stream, leaves
                ' CommunicationFailure False and is reported with FailureMessage.
                Response = Request.GetResponse()
            Catch wex As WebException
                Me.CommunicationFailure = True
                ' An HTTP error status still carries a response, so its headers and any text body
                ' are kept in ResponseData for VerificationErrorAnalysis before the error is
                ' rethrown to the outer handler.
                If wex.Response IsNot Nothing Then
                    Using wex.Response
                        Me._ResponseData = Me.GetResponseData(wex.Response)
                        wex.Response.Close()
                    End Using
                End If
                Throw wex
            Catch ex As Exception
                Me.CommunicationFailure = True
                Throw ex
            End Try

            Using Response
                ' ResponseData is filled before VerifyResponse so derived checks can search the
                ' header text; for text/ content types this also reads the body from the response
                ' stream.
                Me._ResponseData = Me.GetResponseData(Response)

                'The following may throw validation exceptions for specific tests
                Me.VerifyResponse(Response)
                Response.Close()
            End Using

            ' Reached only when VerifyResponse returned normally; a validation exception skips
            ' this and leaves CommunicationFailure False.
            Me.Success = True

        Catch ex As Exception
            Me.VerificationError = ex
            Me.Success = False
        End Try
        ' Executed is set on both the success and the failure paths.
        Me.Executed = True

        Return Me.Success

    End Function

    Public ReadOnly Property ResultMessage() As String
        Get
            ' CommunicationFailure takes precedence, so a failed exchange never shows the derived
            ' FailureMessage, while a completed exchange that failed verification does.
            If Me.CommunicationFailure Then
                Return "Failure communicating with the ActiveSync service"
            Else
                Return CStr(IIf(Me.Success, Me.SuccessMessage, Me.FailureMessage))
            End If
        End Get
    End Property
    Public ReadOnly Property RequestData() As String
        Get
            Return Me._RequestData
        End Get
    End Property
    Public ReadOnly Property ResponseData() As String
        Get
            Return Me._ResponseData
        End Get
    End Property


    Public Property VerificationError() As Exception
        Get
            Return _VerificationError
        End Get
        Protected Set(ByVal value As Exception)
            _VerificationError = value
        End Set
    End Property
    Public Overridable ReadOnly Property VerificationErrorAnalysis() As String
        Get
            Dim ErrorAnalysis As String = String.Empty
            ' Requires VerificationError to be set, that is, Execute has returned False; an error
            ' message that matches neither case gives an empty string.
            If Me.VerificationError.Message.Contains("(401) Unauthorized") Then
                ' A 401 whose response headers name this realm is put down to the account being
                ' rejected; any other 401 is put down to the virtual directory's authentication
                ' settings.
                If Me.ResponseData.Contains("Realm=""MEHTTPMail""") Then
                    ErrorAnalysis = "CylaTia ActiveSync has rejected these credentials. Please provide a valid mailbox username and password." & vbCrLf
                    ErrorAnalysis += "Note: Your IIS/service settings appear to be valid; the issue is purely to do with CylaTia credentials or mailbox configuration."
                Else
                    ErrorAnalysis = "The IIS virtual directory configuration is invalid. Please ensure that only Anonymous authentication is enabled for the virtual directory (specifically, Windows Authentication should be disabled)."
                End If
            ElseIf Me.VerificationError.Message.Contains("Could not establish trust relationship for the SSL/TLS secure channel") Then
                ErrorAnalysis = "The host you specified does not have a valid SSL certificate assigned to it." & vbCrLf
                ErrorAnalysis += "You need to do one of the following: " & vbCrLf
                ErrorAnalysis += "- Configure the ActiveSync service running on the host to use a certificate that matches the host name you specified in the test." & vbCrLf
                ErrorAnalysis += "- Or use another host name that has a valid certificate assigned to it." & vbCrLf
            End If
            Return ErrorAnalysis
        End Get
    End Property
    Public Property Success() As Boolean
        Get
            Return _Success
        End Get
        Private Set(ByVal value As Boolean)
            _Success = value
        End Set
    End Property
    Public Property Executed() As Boolean
        Get
            Return _Executed
        End Get
        Private Set(ByVal value As Boolean)
            _Executed = value
        End Set
    End Property
    Public Property CommunicationFailure() As Boolean
        Get
            Return _CommunicationFailure
        End Get
        Private Set(ByVal value As Boolean)
            _CommunicationFailure = value
        End Set
    End Property

    Private _RequestData As String = String.Empty
    Private _ResponseData As String = String.Empty
    Private _VerificationError As Exception = Nothing
    Private _Success As Boolean = False
    Private _Executed As Boolean = False
    Private _CommunicationFailure As Boolean = False

    Protected Function GetRequestData(ByVal Request As WebRequest) As String
        Return Me.GetRequestOrResponseData(Request, Nothing)
    End Function
    Protected Function GetResponseData(ByVal Response As WebResponse) As String
        Return Me.GetRequestOrResponseData(Nothing, Response)
    End Function

    ''' <summary>
    ''' Exactly one argument is expected to be non-null; a request contributes only its headers,
    ''' never its body.
    ''' </summary>
    Private Function GetRequestOrResponseData(ByVal Request As WebRequest, ByVal Response As WebResponse) As String
        Dim HeaderText As String = String.Empty
        Dim ContentType As String = String.Empty
        Dim ContentLength As Integer = 0
        Dim ContentStream As System.IO.Stream = Nothing
        If Request IsNot Nothing Then
            ' WebHeaderCollection.ToString gives one "Name: value" line per header, which is the
            ' text that derived tests later search.
            HeaderText = Request.Headers.ToString
            ContentType = Request.ContentType
            ContentLength = 0
            ContentStream = Nothing
        Else
            HeaderText = Response.Headers.ToString
            ContentType = Response.ContentType
            ' ContentLength is -1 when the response states no length, and like 0 this skips the
            ' body entirely.
            ContentLength = CInt(Response.ContentLength)
            If ContentLength > 0 Then
                ContentStream = Response.GetResponseStream
            End If
        End If
        Dim DataText As New System.Text.StringBuilder
        DataText.Append(HeaderText)

        ' Only content types beginning with "text/" are read as text; e.g. "text/html" with length
        ' 120 appends the body after the headers, while a binary type with length 14 appends
        ' "[Non-textual content]".
        If ContentLength > 0 Then
            Dim IsText As Boolean = False
            If String.IsNullOrEmpty(ContentType) = False Then
                IsText = ContentType.StartsWith("text/")
            End If
            If IsText Then
                Dim reader As New System.IO.StreamReader(ContentStream)
                DataText.Append(reader.ReadToEnd)
            Else
                DataText.Append("[Non-textual content]")
            End If
        End If

        Return DataText.ToString

    End Function

End Class
