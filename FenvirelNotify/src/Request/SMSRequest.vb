Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Utils
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Enums

Namespace Request
    ''' <summary>
    ''' COM-visible request that keeps an SMSComposer in the inherited _composer field and forwards
    ''' most calls to it. Members marked ComVisible(False) are overloads and Shared helpers, which
    ''' COM cannot call. The Ex variants stand in for them, using Optional and Object parameters.
    ''' </summary>
    <ComVisible(True), Guid("7735CD4B-87EE-4035-BD4D-B1B983DFB021"), ProgId("Notify.SMSRequest")> _
    Public Class SMSRequest
        Inherits MessageRequest
        Implements ISMSComposer

#Region "Variables"
        Protected Shared _messageTypes As List(Of Dictionary(Of String, Object)) = Nothing
        ''' <summary>
        ''' Relative resource for SMS sends, set on every submit. getBaseResource exposes it to
        ''' other types in this assembly.
        ''' </summary>
        Private Shared _baseResource As String = "message/sms/send"
#End Region


#Region "Constructor"
        Public Sub New()
            ' The base default constructor runs with no profile, so the composer is also built
            ' without one.
            init(Nothing)
        End Sub

        Public Sub New(ByVal ap As Store.AuthProfile)
            ' Base state is set from the profile before the composer is created from the same
            ' profile.
            MyBase.New(ap)
            init(ap)
        End Sub

        Private Sub init(ByVal ap As Store.AuthProfile)
            If ap Is Nothing Then
                _composer = New SMSComposer()
            Else
                _composer = New SMSComposer(ap)
            End If
        End Sub
#End Region


#Region "SMSComposer Helper Functions"
        ''' <summary>
        ''' Returns whether the message sender identifier used is an alphanumeric 
        ''' string or not
        ''' </summary>
        ''' <returns>Returns true if message sender identfier is an alphanumeric
        ''' string else false</returns>
        ''' <remarks>
        '''     Telecom providers are increasingly supporting the use of 
        '''     alphanumeric strings for originating message sender for messages.
        '''     To use alphanumeric string as message sender, an application must
        '''     first be registered with an upstream SMS aggregator or sponsored 
        '''     by an enterprise entity.<br /><br />
        '''     For further documentation on this concept, also refer to the 
        '''     function of the corresponding <seealso cref="SMSComposer"/> 
        '''     object implemented within the Notify.SDK.
        ''' </remarks>
        <ComVisible(true)> Public Function isAlphaNumbericSenderEx(ByVal sender As String) As Boolean
            ' This instance wrapper exists because COM clients cannot call the Shared overload.
            Return isAlphaNumbericSender(sender)
        End Function

        ''' <remarks>
        '''     Telecom providers are increasingly supporting the use of 
        '''     alphanumeric strings for originating message sender for messages.
        '''     To use alphanumeric string as message sender, an application must
        '''     first be registered with an upstream SMS aggregator or sponsored 
        '''     by an enterprise entity.<br /><br />
        '''     For further documentation on this concept, also refer to the 
        '''     function of the corresponding <seealso cref="SMSComposer"/> 
        '''     object implemented within the Notify.SDK.
        ''' </remarks>
        <ComVisible(False)> Public Shared Function isAlphaNumbericSender(ByVal sender As String) As Boolean
            ' Null or empty input throws instead of returning False, so callers must make sure the
            ' sender is set first.
            If String.IsNullOrEmpty(sender) = True Then
                Throw New Exception("Invalid reference to message sender identifier for determining format.")
            End If

            ' Any non-empty string that is not a valid phone number counts as alphanumeric. So a
            ' mistyped number is reported as an alphanumeric sender rather than rejected.
            Dim isMSISDNSender As Boolean = PhoneUtil.isValidPhoneNumber(sender)
            Return Not isMSISDNSender
        End Function

        ''' <summary>
        ''' Returns the number of valid variables in an SMS message
        ''' </summary>
        ''' <param name="text">Message text for which to return variable count</param>
        ''' <returns>Returns message variable count</returns>
        <ComVisible(False)> Public Shared Function getMessageVariablesCount(ByVal text As String) As Integer
            ' Shared helpers need no composer and work only on the supplied text.
            Return SMSComposer.getMessageVariablesCount(text)
        End Function

        ''' <summary>
        ''' Returns the number of valid variables in current message composer.
        ''' </summary>
        ''' <returns>Returns message variable count</returns>
        <ComVisible(True)> Public Function getMessageVariablesCount() As Integer Implements ISMSComposer.getMessageVariablesCount
            ' Instance members assert the composer before casting it. The cast assumes an
            ' SMSComposer, which both constructors and the submitComposer overloads supply.
            assertComposer()

            Return DirectCast(_composer, SMSComposer).getMessageVariablesCount()
        End Function

        ''' <summary>
        ''' Returns the number of valid variables in current message composer after
        ''' optionally setting the message.
        ''' </summary>
        ''' <param name="message">Message in which to return number of valid variables. 
        ''' Set to null if not message data needs to be set for composer.</param>
        ''' <returns>Returns message variable count</returns>
        <ComVisible(True)> Public Function getMessageVariablesCountEx( _
                ByVal message As String) As Integer Implements ISMSComposer.getMessageVariablesCountEx

            assertComposer()

            ' A non-null message is set on the composer before counting, so it replaces the
            ' current text. Pass Nothing to count the existing text.
            Return DirectCast(_composer, SMSComposer).getMessageVariablesCountEx(message)
        End Function

        ''' <summary>
        ''' Returns a string array containing the variables within a message string
        ''' </summary>
        ''' <param name="trim">Indicates whether variables should be trimmed or not.
        ''' If trimmed variables returned contains padding run-time. If variables
        ''' are not trimmed, variables are returned as extracted from the message.
        ''' For example, given a message 'Hello {  0  }', with <i>trim</i> set to 
        ''' <i>true</i> returns a variable {0}, else returns {  0  }.</param>
        ''' <param name="msg">Message of which to extract and return its variables
        ''' (if any). Set this parameter to null if you wish to return variables
        ''' for a pre-set or existing message data.</param>
        ''' <returns>Returns a string array containing all available variables
        ''' within a message for messages of type ' TEXT ' or ' FLASH ', null for
        ''' messages of type ' WAP_PUSH '. If there are no variables in message, 
        ''' returns a cached empty array.</returns>
        ''' <remarks>
        ''' This method performs string extraction on a per-request basis. The 
        ''' Notify REST API does not support in-message variables. Therefore, when
        ''' submitting a message with this type of variables, validation must be
        ''' performed locally. For instance, the number of variables within 
        ''' message must exactly match the number of variables supplied within a 
        ''' destination value array for message send to be valid.
        ''' </remarks>
        Public Function getMessageVariablesEx( _
                Optional ByVal trim As Boolean = True, _
                Optional ByVal msg As String = Nothing) As String() Implements ISMSComposer.getMessageVariablesEx

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getMessageVariablesEx(trim, msg)
        End Function

        ''' <summary>
        ''' Returns a string array containing the variables within a message string
        ''' </summary>
        ''' <param name="trim">Indicates whether variables should be trimmed or not.
        ''' If trimmed variables returned contains padding run-time. If variables
        ''' are not trimmed, variables are returned as extracted from the message.
        ''' For example, given a message 'Hello {  0  }', with <i>trim</i> set to 
        ''' <i>true</i> returns a variable {0}, else returns {  0  }.</param>
        ''' <remarks>
        ''' Returns a string array containing all available variables within an
        ''' application message for messages of type ' TEXT ' or ' FLASH ', null 
        ''' for messages of type ' WAP_PUSH '. If there are no variables in 
        ''' message, returns a cached empty array. 
        ''' </remarks>
        <ComVisible(False)> Public Function getMessageVariables(ByVal trim As Boolean) As String() Implements ISMSComposer.getMessageVariables
            assertComposer()

            Return DirectCast(_composer, SMSComposer).getMessageVariables(trim)
        End Function

        <ComVisible(False)> Public Function getMessageVariables() As String() Implements ISMSComposer.getMessageVariables
            assertComposer()

            Return DirectCast(_composer, SMSComposer).getMessageVariables()
        End Function

        ''' <remarks>
        ''' Returns a string array containing all available variables within a 
        ''' local message string for messages of type ' TEXT ' or ' FLASH ', null 
        ''' for messages of type ' WAP_PUSH '. If supplied message contains no 
        ''' variables, returns a cached reference to an empty array. 
        ''' </remarks>
        Public Shared Function getMessageVariables(ByVal msg As String) As String()
            ' Variables are trimmed, so '{  0  }' comes back as '{0}'. Use the two-argument
            ' overload to keep the padding.
            Return SMSComposer.getMessageVariables(msg, True)
        End Function

        ''' <summary>
        ''' Returns a string array containing all available variables within a local
        ''' message string for messages of type 'TEXT' or 'FLASH', null for messages
        ''' of type 'WAP_PUSH'. If supplied message contains no variables, returns 
        ''' a cached reference to an empty array
        ''' </summary>
        ''' <param name="msg">Message of which to extract its variables (if any)</param>
        ''' <param name="trim">Specifies whether variables should be trimmed or not. 
        ''' If trimmed variables returned contains padding run-time. If variables 
        ''' are not trimmed, variables are returned as extracted from message.
        ''' For example, given a message 'Hello {  0  }', with 'trim' set to true 
        ''' returns a variable {0}, else returns {  0  }</param>
        Public Shared Function getMessageVariables( _
                ByVal msg As String, ByVal trim As Boolean) As String()

            Return SMSComposer.getMessageVariables(msg, trim)
        End Function

        ''' <summary>
        ''' Returns the number of messages required to send application message to
        ''' ascertain correspondent destination
        ''' </summary>
        ''' <returns>Returns number of messages required to send application 
        ''' message</returns>
        ''' <remarks>
        '''     The message count returned assumes the use of variables within 
        '''     message for message personalisation. The actual count per 
        '''     individual destination could be lesser than the value returned 
        '''     for personalised destinations.
        ''' </remarks>
        Public Function getMessageCount() As Integer Implements ISMSComposer.getMessageCount
            assertComposer()

            Return DirectCast(_composer, SMSComposer).getMessageCount()
        End Function

        ''' <summary>
        ''' Returns the number of messages required to send application message to
        ''' ascertain correspondent destination
        ''' </summary>
        ''' <param name="message">Message of which to return message count</param>
        ''' <param name="type">Message type of which to calculate count</param>
        ''' <returns>Returns number of messages required to send application 
        ''' message</returns>
        ''' <remarks>
        '''     The message count returned assumes the use of variables within 
        '''     message for message personalisation. The actual count per 
        '''     individual destination could be lesser than the value returned 
        '''     for personalised destinations.
        ''' </remarks>
        <ComVisible(True)> Public Function getMessageCountEx( _
                ByVal message As String, ByVal type As TextMessageType) _
                As Integer Implements ISMSComposer.getMessageCountEx

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getMessageCountEx(message, type)
        End Function

        ''' <summary>
        ''' Returns the number of messages required to send application message to
        ''' ascertain correspondent destination
        ''' </summary>
        ''' <param name="msg">Message of which to return message count</param>
        ''' <param name="type">Message type of which to calculate count</param>
        ''' <returns>Returns number of messages required to send application 
        ''' message</returns>
        ''' <remarks>
        '''     The message count returned assumes the use of variables within 
        '''     message for message personalisation. The actual count per 
        '''     individual destination could be lesser than the value returned 
        '''     for personalised destinations.
        ''' </remarks>
        <ComVisible(False)> Public Shared Function getMessageCount( _
                ByVal msg As String, ByVal type As TextMessageType) _
                As Integer

            Return SMSComposer.getMessageCount(msg, type)
        End Function

        <ComVisible(True)> Public Function getRegisteredSenderIds() As String() Implements ISMSComposer.getRegisteredSenderIds
            assertComposer()

            Return DirectCast(_composer, SMSComposer).getRegisteredSenderIds()
        End Function

        Public Function getUserDefaultTextMessageType() As Enums.TextMessageType
            ' Without a profile, or when the profile holds no user data, the default type is TEXT.
            If _authProfile Is Nothing = True Then
                Return TextMessageType.TEXT
            End If

            Dim udata As Store.UserData = _authProfile.getUserData()

            If udata Is Nothing = True Then
                Return TextMessageType.TEXT
            End If

            Return udata.getDefaultTextMessageType()
        End Function

        <ComVisible(False)> Public Shared Function getMessageTypes() _
                As List(Of TextMessageType)

            Return SMSComposer.getMessageTypes()
        End Function

        ''' <returns>Returns the message type to be transmitted to Notify server
        ''' for set message type ID.</returns>
        <ComVisible(True)> Public Function getMessageType() As TextMessageType Implements ISMSComposer.getMessageType
            assertComposer()

            Return DirectCast(_composer, SMSComposer).getMessageType()
        End Function

        <ComVisible(True)> Public Function getDefaultMessageType() As TextMessageType Implements ISMSComposer.getDefaultMessageType
            assertComposer()

            Return DirectCast(_composer, SMSComposer).getDefaultMessageType()
        End Function
#End Region


#Region "Request Submission"
        ''' <summary>
        ''' Ensures all information required for sending an SMS message to Notify 
        ''' server is set and available
        ''' </summary>
        Protected Shadows Sub validate()
            ' This is Shadows, not Overrides, so a call through a MessageRequest reference runs
            ' only the base checks. submit() here calls this version, which runs the base checks
            ' first and then requires a sender.
            MyBase.validate()

            Dim sender As String = DirectCast(_composer, SMSComposer).getSender()
            Dim type As TextMessageType = getMessageType()

            If String.IsNullOrEmpty(sender) = True Then
                Throw New Exception("Message sender has not been set.")
            End If

            ' Only WAP_PUSH needs a URL; TEXT and FLASH pass without one.
            If type = TextMessageType.WAP_PUSH AndAlso _
                    String.IsNullOrEmpty( _
                            DirectCast(_composer, SMSComposer).getWapURL()) = True Then

                Throw New Exception("URL for wap push message has not been set.")
            End If
        End Sub

        ''' <summary>
        ''' Friend, so only types in this assembly can read the SMS send path.
        ''' </summary>
        Friend Shared Function getBaseResource() As String
            Return _baseResource
        End Function

        <ComVisible(True)> Public Overrides Function submit() As Response.APIResponse
            ' Progress restarts at zero on every call and is reported as 30, 80 and then 100. All
            ' three updates fire before the HTTP request is initialised and its data written. So
            ' 100 means the request is prepared, not that the server has answered.
            _progressPercentage = 0

            validate()

            _progressPercentage += 30
            updateRequestSubmitProgress()

            _progressPercentage += 50
            updateRequestSubmitProgress()

            ' The resource is set before initHttpRequest() is called; keep that order so the
            ' request targets the SMS send path.
            setRequestResource(_baseResource)

            _progressPercentage = 100
            updateRequestSubmitProgress()

            initHttpRequest()

            ' The data writer takes a list of composers, so the single composer is wrapped in a
            ' one-element list.
            Dim sclist As New List(Of SMSComposer)
            sclist.Add(DirectCast(_composer, SMSComposer))

            Dim dw As Build.DataWriter = createDataWriter()
            writeRequestStreamData(dw.getSMSRequestData(sclist))

            ' The raw base submit result is wrapped as a MessageResponse for the caller.
            Return Response.MessageResponse.create(MyBase.submit())
        End Function

        Public Shared Function submitComposer(ByVal sc As SMSComposer, _
                ByVal ap As Store.AuthProfile) As Response.APIResponse

            Return submitComposer(sc, ap, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' The profile must be non-null and already authenticated, because it is not authenticated
        ''' here. Any model other than API_KEY is sent with login and password.
        ''' </summary>
        <ComVisible(False)> Public Shared Function submitComposer( _
                ByVal sc As SMSComposer, ByVal ap As Store.AuthProfile, _
                ByVal spea As [Delegate], ByVal scea As [Delegate]) As Object

            If ap Is Nothing = True Then
                Throw New Exception( _
                        "Invalid reference to authentication profile for " & _
                        "request.")
            End If

            If ap.authenticated() = False Then
                Throw New Exception( _
                        "Authentication profile for request has not been " & _
                        "authenticated for request.")
            End If

            Dim resp As Object

            If ap.getAuthModel() = AuthModel.API_KEY Then
                resp = submitComposer(sc, ap.getAuthApiKey(), spea, scea)
            Else
                resp = submitComposer(sc, ap.getAuthLogin(), _
                        ap.getAuthPassword(), spea, scea)
            End If

            Return resp
        End Function

        <ComVisible(False)> Public Shared Function submitComposer( _
                ByVal sc As SMSComposer, ByVal apiKey As String) _
                As Response.APIResponse
            Return submitComposer(sc, apiKey, Nothing, Nothing)
        End Function

        <ComVisible(False)> Public Shared Function submitComposer( _
                ByVal sc As SMSComposer, ByVal apiKey As String, _
                ByVal spea As [Delegate], ByVal scea As [Delegate]) As Object

            If sc Is Nothing = True Then
                Throw New Exception( _
                        "Invalid reference to message object for request.")
            End If

            If String.IsNullOrEmpty(apiKey) = True Then
                Throw New Exception("Invalid API key for request.")
            End If

            ' A fresh request is built for each call with no profile, so authentication comes only
            ' from the values set below.
            Dim request As New SMSRequest()
            Dim resp As Object

            request.setAuthModel(AuthModel.API_KEY)
            request.setAuthApiKey(apiKey)
            ' The caller's composer object itself is attached, not a copy, so its current message
            ' and destinations are what gets sent.
            request._composer = sc

            ' Handlers are attached only when both delegates are given, so a single delegate on
            ' its own is ignored. Each must be of the exact handler type, or DirectCast throws
            ' InvalidCastException.
            If spea IsNot Nothing AndAlso scea IsNot Nothing Then
                AddHandler request.onSubmitProgressChanged, DirectCast(spea, Events.SubmitProgressEventHandler)
                AddHandler request.onSubmitCompleted, DirectCast(scea, Events.SubmitCompletedEventHandler)
            End If

            resp = request.submit()

            ' Detaching uses the same condition as attaching, so the caller's handlers are not
            ' left on the request after the call.
            If spea IsNot Nothing AndAlso scea IsNot Nothing Then
                RemoveHandler request.onSubmitProgressChanged, DirectCast(spea, Events.SubmitProgressEventHandler)
                RemoveHandler request.onSubmitCompleted, DirectCast(scea, Events.SubmitCompletedEventHandler)
            End If

            Return resp
        End Function

        <ComVisible(False)> Public Shared Function submitComposer( _
                ByVal sc As SMSComposer, ByVal plogin As String, _
                ByVal ppass As String) As Response.APIResponse

            Return submitComposer(sc, plogin, ppass, Nothing, Nothing)
        End Function

        <ComVisible(False)> Public Shared Function submitComposer( _
                ByVal sc As SMSComposer, ByVal plogin As String, _
                ByVal ppass As String, ByVal spea As [Delegate], _
                ByVal scea As [Delegate]) As Object

            If sc Is Nothing = True Then
                Throw New Exception( _
                        "Invalid reference to message object for request.")
            End If

            If String.IsNullOrEmpty(plogin) = True Then
                Throw New Exception("Invalid account login for request.")
            End If

            If String.IsNullOrEmpty(ppass) = True Then
                Throw New Exception("Invalid account password for request.")
            End If

            Dim request As New SMSRequest()
            Dim resp As Object

            ' Same flow as the API key overload, but it uses PORTAL_PASS with login and password,
            ' and both must be non-empty.
            request.setAuthModel(AuthModel.PORTAL_PASS)
            request.setAuthLogin(plogin)
            request.setAuthPassword(ppass)
            request._composer = sc

            If spea IsNot Nothing AndAlso scea IsNot Nothing Then
                AddHandler request.onSubmitProgressChanged, DirectCast(spea, Events.SubmitProgressEventHandler)
                AddHandler request.onSubmitCompleted, DirectCast(scea, Events.SubmitCompletedEventHandler)
            End If

            resp = request.submit()

            If spea IsNot Nothing AndAlso scea IsNot Nothing Then
                RemoveHandler request.onSubmitCompleted, DirectCast(scea, Events.SubmitCompletedEventHandler)
                RemoveHandler request.onSubmitProgressChanged, DirectCast(spea, Events.SubmitProgressEventHandler)
            End If

            Return resp
        End Function

        ''' <summary>
        ''' Submits supplied message to designated recipients
        ''' </summary>
        ''' <param name="sc">Reference to message to send using this request object</param>
        ''' <returns>Returns a MessageResponse object if message was sent succssfully</returns>
        <ComVisible(True)> Public Function submitComposerEx( _
                ByVal sc As SMSComposer, _
                Optional ByVal spea As [Delegate] = Nothing, _
                Optional ByVal scea As [Delegate] = Nothing) _
                As Response.APIResponse

            If sc Is Nothing = True Then
                Throw New Exception("Invalid reference to text message object.")
            End If

            If Not TypeOf sc Is SMSComposer Then
                Throw New Exception( _
                        "Invalid message reference for sending text message.")
            End If

            'Pull auth information from existing authentication profile
            pullAuthInfoFromProfile()

            Dim resp As Response.APIResponse

            ' The auth model is read only after pullAuthInfoFromProfile, so it reflects the
            ' profile. An API key wins. Otherwise an attached profile is used, and it must already
            ' be authenticated. Only when there is no profile does it fall back to the stored
            ' login and password.
            If CDbl(getAuthModel()) = AuthModel.API_KEY Then
                resp = submitComposer(sc, getAuthApiKey(), spea, scea)
            Else
                If _authProfile Is Nothing = False Then
                    resp = submitComposer(sc, _authProfile, spea, scea)
                Else
                    resp = submitComposer(sc, getAuthLogin(), _
                            getAuthPassword(), spea, scea)
                End If
            End If

            Return resp
        End Function
#End Region


#Region "Submit Composer Methods"
        ''' <summary>
        ''' Dispatches on the shape of the arguments. When arg2 is Nothing, arg1 must be an
        ''' AuthProfile or a String API key, and anything else raises ArgumentException. When arg2
        ''' is set, arg1 is the login and arg2 the password. A non-String arg1 becomes Nothing
        ''' through TryCast and is then rejected as an invalid login.
        ''' </summary>
        <ComVisible(False)> Public Shared Function submitComposer(ByVal sc As SMSComposer, _
                ByVal arg1 As Object, Optional ByVal arg2 As String = Nothing, _
                Optional ByVal spea As [Delegate] = Nothing, _
                Optional ByVal scea As [Delegate] = Nothing) As Response.APIResponse

            If sc Is Nothing = True Then
                Throw New Exception( _
                        "Invalid reference to message object for request.")
            End If

            Dim resp As Response.APIResponse

            If arg2 Is Nothing = True Then
                If TypeOf arg1 Is Store.AuthProfile = True Then
                    resp = submitComposer(sc, TryCast(arg1, Store.AuthProfile), spea, scea)
                ElseIf TypeOf arg1 Is String = True Then
                    resp = submitComposer(sc, TryCast(arg1, String), spea, scea)
                Else
                    Throw New ArgumentException("Invalid argument.", "arg1")
                End If
            Else
                If arg1 Is Nothing = True Then
                    Throw New Exception("Invalid account login for request.")
                End If

                resp = submitComposer(sc, TryCast(arg1, String), arg2, spea, scea)
            End If

            Return resp
        End Function
#End Region


#Region "SMSComposer Overrides"
        ''' <remarks>
        ''' Personalised message requires variables be supplied. If variables are
        ''' not supplied, the message is rejected by the api as invalid data.
        ''' </remarks>
        <ComVisible(False)> Public Overrides Function addDestination( _
                ByVal phoneNumber As String, ByVal throwEx As Boolean) _
                As NumberAddInfo

            ' A personalised message needs values for every destination, so a bare number is
            ' refused. With throwEx it throws; otherwise it returns NAI_REJTD_VALUES_EMPTY and
            ' nothing is added. This overload does not call assertComposer itself, while the
            ' single-argument overload asserts before delegating here.
            If DirectCast(_composer, SMSComposer).isPersonalised() = True Then
                If throwEx = True Then
                    Throw New Exception( _
                            "Variables must be supplied when adding " & _
                            "destinations for personalised message.")
                Else
                    Return Enums.NumberAddInfo.NAI_REJTD_VALUES_EMPTY
                End If
            End If

            Return _composer.addDestination(phoneNumber, throwEx)
        End Function

        ''' <summary>
        ''' The single-argument form throws on rejection instead of returning a rejection code.
        ''' </summary>
        <ComVisible(True)> Public Overrides Function addDestination(ByVal phoneNumber As String) As NumberAddInfo
            assertComposer()

            Return addDestination(phoneNumber, True)

        End Function

        ''' <summary>
        ''' Adds a number to list of destinations to which the message is delivered
        ''' </summary>
        ''' <returns>Returns an enumerated value to indicate number write result</returns>
        ''' <remarks>This method is similar to the default addDestination() method
        ''' but ignores variable values set while adding the specified destination. 
        ''' Use this method with care</remarks>
        <ComVisible(False)> Public Overloads Function addDestination(ByVal phoneNumber As String, _
                                                                      ByVal throwEx As Boolean, _
                                                                      ByVal values() As String) As NumberAddInfo Implements ISMSComposer.addDestination
            assertComposer()
            Return DirectCast(_composer, SMSComposer).addDestination(phoneNumber, throwEx, values)
        End Function

        <ComVisible(False)> Public Overloads Function addDestination(ByVal phoneNumber As String, _
                                                                      ByVal throwEx As Boolean, _
                                                                      ByVal values() As String, _
                                                                      ByVal messageId As String) As NumberAddInfo Implements ISMSComposer.addDestination
            assertComposer()
            Return DirectCast(_composer, SMSComposer).addDestination(phoneNumber, throwEx, values, messageId)
        End Function

        ''' <remarks>
        ''' This method allows for specification of variable values for destinations
        ''' added to serve in personalised message contacts
        ''' </remarks>
        <ComVisible(False)> Public Overloads Function addDestination(ByVal phoneNumber As String, _
                                                                      ByVal values() As String) As NumberAddInfo Implements ISMSComposer.addDestination
            assertComposer()
            Return DirectCast(_composer, SMSComposer).addDestination(phoneNumber, values)
        End Function

        <ComVisible(False)> Public Overloads Function addDestination(ByVal phoneNumber As String, _
                                                                      ByVal values() As String, _
                                                                      ByVal messageId As String) As NumberAddInfo Implements ISMSComposer.addDestination
            assertComposer()
            Return DirectCast(_composer, SMSComposer).addDestination(phoneNumber, values, messageId)
        End Function

        ''' <remarks>
        ''' This method provides for a speedy addition of personalised destinations
        ''' to destination cache. It does not do any form of validation for a given 
        ''' number or values with message variables.
        ''' </remarks>
        <ComVisible(False)> Public Function addPersonalisedDestination( _
                ByVal phoneNumber As String, _
                ByVal values() As String) As NumberAddInfo Implements ISMSComposer.addPersonalisedDestination

            assertComposer()

            Return DirectCast(_composer, SMSComposer).addPersonalisedDestination(phoneNumber, values)
        End Function

        <ComVisible(False)> Public Function addPersonalisedDestination( _
                ByVal phoneNumber As String, ByVal values() As String, _
                ByVal messageId As String) As NumberAddInfo Implements ISMSComposer.addPersonalisedDestination

            assertComposer()

            Return DirectCast(_composer, SMSComposer).addPersonalisedDestination( _
                    phoneNumber, values, messageId)
        End Function

        <ComVisible(False)> Public Function addPersonalisedDestination( _
                ByVal phoneNumber As String, ByVal throwEx As Boolean, _
                ByVal values() As String) As NumberAddInfo Implements ISMSComposer.addPersonalisedDestination

            assertComposer()

            Return DirectCast(_composer, SMSComposer).addPersonalisedDestination( _
                    phoneNumber, throwEx, values)
        End Function

        <ComVisible(False)> Public Function addPersonalisedDestination( _
                ByVal phoneNumber As String, ByVal throwEx As Boolean, _
                ByVal values() As String, ByVal messageId As String) As NumberAddInfo Implements ISMSComposer.addPersonalisedDestination

            assertComposer()

            Return DirectCast(_composer, SMSComposer).addPersonalisedDestination( _
                    phoneNumber, throwEx, values, messageId)
        End Function

        ''' <remarks>
        ''' This method provides for a speedy addition of personalised destinations
        ''' to destination cache. It does not do any form of validation for a given 
        ''' number or values with message variables. 
        ''' </remarks>
        <ComVisible(True)> Public Function addPersonalisedDestinationEx( _
                ByVal phoneNumber As String, _
                Optional ByVal throwEx As Boolean = True, _
                Optional ByVal values As Object = Nothing, _
                Optional ByVal messageId As String = Nothing) As NumberAddInfo Implements ISMSComposer.addPersonalisedDestinationEx

            assertComposer()

            ' values arrives as Object and is handed to the composer unchanged for it to
            ' interpret.
            Return DirectCast(_composer, SMSComposer).addPersonalisedDestinationEx( _
                    phoneNumber, throwEx, values, messageId)
        End Function

        <ComVisible(True)> Public Function removePersonalisedValues( _
                ByVal phoneNumber As String, _
                ByVal values() As String) As Boolean Implements ISMSComposer.removePersonalisedValues

            assertComposer()

            Return DirectCast(_composer, SMSComposer).removePersonalisedValues(phoneNumber, values)
        End Function

        ''' <summary>
        ''' Shadows hides the base member, so through a MessageRequest reference the base version
        ''' runs instead.
        ''' </summary>
        <ComVisible(True)> Public Shadows Function removePersonalisedDestination( _
                ByVal phoneNumber As String, _
                ByVal values() As String) As Boolean Implements ISMSComposer.removePersonalisedDestination

            assertComposer()

            Return DirectCast(_composer, SMSComposer).removePersonalisedDestination(phoneNumber, values)
        End Function

        <ComVisible(False)> Public Overloads Function removeDestination( _
                ByVal phoneNumber As String, ByVal values() As String) _
                As Boolean Implements ISMSComposer.removeDestination

            assertComposer()

            Return DirectCast(_composer, SMSComposer).removeDestination( _
                    phoneNumber, values)
        End Function

        <ComVisible(True)> Public Function personalisedValuesExists( _
                ByVal phoneNumber As String, ByVal values() As String) _
                As Boolean Implements ISMSComposer.personalisedValuesExists

            assertComposer()

            Return DirectCast(_composer, SMSComposer).personalisedValuesExists(phoneNumber, values)
        End Function

        ''' <summary>
        ''' Returns the url encapsulated in wap push message instance
        ''' </summary>
        ''' <returns>Return a reference to url set for wap push message 
        ''' instance</returns>
        Public Function getWapURL() As String Implements ISMSComposer.getWapURL
            assertComposer()

            Return DirectCast(_composer, SMSComposer).getWapURL()
        End Function

        ''' <summary>
        ''' Returns whether the message to be sent is a static or personalised message
        ''' </summary>
        ''' <returns>Returns true if message is personalised else false</returns>
        Public Function isPersonalised() As Boolean Implements ISMSComposer.isPersonalised
            assertComposer()

            Return DirectCast(_composer, SMSComposer).isPersonalised()
        End Function

        <ComVisible(True)> Public Overrides Sub setMessage(ByVal message As String)
            assertComposer()

            DirectCast(_composer, SMSComposer).setMessage(message)
        End Sub

        ''' <summary>
        ''' Defines the text message to be sent to recipients added as destinations
        ''' for a message object. Use the syntax {x} for setting variables to be 
        ''' replaced by the Notify server before send to destination address end
        ''' points (where {x} represents a number).
        ''' </summary>
        ''' <param name="message">Text message to send to destinations</param>
        <ComVisible(False)> Public Overloads Sub setMessage( _
                ByVal message As String, ByVal isPsnd As Boolean) Implements ISMSComposer.setMessage

            assertComposer()

            DirectCast(_composer, SMSComposer).setMessage(message, isPsnd)
        End Sub

        <ComVisible(True)> Public Sub setMessageEx(ByVal msg As String, Optional ByVal psnd As Object = Nothing) Implements ISMSComposer.setMessageEx
            assertComposer()

            DirectCast(_composer, SMSComposer).setMessageEx(msg, psnd)
        End Sub

        ''' <returns>Returns the message id for set destination</returns>
        Public Overloads Function getMessageId( _
                ByVal phoneNumber As String) As String

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getMessageId(phoneNumber)
        End Function

        <ComVisible(False)>
        Public Overloads Function getDestinationWriteMode(ByVal phoneNumber As String, _
                                                ByVal values() As String) As DestinationMode Implements ISMSComposer.getDestinationWriteMode
            assertComposer()

            Return DirectCast(_composer, SMSComposer).getDestinationWriteMode(phoneNumber, values)
        End Function

        <ComVisible(True)> Public Function getPersonalisedDestinationWriteMode( _
                ByVal phoneNumber As String, _
                ByVal values() As String) As DestinationMode Implements ISMSComposer.getPersonalisedDestinationWriteMode

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getPersonalisedDestinationWriteMode(phoneNumber, values)
        End Function

        Public Overloads Function getMessageId( _
                ByVal phoneNumber As String, _
                ByVal values() As String) As String Implements ISMSComposer.getMessageId

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getMessageId(phoneNumber, values)
        End Function

        <ComVisible(True)> Public Function getPersonalisedDestinationMessageId( _
                ByVal phoneNumber As String, _
                ByVal values() As String) As String Implements ISMSComposer.getPersonalisedDestinationMessageId

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getPersonalisedDestinationMessageId(phoneNumber, values)
        End Function

        ''' <summary>
        ''' Sets the message category for a message instance
        ''' </summary>
        ''' <param name="category">Category for message instance</param>
        ''' <remarks>Message category value set does not affect content or semantic
        ''' meaning of an application message text or message. This property is
        ''' included only as a conveniece for identifying different classes of
        ''' messages an application may send at the Notify server side</remarks>
        <ComVisible(True)> Public Sub setMessageCategory(ByVal category As Enums.MessageCategory) Implements ISMSComposer.setMessageCategory
            assertComposer()

            DirectCast(_composer, SMSComposer).setMessageCategory(category)
        End Sub

        <ComVisible(False)> Public Overloads Sub setMessageType(ByVal type As Enums.TextMessageType) Implements ISMSComposer.setMessageType
            assertComposer()

            [Enum].IsDefined(GetType(Enums.TextMessageType), type)

            DirectCast(_composer, SMSComposer).setMessageType(type)
        End Sub

        ''' <param name="type">Message type to set for message. Possible values 
        ''' include 'TEXT', 'FLASH', and 'WAP_PUSH'. If value passed is invalid 
        ''' the default message type respective to current user role is set. 
        ''' Invariably, the value ' Message.MSGTYPE_TEXT ' is used as default</param>
        <ComVisible(False)> Public Overloads Sub setMessageType(ByVal type As String) Implements ISMSComposer.setMessageType
            assertComposer()

            DirectCast(_composer, SMSComposer).setMessageType(type)
        End Sub

        <ComVisible(True)> Public Sub setMessageTypeEx(ByVal type As Object) Implements ISMSComposer.setMessageTypeEx
            assertComposer()

            DirectCast(_composer, SMSComposer).setMessageTypeEx(type)
        End Sub

        <ComVisible(True)> Public Sub setWapURL(ByVal url As String) Implements ISMSComposer.setWapURL
            assertComposer()

            DirectCast(_composer, SMSComposer).setWapURL(url)
        End Sub

        <ComVisible(False)> Public Function getPersonalisedMessagePreview( _
                ByVal phoneNumber As String) As String() Implements ISMSComposer.getPersonalisedMessagePreview

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getPersonalisedMessagePreview(phoneNumber)
        End Function

        <ComVisible(False)> Public Function getPersonalisedMessagePreview( _
                ByVal phoneNumber As String, _
                ByVal values() As String) As String Implements ISMSComposer.getPersonalisedMessagePreview

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getPersonalisedMessagePreview(phoneNumber, values)
        End Function

        <ComVisible(False)> Public Function getPersonalisedMessagePreview( _
                ByVal phoneNumber As String, _
                ByVal pv As Store.PersonalisedValues) As String Implements ISMSComposer.getPersonalisedMessagePreview

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getPersonalisedMessagePreview(phoneNumber, pv)
        End Function

        <ComVisible(False)> Public Function getPersonalisedMessagePreviewEx( _
                ByVal phoneNumber As String, Optional ByVal values As Object = Nothing) _
                As Collections.PersonalisedMessagesList Implements ISMSComposer.getPersonalisedMessagePreviewEx

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getPersonalisedMessagePreviewEx(phoneNumber, values)
        End Function

        <ComVisible(True)> Public Function getPersonalisedValues( _
                ByVal phoneNumber As String) As Collections.PersonalisedValuesList Implements ISMSComposer.getPersonalisedValues

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getPersonalisedValues(phoneNumber)
        End Function

        <ComVisible(True)> Public Function getPersonalisedValuesById( _
                ByVal messageId As String) As String() Implements ISMSComposer.getPersonalisedValuesById

            assertComposer()

            Return DirectCast(_composer, SMSComposer).getPersonalisedValuesById(messageId)
        End Function

        ''' <remarks>
        ''' setMessage() should be called first before calling this method.
        ''' This is so as to satisfy dependencies on the Notify server.
        ''' </remarks>
        <ComVisible(True)> Public Function updatePersonalisedValuesById(ByVal messageId As String, _
                ByVal newValues() As String) As Boolean Implements ISMSComposer.updatePersonalisedValuesById

            assertComposer()

            Return DirectCast(_composer, SMSComposer).updatePersonalisedValuesById(messageId, newValues)
        End Function

        <ComVisible(False)> Public Overloads Function updatePersonalisedValues(ByVal phonenum As String, _
                ByVal newValues() As String) As Boolean Implements ISMSComposer.updatePersonalisedValues

            assertComposer()

            Return DirectCast(_composer, SMSComposer).updatePersonalisedValues(phonenum, newValues)
        End Function

        <ComVisible(False)> Public Overloads Function updatePersonalisedValues(ByVal phoneNumber As String, _
                ByVal values() As String, ByVal messageId As String) As Boolean Implements ISMSComposer.updatePersonalisedValues

            assertComposer()

            Return DirectCast(_composer, SMSComposer).updatePersonalisedValues(phoneNumber, values, messageId)
        End Function

        ''' <remarks>
        ''' This method leverages the 'updatePersonalisedValues()' logic of the Notify
        ''' server to ensure only the values of a given phone number are updated.
        ''' </remarks>
        <ComVisible(False)> Public Overloads Function updatePersonalisedValues(ByVal phonenum As String, _
                ByVal newValues() As String, _
                ByVal prevValues() As String) As Boolean Implements ISMSComposer.updatePersonalisedValues

            assertComposer()

            Return DirectCast(_composer, SMSComposer).updatePersonalisedValues(phonenum, newValues, prevValues)
        End Function

        ''' <param name="prevValues">Previous personalisation values of phone number
        ''' to replace with new values as argument newValues. If argument set to 
        ''' null, values mapped to phone number is overwritten by argument newValue
        ''' set</param>
        ''' <remarks>
        ''' This method leverages the 'updatePersonalisedValues()' logic of the Notify
        ''' server to ensure only the values of a given phone number are updated.
        ''' </remarks>
        <ComVisible(True)> Public Function updatePersonalisedValuesEx(ByVal phonenum As String, _
                ByVal newValues() As String, _
                Optional ByVal prevValues As Object = Nothing) As Boolean Implements ISMSComposer.updatePersonalisedValuesEx

            assertComposer()

            Return DirectCast(_composer, SMSComposer).updatePersonalisedValuesEx(phonenum, newValues, prevValues)

        End Function

        ''' <param name="newMessageId">Message id to set for update request.
        ''' If set to null, the message id sources from old data is used</param>
        ''' <remarks>
        ''' This method leverages the 'updatePersonalisedValues()' logic of the Notify
        ''' server to ensure only the values of a given phone number are updated.
        ''' </remarks>
        <ComVisible(True)> Public Function updatePersonalisedValuesExWithId( _
                ByVal phoneNumber As String, _
                ByVal newValues() As String, _
                ByVal newMessageId As String) As Boolean Implements ISMSComposer.updatePersonalisedValuesExWithId

            assertComposer()

            Return DirectCast(_composer, SMSComposer).updatePersonalisedValuesExWithId(phoneNumber, newValues, newMessageId)
        End Function
#End Region
    End Class
End Namespace
