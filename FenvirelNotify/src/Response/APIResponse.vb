Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Request
Imports Fenvirel.Notify.Utils

Namespace Response

    ''' <summary>
    ''' Class for handling API response objects from API calls. 
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True), _
     System.Runtime.InteropServices.Guid("350CEA2E-219F-4DBC-B502-3A881E184812"), _
     System.Runtime.InteropServices.ProgId("Notify.APIResponse")> _
    Public Class APIResponse

        ''' <summary>
        ''' HTTP status as passed to initResponse. The subclass create methods copy it from a base
        ''' APIResponse instead of reading the HTTP reply again.
        ''' </summary>
        Protected _httpStatusCode As Int32
        ''' <summary>
        ''' Inner XML of the reply's data element, rewrapped in one data root, or an empty string
        ''' when the reply had no data element. Subclasses load it with XmlDocument and select paths
        ''' that start with "data/".
        ''' </summary>
        Protected _dataFragment As String

        ''' <summary>
        ''' Handshake id from the reply, cast to RequestHandshake. assertRequestHandShake throws for
        ''' every value other than HSHK_OK, and subclasses copy this field from the base response.
        ''' </summary>
        Protected _requestHandShake As RequestHandshake
        ''' <summary>
        ''' Envelope pattern shared by isValidAPIXMLResponse and extractData, so the shape check and
        ''' the extraction agree on what a reply looks like.
        ''' </summary>
        Private Shared _responseXMLPattern As String

        ''' <summary>
        ''' Defaults are status 0, an empty fragment and HSHK_ERR_UNKNOWN. An instance that was
        ''' never initialised reads as failed, not as acknowledged.
        ''' </summary>
        Public Sub New()
            _httpStatusCode = 0
            _dataFragment = String.Empty
            _requestHandShake = RequestHandshake.HSHK_ERR_UNKNOWN
        End Sub

        ''' <summary>
        ''' The root must be response and must hold a non-empty handshake element. The data element
        ''' is optional. Singleline lets "." match newlines, so pretty-printed XML still matches.
        ''' </summary>
        Shared Sub New()
            _responseXMLPattern = String.Empty
            ' Between the fixed tags the pattern allows nothing, so "<response>" must be followed
            ' directly by "<handshake>", and "</data>" directly by "</response>". Only the
            ' handshake and data contents may span lines. For example,
            ' "<response><handshake><id>0</id></handshake></response>" matches with the data group
            ' absent, while a reply with no handshake element never matches.
            _responseXMLPattern = "<response><handshake>.+</handshake>(<data>(.*)</data>)?</response>"
        End Sub

        ''' <summary>
        ''' Fills an instance built by create from the decoded body text. Any exception propagates,
        ''' so create never returns an instance whose envelope, id or handshake failed.
        ''' </summary>
        Private Sub initResponse(ByVal statusCode As Int32, ByVal responseStr As String)
            ' The shape check comes first. A body that is not this envelope fails here, before any
            ' XML parsing.
            If (Not isValidAPIXMLResponse(responseStr)) Then
                ' This is a plain Exception, not a RequestException, so a handler that catches
                ' only RequestException does not catch a malformed body.
                Throw New Exception("Unknown response was received from the server.")
            End If
            ' Status code and data are stored before the handshake check. A failed handshake still
            ' throws, so callers only ever get acknowledged responses.
            _httpStatusCode = statusCode
            ' extractData also sets the handshake field that the next call checks, so the two
            ' calls cannot swap places.
            extractData(responseStr)
            assertRequestHandShake()
        End Sub

        ''' <summary>
        ''' Used only for the handshake id, which is required. The data node is optional and is
        ''' checked inline with an If instead.
        ''' </summary>
        Private Sub assertResponseXMLNode(ByVal node As XmlNode)
            If node Is Nothing Then
                throwInvalidResponseFormatException()
            End If
        End Sub

        ''' <summary>
        ''' Always throws, so a Nothing node never gets past assertResponseXMLNode.
        ''' </summary>
        Private Sub throwInvalidResponseFormatException()
            Throw New Exception("Missing or invalid response format.")
        End Sub

        ''' <summary>
        ''' Parses the envelope in three steps: cut out the first regex match, load it as XML, then
        ''' read the required handshake id and the optional data element into the fields.
        ''' </summary>
        Private Sub extractData(ByVal responseStr As String)
            Try
                ' Only the first match is parsed. Text outside the response element is dropped
                ' before LoadXml. The greedy ".+" stretches a match to the last closing tag.
                Dim matches As MatchCollection = Regex.Matches(responseStr, _responseXMLPattern, RegexOptions.Singleline)
                If matches.Count = 0 Then
                    Throw New Exception("Missing or invalid response data format.")
                End If
                responseStr = matches(0).Value
                Dim xmlDoc As New XmlDocument()
                ' LoadXml throws XmlException if the matched text is not well-formed XML, even
                ' though it passed the regex.
                xmlDoc.LoadXml(responseStr)
                ' The path starts at the document node, so it finds an id only directly under the
                ' root response's handshake. For "<response><handshake>x</handshake></response>",
                ' which passes the regex, this returns Nothing and the next line throws the format
                ' exception.
                Dim dataNode As XmlNode = xmlDoc.SelectSingleNode("response/handshake/id")
                assertResponseXMLNode(dataNode)
                ' Convert.ToInt32 throws FormatException if the id is not an integer. The value is
                ' cast to the enum without a range check. Unlisted values reach Case Else in
                ' assertRequestHandShake.
                _requestHandShake = CType(Convert.ToInt32(dataNode.InnerText), RequestHandshake)
                dataNode = xmlDoc.SelectSingleNode("response/data")
                If Not dataNode Is Nothing Then
                    ' The content is rewrapped in a data root so subclasses can select "data/...".
                    ' With no data element the fragment stays an empty string.
                    _dataFragment = String.Format("<data>{0}</data>", dataNode.InnerXml)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Builds the base response from an HTTP reply. The result always carries HSHK_OK, because
        ''' initResponse throws for any other handshake. The subclasses' create methods then read
        ''' its fragment.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Shared Function create(ByVal resp As HttpWebResponse) As APIResponse
            ' The whole body is read and the reader closed before the content type is checked.
            ' Closing the StreamReader also closes the response stream.
            If resp Is Nothing Then
                ' A Nothing reply is rejected before any stream is opened.
                Throw New ArgumentNullException()
            End If
            Dim reader As New StreamReader(resp.GetResponseStream())
            Dim respStr As String = reader.ReadToEnd()
            reader.Close()
            ' The label check looks only at the reply's ContentType header, and a failed check
            ' discards the body already read.
            If Not RequestUtil.isValidContentTypeLabel(resp.ContentType) Then
                Throw New Exception("Unknown response content type label.")
            End If
            Dim ct As String = RequestUtil.getDataContentTypeFromLabel(resp.ContentType)
            ' For the gzbin XML and JSON labels the body is expected to be base64 text holding gzip data.
            ' Convert.FromBase64String throws FormatException on anything else. Other content
            ' types are parsed as raw text.
            If ct = DataContentType.DCT_GZBIN_XML OrElse ct = DataContentType.DCT_GZBIN_JSON Then
                Dim bytes() As Byte = Convert.FromBase64String(respStr)
                If bytes Is Nothing Then
                    Throw New Exception("Invalid response data for submitted request.")
                End If
                ' The decompressed text goes through the same envelope check as an uncompressed
                ' reply.
                respStr = MessageUtil.gzDecompress(bytes)
            End If
            Dim apiResp As New APIResponse()
            ' StatusCode is an HttpStatusCode value converted to its number, so HttpStatusCode.OK
            ' is stored as 200.
            apiResp.initResponse(resp.StatusCode, respStr)
            Return apiResp
        End Function

        ''' <summary>
        ''' Converts the stored handshake into an exception. HSHK_OK returns at once. Each listed
        ''' error value throws a RequestException whose message starts with "Request handshake
        ''' failure!" and which receives the code. Any other value throws a plain Exception with
        ''' only that prefix.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Sub assertRequestHandShake()
            Dim errMsg As String
            If _requestHandShake = Enums.RequestHandshake.HSHK_OK Then
                Return
            End If
            errMsg = "Request handshake failure!"
            Select Case _requestHandShake
                Case RequestHandshake.HSHK_ERR_RH_CONTENT_TYPE
                    Throw New RequestException([String].Format("{0} Missing or invalid request content type.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_RH_HTTP_ACCEPT
                    Throw New RequestException([String].Format("{0} Missing or invalid response content type.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_UA_AUTH
                    Throw New RequestException([String].Format("{0} User authentication failed.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_UA_MODEL
                    Throw New RequestException([String].Format("{0} Missing or invalid authentication model.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_UA_PID
                    Throw New RequestException([String].Format("{0} Missing or invalid authentication PID.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_UA_API_NO_ACCESS
                    Throw New RequestException([String].Format("{0} API access is disabled in your account.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_UA_API_NO_PPASS
                    Throw New RequestException([String].Format("{0} Portal authentication factor is disabled over API calls.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_SM_PROCESSED
                    Throw New RequestException([String].Format("{0} The scheduled message is already processed.", errMsg), _
                       _requestHandShake)
                Case RequestHandshake.HSHK_ERR_SM_CANCELLED
                    Throw New RequestException([String].Format("{0} The scheduled message was cancelled.", errMsg), _
                       _requestHandShake)
                Case RequestHandshake.HSHK_ERR_SM_NOT_SCHEDULED
                    Throw New RequestException([String].Format("{0} The message has not been scheduled.", errMsg), _
                       _requestHandShake)
                Case RequestHandshake.HSHK_ERR_MR_REFERENCE_ID
                    Throw New RequestException([String].Format("{0} Missing or invalid message reference identifier.", errMsg), _
                       _requestHandShake)
                Case RequestHandshake.HSHK_ERR_SM_MESSAGE_ID
                    Throw New RequestException([String].Format("{0} Missing or invalid destination message identifier.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_SM_REFERENCE_ID
                    Throw New RequestException([String].Format("{0} Missing or invalid message reference for scheduled message.", errMsg), _
                       _requestHandShake)
                Case RequestHandshake.HSHK_ERR_SM_CATEGORY
                    Throw New RequestException([String].Format("{0} Missing or invalid scheduled messages category.", errMsg), _
                       _requestHandShake)
                Case RequestHandshake.HSHK_ERR_SM_DATETIME
                    Throw New RequestException([String].Format("{0} Missing or invalid date and time filters for loading scheduled messages.", errMsg), _
                       _requestHandShake)
                Case RequestHandshake.HSHK_ERR_SM_UTC_OFFSET
                    Throw New RequestException([String].Format("{0} Invalid UTC offset for message schedule time.", errMsg), _
                       _requestHandShake)
                Case RequestHandshake.HSHK_ERR_DATA
                    Throw New RequestException([String].Format("{0} Missing request data.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_BAD_REQUEST
                    Throw New RequestException([String].Format("{0} Bad request.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_INTERNAL
                    Throw New RequestException([String].Format("{0} Interval server error.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_ACCESS_DENIED
                    Throw New RequestException([String].Format("{0} Access denied for request.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_API_RETIRED
                    Throw New RequestException([String].Format("{0} The API version for the request has been retired.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_SERVICE
                    Throw New RequestException([String].Format("{0} Service request not granted.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_ACCT_INACTIVE
                    Throw New RequestException([String].Format("{0} Account is currently inactive.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_ACCT_SUSPENDED
                    Throw New RequestException([String].Format("{0} Account is currently suspended.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_IDEMPOTENCY_KEY
                    Throw New RequestException([String].Format("{0} Invalid request idempotency key.", errMsg), _
                        _requestHandShake)
                Case RequestHandshake.HSHK_ERR_API_VERSION
                    Throw New RequestException([String].Format("{0} Invalid request API version.", errMsg), _
                        _requestHandShake)

                Case RequestHandshake.HSHK_ERR_MR_DESTINATIONS
                    Throw New RequestException([String].Format("{0} Invalid message destination parameter.", errMsg), _
                            _requestHandShake)
                Case RequestHandshake.HSHK_ERR_MR_PARAMETER
                    Throw New RequestException([String].Format("{0} Missing or invalid request parameter.", errMsg), _
                            _requestHandShake)
                Case RequestHandshake.HSHK_ERR_MR_QUERY_TIME
                    Throw New RequestException([String].Format("{0} Message request time.", errMsg), _
                            _requestHandShake)
                Case RequestHandshake.HSHK_ERR_MR_VOICE_FILE
                    Throw New RequestException([String].Format("{0} Missing or invalid voice message file.", errMsg), _
                            _requestHandShake)
                Case RequestHandshake.HSHK_ERR_MR_VOICE_SIZE
                    Throw New RequestException([String].Format("{0} Voice message file size limit exceeded.", errMsg), _
                            _requestHandShake)
                Case RequestHandshake.HSHK_ERR_MR_STATUS_FILTER
                    Throw New RequestException([String].Format("{0} Missing or invalid message status filter.", errMsg), _
                            _requestHandShake)
                ' HSHK_ERR_UNKNOWN is also the constructor default, so an instance whose handshake
                ' was never read from a reply ends up here.
                Case RequestHandshake.HSHK_ERR_UNKNOWN
                    Throw New RequestException([String].Format("{0} Unknown request handshake error.", errMsg), _
                            _requestHandShake)
                ' Reached by an integer id cast from the reply that matches no listed
                ' RequestHandshake member. This exception carries no handshake code, so handlers
                ' that catch only RequestException miss it.
                Case Else
                    Throw New Exception(errMsg)
            End Select
        End Sub

        ''' <summary>
        ''' Regex.Matches throws ArgumentNullException when s is Nothing, so a null body fails here
        ''' rather than as a shape mismatch.
        ''' </summary>
        Private Function isValidAPIXMLResponse(ByVal s As String) As Boolean
            ' Same pattern and options as extractData. A string that passes here is certain to
            ' give a match there.
            Dim matches As MatchCollection = Regex.Matches(s, _responseXMLPattern, RegexOptions.Singleline)
            Return matches.Count > 0
        End Function

        ''' <summary>
        ''' Base fragment check, hidden in MessageResponse by a Shadows version that also allows
        ''' empty message bodies. The match is not anchored and .+ is greedy.
        ''' "&lt;data&gt;&lt;messages&gt;&lt;message&gt;a&lt;/message&gt;&lt;/messages&gt;&lt;/data&gt;"
        ''' and "&lt;data&gt;&lt;/data&gt;" pass, while "&lt;data&gt;&lt;balance/&gt;&lt;/data&gt;"
        ''' and an empty string fail.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Shared Function isValidDataFragment(ByVal fragment As String) As Boolean
            Dim pattern As String = "<data>(<messages>(<message>.+</message>)+</messages>)?</data>"
            Return Regex.Match(fragment, pattern, RegexOptions.Singleline).Success()
        End Function

        ''' <summary>
        ''' Zero on an instance made with New and never filled from a reply.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function getHTTPStatusCode() As Int32
            Return _httpStatusCode
        End Function

        ''' <summary>
        ''' On instances returned by create this is always HSHK_OK, since initResponse throws for
        ''' any other value.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function getRequestHandShake() As RequestHandshake
            Return _requestHandShake
        End Function

        ''' <summary>
        ''' Friend, so only code in this assembly, such as the subclass create methods, reads the
        ''' raw fragment XML.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Function getDataFragment() As String
            Return _dataFragment
        End Function

    End Class

End Namespace
