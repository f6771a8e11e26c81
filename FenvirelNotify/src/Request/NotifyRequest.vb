Imports Fenvirel.Notify.Build
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Response
Imports Fenvirel.Notify.Events
Imports Fenvirel.Notify.Utils
Imports Fenvirel.Notify.Store
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net

Namespace Request
''' <summary>
''' Base for service requests. The expected order is to set the resource, content types and
''' credentials, call initHttpRequest, write data with writeRequestStreamData, and then call submit.
''' </summary>
<ComVisible(True)> _
<Guid("FBCE97E7-37FF-4a7b-817B-C83E6F1EC6B0")> _
<ProgId("Notify.Request")> _
Public MustInherit Class NotifyRequest

#Region "Class Attributes"
    ' Request authentication info
    Private _authModel As AuthModel = AuthModel.API_KEY
    Private _authLogin As String = String.Empty
    Private _authPassword As String = String.Empty
    Private _authApiKey As String = String.Empty

    ' Request info attributes.
    Protected _requestResource As String = String.Empty
    Protected _progressPercentage As Integer = 0
    Protected _httpRequest As HttpWebRequest

    ' Request submissionHttp request data values
    Protected _requestData As String = Nothing

    ' Local app store info
    Private Shared _urlScheme As String = Nothing
    Private Shared _configFileName As String = String.Empty

    ' Target API version and authentication factor separator
    Private Shared ReadOnly __TARGET_API_VERSION__ As String
    Private Shared ReadOnly __AUTH_FACTOR_SEPARATOR__ As String

    ' Settings that can be overriden
    Private Shared _gSecureConn As Boolean
    ''' <summary>
    ''' Host, ports and the scheme flag are Shared, so setting them through any instance changes
    ''' every request in the AppDomain. The host has no default, and getRequestURL throws until
    ''' setHost is called.
    ''' </summary>
    Private Shared _gHost As String
    Private Shared _gHttpPort As Integer
    Private Shared _gHttpsPort As Integer

    ' Progress shares
    Private Shared ReadOnly _progressPercShare As Integer = 0

    ' Authentication profile to auto get request authentication data from
    Protected _authProfile As AuthProfile = Nothing
    Protected _loadaps As Boolean = False


    ' Request data: file upload
    Protected _isFileUpload As Boolean = False
    Private _uploadFile As String = Nothing

    ' Data content type of incoming request data (Query, Update, Delete)
    Protected _contentType As DataContentType = DataContentType.DCT_XML

    ' Request response data content type
    Protected _acceptType As DataContentType = DataContentType.DCT_XML

    ' Request auth fragment
    Protected _authFragment As String = String.Empty

    ' Defined user settings
    Protected _userSettings As Dictionary(Of String, Object) = Nothing

    ''' <summary>
    ''' Signals that the request has been completed
    ''' </summary>
    Public Event onSubmitCompleted As SubmitCompletedEventHandler


    ''' <summary>
    ''' Signals that the request submit progress was updated
    ''' </summary>
    Public Event onSubmitProgressChanged As SubmitProgressEventHandler

#End Region


#Region "Class Constructor"
    Public Sub New()
        ' Initiate settings with default states
        initDefaults()
    End Sub

    ''' <summary>
    ''' The profile is checked before it is stored, so a rejected profile leaves none set. Passing
    ''' Nothing means no profile.
    ''' </summary>
    Public Sub New(ByVal ap As AuthProfile)
        ' Assert auth profile has been authenticated
        validateAuthProfile(ap)

        ' Set defined profile
        _authProfile = ap

        ' Initialize defaults
        initDefaults()

    End Sub

    Shared Sub New()
        ' Global defaults
        _urlScheme = "http"
        __TARGET_API_VERSION__ = "4"
        __AUTH_FACTOR_SEPARATOR__ = "__::"
        _gHttpPort = 80
        _gHttpsPort = 443
        ' The shared constructor assigns these ReadOnly values, so the share is 50, not the 0
        ' given in the declaration.
        _progressPercShare = 50
        _gSecureConn = True
    End Sub


#End Region


#Region "Class Methods"

#Region "Protected Methods"

    ''' <summary>
    ''' Validates auth profile
    ''' </summary>
    ''' <param name="ap">Auth profile validated</param>
    ''' <remarks>An exception is thrown if the profile fails validation</remarks>
    Protected Sub validateAuthProfile(ByVal ap As AuthProfile)
        ' A null profile passes without error; only a non-null, unauthenticated profile throws.
        If ap IsNot Nothing Then
            If Not ap.authenticated() Then
                Throw New Exception("User profile has not been authenticated.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set authentication profile to fetch authentication data from
    ''' </summary>
    ''' <param name="ap">Authentication profile</param>
    <ComVisible(True)> _
    Public Overridable Sub setAuthProfile(ByVal ap As AuthProfile)

        ' Assert the profile
        validateAuthProfile(ap)

        ' Set the profile
        _authProfile = ap

    End Sub
#End Region


#Region "Private Class Methods"
    Private Sub initDefaults()
        ' Defaults
        _contentType = DataContentType.DCT_XML
        _acceptType = DataContentType.DCT_XML
        ' Both constructors call this, so new instances start with API key auth and XML in both
        ' directions.
        _authModel = AuthModel.API_KEY

    End Sub


#Region "Global Request Methods"

    ''' <summary>
    ''' Set the application domain or IP address reqests should be submitted to
    ''' </summary>
    ''' <param name="host">Domain or IP Address as a string</param>
    ''' <remarks>An exception is thrown if string is invalid</remarks>
    <ComVisible(False)> _
    Public Overloads Shared Sub setHost(ByVal host As String)
        If String.IsNullOrEmpty(host) Then
            Throw New Exception("Invalid host.")
        End If

        _gHost = host
    End Sub

    ''' <summary>
    ''' Shared members cannot be reached from COM, so this instance method forwards the call. The
    ''' host still changes for all instances.
    ''' </summary>
    Public Sub setHostEx(ByVal host As String)
        setHost(host)
    End Sub



    ''' <summary>
    ''' Override the default http port for the current runtime
    ''' </summary>
    ''' <param name="port">Http port to override default with</param>
    ''' <remarks>Port number must be an integer greater than 0</remarks>
    <ComVisible(False)> _
    Public Overloads Shared Sub setHttpPort(ByVal port As Integer)
        If port <= 0 Then
            Throw New Exception("Invalid http port number.")
        Else
            _gHttpPort = port
        End If
    End Sub

    ''' <summary>
    ''' Override the default http port for the current runtime
    ''' </summary>
    ''' <param name="port">Http port to override default with</param>
    ''' <remarks>Port number must be an integer greater than 0</remarks>
    <ComVisible(True)> _
    Public Sub setHttpPortEx(ByVal port As Integer)
        setHttpPort(port)
    End Sub


    ''' <summary>
    ''' Override the default https port for the current runtime
    ''' </summary>
    ''' <param name="port">Https port to override default with</param>
    ''' <remarks>Port number must be an integer greater than 0</remarks>
    <ComVisible(False)> _
    Public Overloads Shared Sub setHttpsPort(ByVal port As Integer)
        If port <= 0 Then
            Throw New Exception("Invalid https port number.")
        Else
            _gHttpsPort = port
        End If
    End Sub

    ''' <summary>
    ''' Override the default https port for the current runtime
    ''' </summary>
    ''' <param name="port">Https port to override default with</param>
    ''' <remarks>Port number must be an integer greater than 0</remarks>
    <ComVisible(True)> _
    Public Overloads Sub setHttpsPortEx(ByVal port As Integer)
        setHttpsPort(port)
    End Sub
#End Region

#Region "Request Authentication Methods"

    ''' <summary>
    ''' Get the authentication model for the request
    ''' </summary>
    ''' <returns>Request authentication model (AuthModel.PORTAL_PASS or AuthModel.API_KEY)</returns>
    <ComVisible(True)> _
    Protected Function getAuthModel() As String
        Return _authModel
    End Function

    ''' <summary>
    ''' Set the authentication model for the request
    ''' </summary>
    ''' <param name="model">Request authentication model (AuthModel.PORTAL_PASS or AuthModel.API_KEY)</param>
    <ComVisible(True)> _
    Public Sub setAuthModel(ByVal model As AuthModel)
        _authModel = model
    End Sub


    ''' <summary>
    ''' Get account login for authentication
    ''' </summary>
    ''' <returns>Account login for authentication(string)</returns>
    <ComVisible(True)> _
    Protected Function getAuthLogin() As String
        Return _authLogin
    End Function

    ''' <summary>
    ''' Set account login to authenticate request
    ''' </summary>
    ''' <param name="login">Login username</param>
    ''' <remarks>Exception is thrown if null or empty string value is set</remarks>
    <ComVisible(True)> _
    Public Sub setAuthLogin(ByVal login As String)
        If String.IsNullOrEmpty(login) Then
            Throw New Exception("Invalid authentication login for request.")
        End If

        _authLogin = login
    End Sub

    ''' <summary>
    ''' Get account password for authentication
    ''' </summary>
    ''' <returns>Account password for authentication(string)</returns>
    <ComVisible(False)> _
    Protected Function getAuthPassword() As String
        Return _authPassword
    End Function


    ''' <summary>
    ''' Set account password to authenticate request
    ''' </summary>
    ''' <param name="psswd">Login password</param>
    ''' <remarks>Exception is thrown if null or empty string value is set</remarks>
    <ComVisible(True)> _
    Public Sub setAuthPassword(ByVal psswd As String)
        If String.IsNullOrEmpty(psswd) Then
            Throw New Exception("Invalid authentication password for request.")
        End If

        _authPassword = psswd
    End Sub

    ''' <summary>
    ''' Get API key for authentication
    ''' </summary>
    ''' <returns>Account API key for authentication(string)</returns>
    <ComVisible(True)> _
    Protected Function getAuthApiKey() As String
        Return _authApiKey
    End Function

    ''' <summary>
    ''' Set account API key to authenticate request
    ''' </summary>
    ''' <param name="apiKey">Login API key</param>
    ''' <remarks>Exception is thrown if null or empty string value is set</remarks>
    <ComVisible(True)> _
    Public Sub setAuthApiKey(ByVal apiKey As String)
        If String.IsNullOrEmpty(apiKey) Then
            Throw New Exception("Invalid authentication master key for request.")
        End If

        _authApiKey = apiKey
    End Sub

#End Region

#Region "App URL & Resource Bound Methods"

    ''' <summary>
    ''' Construct the request URL
    ''' </summary>
    ''' <returns>Request URL</returns>
    <ComVisible(False)> _
    Protected Function getRequestURL() As String
        If String.IsNullOrEmpty(_requestResource) Then
            Throw New Exception("Invalid reference to request resource.")
        End If

        If String.IsNullOrEmpty(_gHost) Then
            Throw New Exception("Request host has not been set.")
        End If

        ' URL string
        Dim url As String = _urlScheme
        Dim port As Integer = _gHttpPort

        ' Add a 'S' to HTTP if security type is set
        If _gSecureConn Then
            url &= "s"
            port = _gHttpsPort
        End If

        ' Append target version to URL
        Return String.Format("{0}://{1}:{2}/v{3}/{4}", url, _gHost, port, __TARGET_API_VERSION__, _requestResource)
    End Function

    ''' <summary>
    ''' Set resource URI for request
    ''' </summary>
    ''' <param name="resource">Resource URI</param>
    <ComVisible(False)> _
    Protected Sub setRequestResource(ByVal resource As String)
        If String.IsNullOrEmpty(resource) Then
            Throw New Exception("Invalid reference to request resource.")
        End If

        _requestResource = resource
    End Sub

#End Region


#Region "Data Content Type"

    ''' <summary>
    ''' Set data content type of request data <i>**Default is DataContentType.DCT_XML</i>
    ''' </summary>
    ''' <param name="type">Data content type for request data</param>
    <ComVisible(True)> _
    Public Sub setRequestContentType(ByVal type As DataContentType)
        ' Assert type is supported
        If Not requestContentTypeSupported(type) Then
            Throw New Exception("Unsupported request content type.")
        End If

        ' set content type
        _contentType = type
    End Sub


    ''' <summary>
    ''' Checks data content and response type is supported
    ''' </summary>
    ''' <returns>Boolean</returns>
    <ComVisible(False)> _
    Public Shared Function responseContentTypeSuppored(ByVal type As DataContentType) As Boolean
        Select Case type
            ' This list is narrower than the request list. URL-encoded and multipart are valid
            ' only for data sent, not for the Accept type.
            Case DataContentType.DCT_XML, DataContentType.DCT_GZBIN_XML
                Return True

            Case Else
                Return False

        End Select
    End Function


    ''' <summary>
    ''' Checks data content type is supported
    ''' </summary>
    ''' <returns>Boolean</returns>
    <ComVisible(False)> _
    Friend Shared Function requestContentTypeSupported(ByVal type As DataContentType) As Boolean
        Select Case type
            Case DataContentType.DCT_XML, _
                DataContentType.DCT_WWW_URL_ENCODED, _
                DataContentType.DCT_MULTIPART_FORM_DATA, _
                DataContentType.DCT_GZBIN_XML, _
                DataContentType.DCT_GZBIN_WWW_URL_ENCODED
                Return True

            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' Set data content type of response data <i>**Default is DataContentType.DCT_XML</i>
    ''' </summary>
    ''' <param name="type">Data content type for response data</param>
    <ComVisible(False)> _
    Protected Sub setResponseContentType(ByVal type As DataContentType)
        ' Assert type is supported
        If Not responseContentTypeSuppored(type) Then
            Throw New Exception("Unsupported response content type.")
        End If

        ' set content type
        _acceptType = type
    End Sub

#End Region

#Region "Request Submission"

    ''' <summary>
    ''' Update request submission progress percentage values
    ''' </summary>
    <ComVisible(False)> _
    Protected Sub updateRequestSubmitProgress()
        ' Assert _progressPercentage value
        If _progressPercentage < 0 Or _progressPercentage > 100 Then
            ' Out-of-range values restart at 0 rather than being clamped.
            _progressPercentage = 0
        End If

        ' This maps the 0–100 step into the first part of the bar. With a share of 50, a value of
        ' 80 gives 80 * 50 \ 100 = 40, and integer division truncates.
        notifyRequestSubmitProgress((_progressPercentage * (100 - _progressPercShare)) \ 100)
    End Sub

    ''' <summary>
    ''' Raises an event to notify of change in request submission progress
    ''' </summary>
    ''' <param name="perc">Percentage value</param>
    Private Sub notifyRequestSubmitProgress(ByVal perc As Integer)
        ' Nothing is raised and no delay happens unless a handler is attached.
        If Not onSubmitProgressChangedEvent Is Nothing Then
            ' Assert that perc value is not greater than 100
            If perc > 100 Then
                ' Only the upper bound is enforced, so a negative value is passed through.
                perc = 100
            End If

            ' Define and raise event args
            Dim evtArgs As New SubmitProgressEventArgs(perc)
            ' The event is raised synchronously on the submitting thread. The 200 ms sleep after
            ' it blocks that thread after each update, three times per submit.
            RaiseEvent onSubmitProgressChanged(Me, evtArgs)

            ' Wait
            System.Threading.Thread.Sleep(200)
        End If
    End Sub


    ''' <summary>
    ''' Raises an event to notify request submission has completed
    ''' </summary>
    Private Sub notifyRequestSubmitComplete()
        ' The 80 ms wait after completion also runs only when a handler is attached.
        If Not onSubmitCompletedEvent Is Nothing Then
            ' Raise event
            RaiseEvent onSubmitCompleted(Me)

            ' Wait
            System.Threading.Thread.Sleep(80)
        End If
    End Sub

#End Region

#Region "Validation"
    Private Function isValidDataContentType(ByVal type As String) As Boolean
        ' This compares the text form, so only the digit strings listed pass. A null argument
        ' throws on ToLower.
        Select Case type.ToLower
            Case "0", "1", "4", "5", "2", "3"
                Return True

            Case Else
                Return False

        End Select
    End Function

    Private Sub assertRequestHTTPStatusCode(ByVal code As HttpStatusCode)
        ' Only 200 passes. Any other code throws, including other 2xx values such as 201 or 204.
        If code = HttpStatusCode.OK Then
            Exit Sub
        End If

        Select Case code
            Case HttpStatusCode.BadRequest
                Throw New Exception("Bad request.")

            Case HttpStatusCode.Unauthorized
                Throw New Exception("Unauthorised request.")

            Case HttpStatusCode.Forbidden
                Throw New Exception("The request is forbidden.")

            Case HttpStatusCode.NotFound
                Throw New Exception("Request resource not found.")

            Case HttpStatusCode.MethodNotAllowed
                Throw New Exception("Request method not allowed.")

            Case HttpStatusCode.NotAcceptable
                Throw New Exception("Response content type is not acceptable.")

            Case HttpStatusCode.InternalServerError
                Throw New Exception("Internal server error.")

            Case Else
                ' Unlisted codes report their number, so 503 gives "Unknown request error <503>.".
                Throw New Exception(String.Format("Unknown request error <{0}>.", Convert.ToInt32(code)))
        End Select
    End Sub
#End Region


#Region "Protected Methods"

    <ComVisible(True)> _
    Public Sub useSecureConnectionEx(ByVal secure As Boolean, Optional ByVal port As Integer = -1)
        ' A port of 0 or less, including the default -1, only switches the scheme and keeps the
        ' stored port.
        If port > 0 Then
            useSecureConnection(secure, port)
        Else
            useSecureConnection(secure)
        End If
    End Sub

    <ComVisible(False)> _
    Public Overloads Shared Sub useSecureConnection(ByVal secure As Boolean)
        _gSecureConn = secure
    End Sub

    <ComVisible(False)> _
    Public Overloads Shared Sub useSecureConnection(ByVal secure As Boolean, ByVal port As Integer)
        ' Set secure connection
        useSecureConnection(secure)

        ' Update port numbers
        If secure Then
            ' Only the port for the chosen scheme changes. A non-positive port throws here after
            ' the scheme flag has already been set.
            setHttpsPort(port)
        Else
            setHttpPort(port)
        End If
    End Sub


    Private Sub validateRequest()
        ' Assert authentication fragment is set
        If String.IsNullOrEmpty(_authFragment) Then
            Throw New Exception("Authentication parameters have not been set.")
        End If
    End Sub


    ''' <summary>
    ''' Create an instance of a DataWriter
    ''' </summary>
    ''' <returns>DataWriter instance</returns>
    Protected Function createDataWriter() As DataWriter
        ' Create and return DataWriter instance
        Return DataWriter.create(_contentType)
    End Function

    ''' <summary>
    ''' Initialise http request auth data
    ''' </summary>
    Protected Sub initHttpRequest()

        ' Get request URL
        Dim url As String = getRequestURL()

        ' Set HTTP request
        _httpRequest = CType(HttpWebRequest.Create(New Uri(url)), HttpWebRequest)

        ' Set HTTP Request Properties
        With _httpRequest
            .Method = "POST"
            ' The labels are taken from the content types as they are now. Calling
            ' setRequestContentType afterwards does not change this request.
            .ContentType = RequestUtil.getDataContentTypeLabel(_contentType)
            .Accept = RequestUtil.getDataContentTypeLabel(_acceptType)

            ' Attributes
            .AllowWriteStreamBuffering = False
            .KeepAlive = False

            ' Request header(s)
            .Headers.Add("Authorization", getAuthData())
        End With

    End Sub


    ''' <summary>
    ''' Get request authentication info
    ''' </summary>
    ''' <returns>Authentication data as string value</returns>
    ''' <remarks>An exception is thrown if an unknown authentication model is used</remarks>
    Private Function getAuthData() As String
        ' Fetch authentication data from profile
        If _authProfile IsNot Nothing Then
            ' Profile values replace any model, login, password and key set directly, and this
            ' happens on every call.
            pullAuthInfoFromProfile()
        End If

        ' Assert that the required authentication params are set for the executing authentication model
        validateAuth()
        
        ' Get the http request authentication components
        Dim authData As String

        Select Case _authModel
            Case AuthModel.PORTAL_PASS
                ' The header value is "factor <base64>" for plain auth or "key <apikey>" for API
                ' key auth.
                authData = String.Format("{0} {1}", "factor", generateAuthFactor())

            Case AuthModel.API_KEY
                authData = String.Format("{0} {1}", "key", _authApiKey)

            Case Else
                ' validateAuth lets an unknown model through, so this is where an unknown model
                ' fails.
                Throw New Exception("Unknown request authentication model.")
        End Select

        ' Append load apps auth
        If _loadaps Then
            ' This adds " ls" after the credentials, giving for example "key <apikey> ls".
            authData = String.Format("{0}{1}", authData, " ls")
        End If
        

        ' return auth data
        Return authData
    End Function


    ''' <summary>
    ''' Generate request authentication factors
    ''' </summary>
    ''' <returns>Auth factors as string value</returns>
    ''' <remarks>An exception is thrown if any of the authentication components is missing or invalid</remarks>
    Private Function generateAuthFactor() As String
        ' These repeat validateAuth's checks, so the method throws the same way when called on its
        ' own.
        If String.IsNullOrEmpty(_authLogin) Then
            Throw New Exception("Invalid login for generating auth factor.")
        End If

        If String.IsNullOrEmpty(_authPassword) Then
            Throw New Exception("Invalid password for generating auth factor.")
        End If

        ' Concatenate authentication data
        Dim authFact As String = String.Format("{0}{1}{2}", _authLogin, __AUTH_FACTOR_SEPARATOR__, _authPassword)

        ' Return factors
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(authFact))
    End Function


    ''' <summary>
    ''' Submit request to API
    ''' </summary>
    ''' <returns>APIResponse instance</returns>
    <ComVisible(True)> _
    Public Overridable Function submit() As APIResponse
        Try

            ' Update progress info (20%, 60%, 20%)
            If _progressPercentage > 100 - _progressPercShare Then
                ' The carried-over progress is capped at 100 minus the share (50), so the
                ' remaining steps have room.
                _progressPercentage = 100 - _progressPercShare
            End If

            ' The remainder is split 20% and 60% before sending, and the response takes progress
            ' to 100. From 0 the reports are 20, 80 and 100. From 50, avPerc is 50 and the reports
            ' are 60, 90 and 100.
            Dim avPerc As Integer = 100 - _progressPercentage

            ' Update progress percentage and notify progress
            _progressPercentage += (20 * avPerc \ 100)
            notifyRequestSubmitProgress(_progressPercentage)

            ' progress percentage value to previous value + avPerc
            _progressPercentage += (60 * avPerc \ 100)
            notifyRequestSubmitProgress(_progressPercentage)

            ' Send request
            Dim response As HttpWebResponse = CType(_httpRequest.GetResponse(), HttpWebResponse)
            ' 100% and completion are raised before the status is checked, so listeners see
            ' completion even when the status check then throws.
            notifyRequestSubmitProgress(100)
            notifyRequestSubmitComplete()

            ' Assert Response status code
            assertRequestHTTPStatusCode(response.StatusCode)

            ' Parse response
            Return APIResponse.create(response)

        Catch ex As Exception
            Throw ex

        End Try
    End Function


    ''' <summary>
    ''' Write request data to http request stream
    ''' </summary>
    ''' <param name="requestData">Request data as string value</param>
    Protected Friend Sub writeRequestStreamData(ByVal requestData As String)

        ' A body sent under a gzbin label is the base64 of its gzip, as gzbin responses are.
        If _contentType = DataContentType.DCT_GZBIN_XML OrElse _contentType = DataContentType.DCT_GZBIN_WWW_URL_ENCODED Then
            requestData = Convert.ToBase64String(MessageUtil.gzCompress(requestData))
        End If

        ' First we create our data as a byte array
        Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(requestData)
        writeRequestStreamData(data)
    End Sub

    ''' <summary>
    ''' Write request data bytes to http request stream
    ''' </summary>
    ''' <param name="data">Request data bytes</param>
    Protected Friend Sub writeRequestStreamData(ByVal data() As Byte)

        ' next, we set the ContentLength of the request
        ' based on the length of the data variable
        _httpRequest.ContentLength = data.Length

        ' and last, we get the stream and write the
        ' data to it
        Dim s As Stream = _httpRequest.GetRequestStream
        s.Write(data, 0, data.Length)
        s.Flush()
        s.Close()
    End Sub

    ''' <summary>
    ''' Pull authentication data from set account profile
    ''' </summary>
    Protected Friend Sub pullAuthInfoFromProfile()

        If _authProfile IsNot Nothing Then
            _authModel = _authProfile.getAuthModel
            _authLogin = _authProfile.getAuthLogin
            _authPassword = _authProfile.getAuthPassword
            _authApiKey = _authProfile.getAuthApiKey
        End If
    End Sub

    Private Sub validateAuth()
        ' There is no Case Else here, so an unknown model passes and only fails later in
        ' getAuthData.
        Select Case _authModel
            ' Validate plain authentication params
            Case AuthModel.PORTAL_PASS
                ' Plain auth needs both a login and a password, and an empty API key is allowed in
                ' that case.
                If String.IsNullOrEmpty(_authLogin) OrElse String.IsNullOrEmpty(_authPassword) Then
                    Throw New Exception("Missing account login and password for plain authentication.")
                End If

            ' Validate API Key Authentication
            Case AuthModel.API_KEY
                If String.IsNullOrEmpty(_authApiKey) Then
                    Throw New Exception("Missing or invalid API key for authentication.")
                End If

        End Select
    End Sub

#End Region

#End Region

#End Region

End Class
End Namespace
