Imports System.Text.RegularExpressions
Imports System.Text
Imports Fenvirel.Notify.Utils
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Collections
Imports System.Runtime.InteropServices

Namespace Compose

    ''' <summary>
    ''' Implements the composer interface for building SMS messages.
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' This allows the creation of SMS messages that are either be personalised or non-personalised.
    ''' However, any send operations initiated via this interface cannot be cancelled.
    ''' </remarks>
    <ComVisible(True)>
    <Guid("5551461B-CD16-4411-BB05-533E19785F06")>
    <ProgId("Notify.SMSComposer")>
    Public NotInheritable Class SMSComposer
        Inherits MessageComposer
        Implements ISMSComposer
        ''' <summary>
        ''' The WAP push URL defaults to an empty string rather than Nothing, so getWapURL returns
        ''' empty until it is set.
        ''' </summary>
        Private _wpushURL As String = String.Empty
        Private _type As TextMessageType = TextMessageType.TEXT
        ''' <summary>
        ''' The message starts out non-personalised. Only setMessage changes this flag, and only
        ''' together with the message text.
        ''' </summary>
        Private _isPsnd As Boolean = False

#Region "Fields."
        Private Shared _varsPattern As String = String.Empty
        ''' <summary>
        ''' Both sender limits are assigned in the shared constructor and read in setSender.
        ''' </summary>
        Public Shared ReadOnly __NUMERIC_SENDER_MAX_LEN__ As Integer
        Public Shared ReadOnly __ALPHA_NUMERIC_SENDER_MAX_LEN__ As Integer
#End Region

#Region "Constructors."
        ''' <summary>
        ''' Creates a new instance of <see cref="SMSComposer" /> with default state settings.
        ''' </summary>
        ''' 
        ''' <remarks>
        ''' Typically you should not use this constructor. Use its overloaded counterpart instead and 
        ''' pass it a validated authentication profile <b>(<see cref="AuthProfile" /> object)</b> that represents 
        ''' your account.<br /><br />
        ''' The main reason for this constructor is to allow creation of this object via a framework or 
        ''' language that does not support parameterised constructors. In this case this object 
        ''' would then have to be imported with the authentication profile using its method 
        ''' <see cref="MessageComposer.import" />.
        ''' </remarks>
        Public Sub New()
            MyBase.New()
            ' Without a profile there is no account default, so TEXT is used.
            _type = TextMessageType.TEXT
            ' The category is always reset to SMS, whatever the base constructor set. USSD has to
            ' be chosen afterwards through setMessageCategory.
            _category = MessageCategory.MC_SMS
        End Sub

        ''' <summary>
        ''' Creates a new instance of <see cref="SMSComposer" /> using a validated 
        ''' authentication profile.
        ''' </summary>
        ''' 
        ''' <param name="ap">The validated authentication profile <b>(<see cref="AuthProfile" /> object)</b> 
        ''' representing an account.</param>
        ''' 
        ''' <remarks>
        ''' Creating having a parameterised constructor allows variables to be setup on 
        ''' object initialisation as well as importing composer data. This means less 
        ''' operations are performed by the initialising framework or language.
        ''' </remarks>
        Public Sub New(ByVal ap As AuthProfile)
            MyBase.New(ap)
            ' The profile's user data decides the starting message type. The ap argument must not
            ' be Nothing, because getUserData is called on it.
            _type = ap.getUserData().getDefaultTextMessageType()
            _category = MessageCategory.MC_SMS
        End Sub
#End Region

        <ComVisible(True)>
        Public Function createFromAuthProfile(ByVal ap As AuthProfile) As SMSComposer
            ' The profile is checked here because the constructor reads user data from it straight
            ' away. A Nothing or unauthenticated profile would fail there with a less clear error.
            If (ap Is Nothing) Then Throw New Exception("Invalid authentication profile for initialising text message object.")
            If (Not ap.authenticated()) Then Throw New Exception("Authentication profile has not been validated for creating text message object.")
            Return New SMSComposer(ap)
        End Function

#Region "Static Methods."
#Region "Shared Fields."
        ''' <summary>
        ''' The shared constructor runs once, before the first use of the class. It is the only
        ''' place where the shared ReadOnly limits can be assigned.
        ''' </summary>
        Shared Sub New()
            ' The pattern matches "{$" then one letter or underscore, then one or more letters or
            ' digits, then "}". A name therefore needs at least two characters: "{$ab}" matches,
            ' "{$a}" does not. An underscore is accepted only as the first character. The pattern
            ' is stored through MessageUtil.encodeString and read back through
            ' MessageUtil.decodeString in getMessageVariables, so the two calls must stay paired.
            _varsPattern = MessageUtil.encodeString("\{\$[a-zA-Z_][a-zA-Z0-9]+\}")
            __NUMERIC_SENDER_MAX_LEN__ = 18
            __ALPHA_NUMERIC_SENDER_MAX_LEN__ = 11
        End Sub
#End Region

#Region "Factories."
        ''' <summary>
        ''' Creates a new instance of <see cref="SMSComposer" /> with default state settings or from 
        ''' an existing conposer source specified by its template identifier.
        ''' </summary>
        ''' 
        ''' <param name="obj">Contains data for initialising the text messaging composer. 
        ''' This object must be defined as an instance of a <b>Dictionary (Of String, Object)</b> 
        ''' where each container represents a key-value pair. If an invalid or empty value is specified 
        ''' then a default newly defined text messaging compose is created without having its message 
        ''' metadata preloaded.<br /><br />
        ''' 
        ''' If specified the loaded dictionary must contain the following key-value pairs:<br />
        ''' 1. <b>authProfile</b>  - this represents a valid and validated authentication profile 
        ''' instance (<see cref="AuthProfile" /> object). If a non-validated object or incorrect 
        ''' type is specified then an exception is raised; otherwise this pair is optional.<br />
        ''' 2. <b>templateId</b>  - this represents the target composer instance from which the 
        ''' composer metadata is to be loaded into the created instance. A valid or available 
        ''' and non-null text string value should be specified.<br />
        ''' 3. <b>category</b>  - this represents the message category specifier and must be specified 
        ''' using the <b>templateId</b> key to designate the composer source of the valid or available category.<br />
        ''' 4. <b>scheduled</b>  - this is an optional Boolean value that indicates whether the composer 
        ''' source to be loaded is scheduled for sending or modification. By default its value is False. <br /><br />
        ''' 
        ''' The creator method takes key-values pairs in any sequence.</param>
        ''' 
        ''' <returns>If the object was successfully initialised then a safely typed <see cref="SMSComposer" /> 
        ''' instance is returned; otherwise if an invalid reference key or value is specified then an exception 
        ''' is raised.</returns>
        ''' 
        ''' <remarks>
        ''' Use this creator method to create a message composer that either initially contains metadata 
        ''' that represents an existing composer object that exists in the system.<br /><br />
        ''' 
        ''' Once the composer object has been created no additional state specifiers can be set on it.
        ''' </remarks>
        <ComVisible(False)>
        Public Shared Function create(ByVal obj As Object) As SMSComposer
            Dim ap As AuthProfile = Nothing
            Dim tid As Object = Nothing
            Dim sdl As Boolean = False
            ' Only a Dictionary(Of String, Object) is accepted. Nothing, or any other map type,
            ' throws here before any key is read.
            If (Not TypeOf obj Is Dictionary(Of String, Object)) Then
                Throw New Exception("Invalid data for initialising text message composer.")
            End If
            Dim map As Dictionary(Of String, Object) = DirectCast(obj, Dictionary(Of String, Object))
            If (map.ContainsKey("authProfile")) Then
                If (Not TypeOf map("authProfile") Is AuthProfile) Then
                    Throw New Exception("Invalid reference to authentication profile for initialising message composer.")
                End If
                ap = DirectCast(map("authProfile"), AuthProfile)
            End If
            If (map.ContainsKey("templateId")) Then
                ' DirectCast needs the stored value to be a String or Nothing. Any other type
                ' raises an invalid cast rather than the message below.
                tid = DirectCast(map("templateId"), String)
                If (String.IsNullOrEmpty(tid)) Then
                    Throw New Exception("Invalid message identifier for initialising message composer.")
                End If
                ' A template id without a category is rejected. The composer would otherwise load
                ' as SMS by default, whatever the source template was.
                If (Not map.ContainsKey("category")) Then
                    Throw New Exception("Missing message category specifier for initialising message composer.")
                End If
            End If
            If (map.ContainsKey("scheduled")) Then
                ' Convert.ToBoolean accepts Boolean values and parseable strings such as "True".
                ' Other values throw.
                sdl = Convert.ToBoolean(map("scheduled"))
            End If
            Dim smp As SMSComposer
            ' Without an authentication profile the default constructor is used. The message type
            ' then stays TEXT until a profile is imported.
            If (ap Is Nothing) Then
                smp = New SMSComposer()
            Else
                smp = New SMSComposer(ap)
            End If
            ' The scheduled flag and category are applied only when a template id was given. A
            ' lone "scheduled" or "category" key is read but has no effect.
            If (Not String.IsNullOrEmpty(tid)) Then
                smp._templateId = tid
                smp._isScheduled = sdl
                ' The category is set after construction because both constructors force MC_SMS.
                ' Only MC_SMS and MC_USSD pass setMessageCategory.
                smp.setMessageCategory(CInt(map("category")))
            End If
            Return smp
        End Function
#End Region

        ''' <summary>
        ''' Gets the total number of variables that exist in the 
        ''' specified message text.
        ''' </summary>
        ''' 
        ''' <returns>The total number of variables that have been identified in a 
        ''' personalised message text. this value is zero (0) in the case where a message 
        ''' text has not been set or no variables are defined.</returns>
        <ComVisible(True)>
        Public Overloads Function getMessageVariablesCount() As Integer Implements ISMSComposer.getMessageVariablesCount
            ' This counts the variable occurrences in the current message. It is zero when no
            ' message is set.
            Return getMessageVariablesCount(_message)
        End Function

        ''' <summary>
        ''' Gets the total number of variables that exist in the 
        ''' specified message.
        ''' </summary>
        ''' 
        ''' <param name="message">The message text whose variables are to be 
        ''' counted and extracted. A valid and non-null text string value must be specified.</param>
        ''' 
        ''' <returns>The total number of variables that have been identified in a 
        ''' personalised message text; otherwise zero (0) if no variables are defined 
        ''' in the specified text.</returns>
        <ComVisible(True)>
        Public Overloads Function getMessageVariablesCountEx(ByVal message As String) As Integer Implements ISMSComposer.getMessageVariablesCountEx
            Return getMessageVariablesCount(message)
        End Function

        ''' <summary>
        ''' Gets the total number of variables that exist in the 
        ''' specified message.
        ''' </summary>
        ''' 
        ''' <param name="message">The message text whose variables are to be 
        ''' counted and extracted. A valid and non-null text string value must be specified.</param>
        ''' 
        ''' <returns>The total number of variables that have been identified in a 
        ''' personalised message text; otherwise zero (0) if no variables are defined 
        ''' in the specified text.</returns>
        <ComVisible(False)>
        Public Overloads Shared Function getMessageVariablesCount(ByVal message As String) As Integer
            ' Null or empty text counts as zero variables without running the pattern.
            If (String.IsNullOrEmpty(message)) Then
                Return 0
            End If
            Dim vars() As String = getMessageVariables(message)
            If (vars Is Nothing) Then
                Return 0
            End If
            Return vars.Length
        End Function

        ''' <summary>
        ''' Gets the total number of messages that will be used for 
        ''' sending the current message to destination subscribers.
        ''' </summary>
        ''' 
        ''' <returns>Returns the total number of messages that will be sent to destination 
        ''' subscribers using the current text message of the composer and the message type as per the 
        ''' current message text value in the system. If no text message or text message type has not 
        ''' been set then zero (0) is returned. If the message type information cannot be 
        ''' determined then -1 is returned.</returns>
        <ComVisible(True)>
        Public Overloads Function getMessageCount() As Integer Implements ISMSComposer.getMessageCount
            ' This uses the stored message and type. -1 means the type has no type info.
            Return getMessageCount(_message, _type)
        End Function

        ''' <summary>
        ''' Gets the total number of messages that will be needed to send the specified text 
        ''' using the specified message type.
        ''' </summary>
        ''' 
        ''' <param name="msg">The text message whose message count is to be determined. <br /><br />
        ''' If the text message is not set then zero (0) is returned. If the specified text message is 
        ''' only made up of space characters, then the final count is not guaranteed as this 
        ''' depends on the actual implementation of the transceiver component.</param>
        ''' 
        ''' <param name="type">The text message type to be used for determining the actual message count.</param>
        ''' 
        ''' <returns>Returns the total number of messages that will be sent to destination 
        ''' subscribers using the specified text message and message type. If no text message has 
        ''' been specified then zero (0) is returned. If the message type information cannot be 
        ''' determined then -1 is returned.</returns>
        <ComVisible(True)>
        Public Overloads Function getMessageCountEx(ByVal msg As String, ByVal type As TextMessageType) As Integer Implements ISMSComposer.getMessageCountEx
            Return getMessageCount(msg, type)
        End Function

        ''' <summary>
        ''' Gets the total number of messages that will be needed to send the specified text 
        ''' using the specified message type.
        ''' </summary>
        ''' 
        ''' <param name="msg">The text message whose message count is to be determined. <br /><br />
        ''' If the text message is not set then zero (0) is returned. If the specified text message is 
        ''' only made up of space characters, then the final count is not guaranteed as this 
        ''' depends on the actual implementation of the transceiver component.</param>
        ''' 
        ''' <param name="type">The text message type to be used for determining the actual message count.</param>
        ''' 
        ''' <returns>Returns the total number of messages that will be sent to destination 
        ''' subscribers using the specified text message and message type. If no text message has 
        ''' been specified then zero (0) is returned. If the message type information cannot be 
        ''' determined then -1 is returned.</returns>
        <ComVisible(False)>
        Public Overloads Shared Function getMessageCount(ByVal msg As String, ByVal type As TextMessageType) As Integer
            ' An empty text needs no parts, so zero is returned before the type is looked up.
            If (String.IsNullOrEmpty(msg)) Then
                Return 0
            End If
            Dim typeInfo As Dictionary(Of String, String) = MessageUtil.getMessageTypeInfo(type)
            ' A type without info returns -1, which keeps it apart from the zero returned for
            ' empty text.
            If (typeInfo Is Nothing) Then
                Return -1
            End If
            ' Both lengths come from string entries in the type info map. Missing "singleLen" or
            ' "concatLen" keys throw rather than return -1. Values outside the Int16 range fail in
            ' Convert.ToInt16.
            Dim singleLen As Integer = Convert.ToInt16(typeInfo("singleLen"))
            Dim concatLen As Integer = Convert.ToInt16(typeInfo("concatLen"))
            ' The count is in .NET characters (UTF-16 code units) of the text as given. Variables
            ' are not replaced first, so a personalised text is counted with its "{$Name}" tokens
            ' rather than the final values.
            Dim defLen As Integer = singleLen
            Dim msgLeft As Integer = msg.Length
            Dim msgCount As Integer = 1

            ' A text that fits in a single part is counted against singleLen. Once it is longer,
            ' every part is counted against concatLen, including the first one.
            If (msg.Length > singleLen) Then defLen = concatLen
            ' This loop is a ceiling division of the text length by the part size. For example, if
            ' the type info gave singleLen 160 and concatLen 153, a 160-character text is 1 part,
            ' 161 is 2, 306 is 2 and 307 is 3. The loop ends only while defLen is positive.
            Do While (msgLeft > defLen)
                msgCount += 1
                msgLeft -= defLen
            Loop
            Return msgCount
        End Function

        ''' <summary>
        ''' Gets the variables that have been defined for the current message text.
        ''' </summary>
        ''' 
        ''' <param name="trim">Specifies whether the variables should contain the enclosing 
        ''' variable escapes. If this parameter is set to True (default) then a trimmed version of 
        ''' the variable is returned; otherwise the variable is returned as it is without any changes.</param>
        ''' <param name="msg">The text message whose variables are to be extracted. If set as null (default) 
        ''' then the current defined message object is used.</param>
        ''' 
        ''' <returns>If variables are defined in the specified message text then 
        ''' these variables are returned in a string array where each element represents a variable name; 
        ''' otherwise in other cases a null string array is returned.<br /><br />
        ''' Note that a null string array is returned in the following cases:<br />
        ''' 1. a null or empty object is encountered,<br />
        ''' 2. variables are available and not matched.</returns>
        <ComVisible(True)>
        Public Function getMessageVariablesEx(
                        Optional ByVal trim As Boolean = True,
                        Optional ByVal msg As String = Nothing) As String() Implements ISMSComposer.getMessageVariablesEx

            ' Only Nothing falls back to the current message. An empty string is passed on and
            ' returns Nothing.
            If (msg Is Nothing) Then msg = _message
            Return getMessageVariables(msg, trim)
        End Function

        ''' <summary>
        ''' Gets the variables that have been defined for the current message text.
        ''' </summary>
        ''' 
        ''' <returns>If variables are defined in the current message text then 
        ''' these variables are returned in a string array where each element represents a variable name; 
        ''' otherwise in other cases a null string array is returned.<br /><br />
        ''' Note that a null string array is returned in the following cases:<br />
        ''' 1. a null or empty message text has not been set<br />
        ''' 2. no variables are defined in the message text</returns>
        <ComVisible(True)>
        Public Overloads Function getMessageVariables() As String() Implements ISMSComposer.getMessageVariables
            Return getMessageVariables(_message, True)
        End Function

        ''' <summary>
        ''' Gets the variables that have been defined for the current message text.
        ''' </summary>
        ''' 
        ''' <param name="trim">Specifies whether the variables should contain the enclosing 
        ''' variable escapes. If this parameter is set to True (default) then a trimmed version of 
        ''' the variable is returned; otherwise the variable is returned as it is without any changes.</param>
        ''' 
        ''' <returns>If variables are defined in the current message text then 
        ''' these variables are returned in a string array where each element represents a variable name; 
        ''' otherwise in other cases a null string array is returned.<br /><br />
        ''' Note that a null string array is returned in the following cases:<br />
        ''' 1. a null or empty message text has not been set<br />
        ''' 2. no variables are defined in the message text</returns>
        <ComVisible(False)>
        Public Overloads Function getMessageVariables(ByVal trim As Boolean) As String() Implements ISMSComposer.getMessageVariables
            Return getMessageVariables(_message, trim)
        End Function

        ''' <summary>
        ''' Gets the variables that have been defined for the specified message text.
        ''' </summary>
        ''' 
        ''' <param name="msg">The message text whose variables are to be extracted. A valid and non-null 
        ''' text string value must be specified for successful returns.</param>
        ''' 
        ''' <returns>If variables are defined in the specified message text then 
        ''' these variables are returned in a string array where each element represents a variable name; 
        ''' otherwise in other cases a null string array is returned.<br /><br />
        ''' Note that a null string array is returned in the following cases:<br />
        ''' 1. a null or empty message text has not been set<br />
        ''' 2. no variables are defined in the message text</returns>
        <ComVisible(False)>
        Public Overloads Shared Function getMessageVariables(ByVal msg As String) As String()
            Return getMessageVariables(msg, True)
        End Function

        ''' <summary>
        ''' Gets the variables that have been defined for the specified message text.
        ''' </summary>
        ''' 
        ''' <param name="msg">The message text whose variables are to be extracted. A valid and non-null 
        ''' text string value must be specified for successful returns.</param>
        ''' <param name="trim">Specifies whether the variables should contain the enclosing 
        ''' variable escapes. If this parameter is set to True (default) then a trimmed version of 
        ''' the variable is returned; otherwise the variable is returned as it is without any changes.</param>
        ''' 
        ''' <returns>If variables are defined in the specified message text then 
        ''' these variables are returned in a string array where each element represents a variable name; 
        ''' otherwise in other cases a null string array is returned.<br /><br />
        ''' Note that a null string array is returned in the following cases:<br />
        ''' 1. a null or empty message text has not been set<br />
        ''' 2. no variables are defined in the message text</returns>
        <ComVisible(False)>
        Public Overloads Shared Function getMessageVariables(ByVal msg As String, ByVal trim As Boolean) As String()
            If (String.IsNullOrEmpty(msg)) Then Return Nothing
            ' Every occurrence is returned in text order, including repeats. "{$ab} and {$ab}"
            ' yields two entries. Counts and value arrays elsewhere are sized by occurrences, not
            ' by distinct names.
            Dim varsObj As MatchCollection = Regex.Matches(msg, MessageUtil.decodeString(_varsPattern))
            Dim vars() As String = Nothing
            ' With no match the result stays Nothing rather than an empty array. Callers test for
            ' Nothing, and getMessageVariablesCount turns it into zero.
            If (varsObj.Count > 0) Then
                Dim i As Integer = 0
                Dim v As String
                ReDim vars(0 To (varsObj.Count - 1))
                Do While (i < varsObj.Count)
                    v = varsObj.Item(i).ToString()
                    If (trim) Then v = trimVariable(v)
                    vars(i) = v
                    i += 1
                Loop
            End If
            Return vars
        End Function

        ''' <summary>
        ''' Trims a variable that contains enclosing escapes to reveal just the actual 
        ''' declared name.
        ''' </summary>
        ''' 
        ''' <param name="variable">The target variable whose enclosing escapes are to be 
        ''' removed. A valid and non-null string value should be specified. If an empty string is 
        ''' specified then an exception is raised.</param>
        ''' 
        ''' <returns>Returns a trimmed variable from its enclosing escapes specified in 
        ''' the variable pattern.</returns>
        ''' 
        ''' <remarks>
        ''' For all involved purposes, a variable will have the following fixed pattern: <br />
        ''' 1. '{', '$' - represents the beginning of a variable declaration <br />
        ''' 2. 'string(s)' - represents a chain of one or more characters made up of a-z, A-Z, _ or 0-9<br /><br />
        ''' 
        ''' From this, the following variable would be valid: {$FirstName}
        ''' </remarks>
        <ComVisible(False)>
        Private Shared Function trimVariable(ByVal variable As String)
            ' Only matched tokens reach this method from getMessageVariables, so the empty check
            ' guards other callers.
            If (String.IsNullOrEmpty(variable)) Then Throw New Exception("Invalid reference for trimming variable.")
            ' This strips every '{', '$' and '}' character. A name matched by the variable pattern
            ' cannot contain those characters, so only the enclosing escapes go. For example,
            ' "{$FirstName}" becomes "FirstName".
            Return Regex.Replace(variable, "[\{\$]|[\}]", String.Empty)
        End Function

        ''' <summary>
        ''' Returns all supported text message types.
        ''' </summary>
        ''' 
        ''' <returns>A list of supported text message types by the system as a collection of 
        ''' <see cref="TextMessageType"/> elements.</returns>
        ''' 
        ''' <remarks>Note that due to system based errors or restrictions, if a list of message 
        ''' types cannot be loaded, this method will return a default list with the following elements: <br />
        ''' 1. TextMessageType.TEXT <br />
        ''' 2. TextMessageType.UNICODE <br />
        ''' 3. TextMessageType.FLASH_TEXT <br />
        ''' 4. TextMessageType.FLASH_UNICODE <br />
        ''' 5. TextMessageType.WAP_PUSH</remarks>
        Public Shared Function getMessageTypes() As List(Of TextMessageType)
            ' The supported types come from the system list. The fixed five types below are used
            ' only when that list is unavailable.
            Dim types As List(Of Dictionary(Of String, String)) = MessageUtil.getMessageTypes()
            Dim list As New List(Of TextMessageType)

            If (types IsNot Nothing) Then
                For Each map As Dictionary(Of String, String) In types
                    ' The "id" entry of each map is the numeric value of the TextMessageType.
                    list.Add(Convert.ToInt32(map("id")))
                Next
            Else
                list.Add(TextMessageType.TEXT)
                list.Add(TextMessageType.UNICODE)
                list.Add(TextMessageType.FLASH_TEXT)
                list.Add(TextMessageType.FLASH_UNICODE)
                list.Add(TextMessageType.WAP_PUSH)
            End If
            Return list
        End Function

        ''' <summary>
        ''' Gets the set message text type for outgoing message.
        ''' </summary>
        ''' 
        ''' <returns>The used message text type as set by 
        ''' <see cref="SMSComposer.setMessageType" /> otherwise the 
        ''' default message text type for the associated account.</returns>
        Public Function getMessageType() As TextMessageType Implements ISMSComposer.getMessageType
            Return _type
        End Function

        ''' <summary>
        ''' Determines whether the specified personalised values exist in the 
        ''' values container.
        ''' </summary>
        ''' 
        ''' <param name="valuesContainer">The values container to be checked for the validity of 
        ''' its personalised values.</param>
        ''' <param name="values">The personalised values to be checked for.</param>
        ''' 
        ''' <returns>If the values container is a valid instance and the personalised values exist 
        ''' then True is returned; otherwise in any other case False is returned.</returns>
        Private Function personalisedValuesExist(
                                ByVal valuesContainer As PersonalisedValuesList,
                                ByVal values() As String) As Boolean
            ' Nothing, meaning the number is unknown, counts as "not present".
            If (valuesContainer Is Nothing) Then Return False
            For Each pv As PersonalisedValues In valuesContainer
                ' Values are compared by their comma-joined text, so order matters: ["A","B"] does
                ' not match ["B","A"]. This joined form is also how the other lookups in this
                ' class pick out one value set of a destination.
                If (String.Join(",", pv.export()) = String.Join(",", values)) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Adds a non-personalised destination phone number to the destinations list.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The <b>non-personalised</b> phone number to be added to the 
        ''' destinations list.</param>
        ''' 
        ''' <returns>This method throws an exception on any error detection otherwise if the 
        ''' number was added to the list or updated successfully then a (<see cref="NumberAddInfo" />) value 
        ''' is returned to indicate the status of the add operation.</returns>
        <ComVisible(False)>
        Public Overrides Function addDestination(ByVal phoneNumber As String) As NumberAddInfo
            Return addDestination(phoneNumber, True)
        End Function

        ''' <summary>
        ''' Adds a non-personalised destination phone number to the destinations list.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The <b>non-personalised</b> phone number to be added to the 
        ''' destinations list.</param>
        ''' <param name="throwEx">Specifies whether any processing exception should be 
        ''' raised or a status value returned to indicate the success or failure of the add operation. 
        ''' If this value is set to True (default), then an exception will be raised if any processing error 
        ''' occurs; otherwise in other cases if an error occurs, then the process will terminate and exit 
        ''' gracefully with a suitable status value. If the number is successfully added then in both cases 
        ''' a status value is returned.</param>
        ''' 
        ''' <returns>If the number was added to the list or updated successfully then a 
        ''' (<see cref="NumberAddInfo" />) value is returned to indicate the status of the add operation; otherwise 
        ''' if the number could not be added or updated due to processing error, then the value returned could be one 
        ''' of the following indicators: <br />
        ''' 1. <see cref="NumberAddInfo.NAI_REJTD_INVALID" /> - the specified destination phone number is invalid. <br />
        ''' 2. <see cref="NumberAddInfo.NAI_REJTD_EXIST" /> - the specified destination phone number already exists. <br />
        ''' 3. <see cref="NumberAddInfo.NAI_REJTD_MAXIMUM" /> - the specified destination phone number cannot 
        ''' be added as the composer instance already contains a list of elements that has been set for a specific message. <br />
        ''' 4. <see cref="NumberAddInfo.NAI_REJTD_ROUTE" /> - the specified destination phone number cannot be added 
        ''' due to its unavailable or unsupported route pattern. <br />
        ''' 5. <see cref="NumberAddInfo.NAI_REJTD_NON_PSND" /> - the destination phone number cannot be added to the list 
        ''' as the message has not been set for personalisation and another destination was added to the list prior to this number.
        ''' However, once the message has been set as non-personalised, then no conflict will occur.<br />
        ''' 6. <see cref="NumberAddInfo.NAI_REJTD_VALUES_EMPTY" /> - this value type might be returned in the case where 
        ''' the message has been set for personalisation but empty or null personalised values list was specified.<br />
        ''' 7. <see cref="NumberAddInfo.NAI_REJTD_VALUES_EXIST" /> - this value type might be returned in the case where the 
        ''' message has been set for personalisation but the existing values in the specified destination personalised values list 
        ''' already exist for the destination.<br />
        ''' 8. <see cref="NumberAddInfo.NAI_REJTD_VALUES_COUNT" /> - this value type might be returned in the case where the 
        ''' message has been set for personalisation but the personalised values list does not have a matching values index with  
        ''' the number of set variables in the collection.</returns>
        ''' 
        ''' <remarks>
        ''' Phone numbers must be specified in international format and using the country phone 
        ''' code and city code, where applicable. If an existing number is found in the list with the 
        ''' current specified number then the call to this method will raise an exception. To replace 
        ''' an existing number to add a new number instead, then use the overloaded method of this method
        ''' to use the appropriate replace flag.
        ''' <br /><br />
        ''' If this composer yet not contain any destinations list and the message type has been set 
        ''' for personalisation then this composer is locked in for account in which destinations and 
        ''' its personalised values are to be packaged together and an appropriate personalised message type is 
        ''' to be created. If this composer already contains a list of destinations and its associated 
        ''' destinations is non-personalised then this will also pack the destinations phone numbers according to 
        ''' message pattern. In these two cases, a one to many relationship is formed: a one message 
        ''' type with multiple destinations.
        ''' <br /><br />
        ''' 
        ''' The maximum or minimum number of destinations is determined by the message caller based 
        ''' upon available account type and allowed quota. The composer engine does not make provision 
        ''' for max/min handling for any specified account type as only the owner (the seller) manages 
        ''' the default maximum quota that can be allowed for each account. 
        ''' </remarks>
        <ComVisible(False)>
        Public Overrides Function addDestination(ByVal phoneNumber As String, ByVal throwEx As Boolean) As NumberAddInfo
            Dim messageId As String = Nothing
            Return addDestination(phoneNumber, throwEx, messageId)
        End Function

        ''' <summary>
        ''' Adds a non-personalised destination phone number to the destinations list.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The <b>non-personalised</b> phone number to be added to the 
        ''' destinations list.</param>
        ''' <param name="messageId">Specifies whether to set a custom unique message identifier 
        ''' for the destination. If not specified then the system calls an internal method for 
        ''' creating a new unique destination message identifier.</param>
        ''' 
        ''' <returns>This method throws an exception on any error detection otherwise if the 
        ''' number was added to the list or updated successfully then a (<see cref="NumberAddInfo" />) value 
        ''' is returned to indicate the status of the add operation.</returns>
        <ComVisible(False)>
        Public Overrides Function addDestination(ByVal phoneNumber As String, ByVal messageId As String) As NumberAddInfo
            Return addDestination(phoneNumber, True, messageId)
        End Function

        ''' <summary>
        ''' Adds a non-personalised destination phone number to the destinations list.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The <b>non-personalised</b> phone number to be added to the 
        ''' destinations list.</param>
        ''' <param name="throwEx">Specifies whether any processing exception should be 
        ''' raised or a status value returned to indicate the success or failure of the add operation. 
        ''' If this value is set to True (default), then an exception will be raised if any processing error 
        ''' occurs; otherwise in other cases if an error occurs, then the process will terminate and exit 
        ''' gracefully with a suitable status value. If the number is successfully added then in both cases 
        ''' a status value is returned.</param>
        ''' <param name="messageId">Specifies whether to set a custom unique message identifier 
        ''' for the destination. If not specified then the system calls an internal method for 
        ''' creating a new unique destination message identifier.</param>
        ''' 
        ''' <returns>If the number was added to the list or updated successfully then a 
        ''' (<see cref="NumberAddInfo" />) value is returned to indicate the status of the add operation; otherwise 
        ''' if the number could not be added or updated due to processing error, then the value returned could be one 
        ''' of the following indicators: <br />
        ''' 1. <see cref="NumberAddInfo.NAI_REJTD_INVALID" /> - the specified destination phone number is invalid. <br />
        ''' 2. <see cref="NumberAddInfo.NAI_REJTD_EXIST" /> - the specified destination phone number already exists. <br />
        ''' 3. <see cref="NumberAddInfo.NAI_REJTD_MAXIMUM" /> - the specified destination phone number cannot 
        ''' be added as the composer instance already contains a list of elements that has been set for a specific message. <br />
        ''' 4. <see cref="NumberAddInfo.NAI_REJTD_ROUTE" /> - the specified destination phone number cannot be added 
        ''' due to its unavailable or unsupported route pattern. <br />
        ''' 5. <see cref="NumberAddInfo.NAI_REJTD_NON_PSND" /> - the destination phone number cannot be added to the list 
        ''' as the message has not been set for personalisation and another destination was added to the list prior to this number.
        ''' However, once the message has been set as non-personalised, then no conflict will occur.<br />
        ''' 6. <see cref="NumberAddInfo.NAI_REJTD_VALUES_EMPTY" /> - this value type might be returned in the case where 
        ''' the message has been set for personalisation but empty or null personalised values list was specified.<br />
        ''' 7. <see cref="NumberAddInfo.NAI_REJTD_VALUES_EXIST" /> - this value type might be returned in the case where the 
        ''' message has been set for personalisation but the existing values in the specified destination personalised values list 
        ''' already exist for the destination.<br />
        ''' 8. <see cref="NumberAddInfo.NAI_REJTD_VALUES_COUNT" /> - this value type might be returned in the case where the 
        ''' message has been set for personalisation but the personalised values list does not have a matching values index with  
        ''' the number of set variables in the collection.</returns>
        ''' 
        ''' <remarks>
        ''' Phone numbers must be specified in international format and using the country phone 
        ''' code and city code, where applicable. If an existing number is found in the list with the 
        ''' current specified number then the call to this method will raise an exception. To replace 
        ''' an existing number to add a new number instead, then use the overloaded method of this method
        ''' to use the appropriate replace flag.
        ''' <br /><br />
        ''' If this composer yet not contain any destinations list and the message type has been set 
        ''' for personalisation then this composer is locked in for account in which destinations and 
        ''' its personalised values are to be packaged together and an appropriate personalised message type is 
        ''' to be created. If this composer already contains a list of destinations and its associated 
        ''' destinations is non-personalised then this will also pack the destinations phone numbers according to 
        ''' message pattern. In these two cases, a one to many relationship is formed: a one message 
        ''' type with multiple destinations.
        ''' <br /><br />
        ''' 
        ''' The maximum or minimum number of destinations is determined by the message caller based 
        ''' upon available account type and allowed quota. The composer engine does not make provision 
        ''' for max/min handling for any specified account type as only the owner (the seller) manages 
        ''' the default maximum quota that can be allowed for each account. 
        ''' </remarks>
        <ComVisible(False)>
        Public Overrides Function addDestination(
                            ByVal phoneNumber As String,
                            ByVal throwEx As Boolean,
                            ByVal messageId As String) As NumberAddInfo
            ' A plain destination is refused only when the current message both contains variables
            ' and is flagged personalised. With no message set yet, or with variables treated as
            ' plain text, the number is passed to the base class.
            If (Not String.IsNullOrEmpty(_message) AndAlso (getMessageVariablesCount() > 0 And _isPsnd)) Then
                ' With throwEx False this reports the missing values as an empty-values rejection
                ' rather than a separate status.
                If (Not throwEx) Then Return NumberAddInfo.NAI_REJTD_VALUES_EMPTY
                Throw New Exception("Missing personalised values for destination.")
            End If
            Return MyBase.addDestination(phoneNumber, throwEx, messageId)
        End Function

        ''' <summary>
        ''' Add a personalised destination to the destinations list.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised phone number to be added to the 
        ''' destinations list. If the specified destination already exists in the list then the value 
        ''' must be explicitly specified in the next argument to make any update, otherwise
        ''' an exception is raised. To create multiple personalised messages for the same 
        ''' destination to be sent to different contacts, then specify a different set of 
        ''' personalised values.</param>
        ''' 
        ''' <param name="values">A string array containing an ordered list of values. 
        ''' If this array is empty then an exception is raised.</param>
        ''' 
        ''' <returns>This method throws an exception on any error detection otherwise if the 
        ''' number was added to the list or updated successfully then a (<see cref="NumberAddInfo" />) value 
        ''' is returned to indicate the status of the add operation.</returns>
        <ComVisible(False)>
        Public Overloads Function addDestination(ByVal phoneNumber As String, ByVal values() As String) _
                                As NumberAddInfo Implements ISMSComposer.addDestination
            Return addDestination(phoneNumber, True, values)
        End Function

        ''' <summary>
        ''' Add a personalised destination to the destinations list.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The target personalised phone number for this destination record.</param>
        ''' <param name="values">A string array containing an ordered list of values. 
        ''' If this array is empty then an exception is raised.</param>
        ''' <param name="messageId">A unique message identifier for the destination message. 
        ''' This value must be a valid and unique text string value, otherwise an exception is raised. 
        ''' This value must be specified for adding multiple destination records 
        ''' of the same destination to the system.</param>
        ''' 
        ''' <returns>This method throws an exception on any error detection otherwise if the 
        ''' number was added to the list or updated successfully then a (<see cref="NumberAddInfo" />) value 
        ''' is returned to indicate the status of the add operation.</returns>
        <ComVisible(False)>
        Public Overloads Function addDestination(
                            ByVal phoneNumber As String,
                            ByVal values() As String,
                            ByVal messageId As String) As NumberAddInfo Implements ISMSComposer.addDestination
            ' This overload requires a custom id and checks it with throwEx True. A bad id always
            ' raises here, even though the overload it calls also checks it.
            If (String.IsNullOrEmpty(messageId)) Then Throw New Exception("Invalid custom message identifier for destination.")
            validateCustomMessageId(messageId, True)
            Return addDestination(phoneNumber, True, values, messageId)
        End Function

        ''' <summary>
        ''' Adds a personalised destination phone number to the destinations list.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised phone number to be added to the 
        ''' destinations list. If the specified destination already exists in the list then the value 
        ''' must be explicitly specified in the next argument to make any update, otherwise
        ''' an exception is raised. To create multiple personalised messages for the same 
        ''' destination to be sent to different contacts, then specify a different set of 
        ''' personalised values.</param>
        ''' <param name="throwEx">Specifies whether any processing exception should be raised instead of 
        ''' returning a status value. If this parameter is set to True (default) and an 
        ''' exception occurs then this method raises an exception otherwise it simply terminates 
        ''' and returns a status value indicating the failure reason.</param>
        ''' 
        ''' <param name="values">A string array containing an ordered list of values. 
        ''' If this array is empty then an exception is raised.</param>
        ''' 
        ''' <returns>If the number was added to the list or updated successfully then a 
        ''' (<see cref="NumberAddInfo" />) value is returned to indicate the status of the add operation; otherwise 
        ''' if the number could not be added or updated due to processing error, then the value returned could be one 
        ''' of the following indicators: <br />
        ''' 1. <see cref="NumberAddInfo.NAI_REJTD_INVALID" /> - the specified destination phone number is invalid. <br />
        ''' 2. <see cref="NumberAddInfo.NAI_REJTD_EXIST" /> - the specified destination phone number already exists. <br />
        ''' 3. <see cref="NumberAddInfo.NAI_REJTD_MAXIMUM" /> - the specified destination phone number cannot 
        ''' be added as the composer instance already contains a list of elements that has been set for a specific message. <br />
        ''' 4. <see cref="NumberAddInfo.NAI_REJTD_ROUTE" /> - the specified destination phone number cannot be added 
        ''' due to its unavailable or unsupported route pattern. <br />
        ''' 5. <see cref="NumberAddInfo.NAI_REJTD_NON_PSND" /> - the destination phone number cannot be added to the list 
        ''' as the message has not been set for personalisation and another destination was added to the list prior to this number.
        ''' However, once the message has been set as non-personalised, then no conflict will occur.<br />
        ''' 6. <see cref="NumberAddInfo.NAI_REJTD_VALUES_EMPTY" /> - this value type might be returned in the case where 
        ''' the message has been set for personalisation but empty or null personalised values list was specified.<br />
        ''' 7. <see cref="NumberAddInfo.NAI_REJTD_VALUES_EXIST" /> - this value type might be returned in the case where the 
        ''' message has been set for personalisation but the existing values in the specified destination personalised values list 
        ''' already exist for the destination.<br />
        ''' 8. <see cref="NumberAddInfo.NAI_REJTD_VALUES_COUNT" /> - this value type might be returned in the case where the 
        ''' message has been set for personalisation but the personalised values list does not have a matching values index with  
        ''' the number of set variables in the collection.</returns>
        <ComVisible(False)>
        Public Overloads Function addDestination(
                            ByVal phoneNumber As String,
                            ByVal throwEx As Boolean,
                            ByVal values() As String) As NumberAddInfo Implements ISMSComposer.addDestination
            Return addDestination(phoneNumber, throwEx, values, Nothing)
        End Function

        ''' <summary>
        ''' Adds a personalised destination phone number to the destinations list.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised phone number to be added to the 
        ''' destinations list.</param>
        ''' <param name="throwEx">Specifies whether any processing exception should be raised instead of 
        ''' returning a status value.</param>
        ''' <param name="values">A string array containing an ordered list of values.</param>
        ''' <param name="messageId">A custom unique message identifier for the destination. If not 
        ''' specified then the system creates the identifier.</param>
        ''' 
        ''' <returns>If the number was added to the list successfully then a 
        ''' (<see cref="NumberAddInfo" />) value is returned to indicate the status of the add operation; otherwise 
        ''' if an error occurs and <paramref name="throwEx" /> is False then a status value indicating 
        ''' the failure reason is returned.</returns>
        <ComVisible(False)>
        Public Overloads Function addDestination(
                            ByVal phoneNumber As String,
                            ByVal throwEx As Boolean,
                            ByVal values() As String,
                            ByVal messageId As String) As NumberAddInfo Implements ISMSComposer.addDestination
            ' The checks run from cheapest to costliest. Format, mode, id and values are checked
            ' first, then route formatting, then a scan of the number's existing value sets.
            If (String.IsNullOrEmpty(phoneNumber) OrElse Not PhoneUtil.isValidPhoneNumber(phoneNumber)) Then
                If (throwEx) Then Throw New Exception(String.Format("Invalid phone number for adding message destination.", phoneNumber))
                Return NumberAddInfo.NAI_REJTD_INVALID
            End If
            ' Personalised values can only be attached after a personalised message has been set.
            ' Call setMessage before adding destinations.
            If (Not isPersonalised()) Then
                If (Not throwEx) Then Return NumberAddInfo.NAI_REJTD_NON_PSND
                Throw New Exception("Cannot add personalised values to non-personalised message.")
            End If

            ' The custom id is checked before the values, so an id problem is reported even when
            ' the values are also wrong.
            Dim addInfo As NumberAddInfo = validateCustomMessageId(messageId, throwEx)
            If (addInfo <> NumberAddInfo.NAI_OK) Then Return addInfo
            addInfo = assertPersonalisedValues(phoneNumber, throwEx, values)
            If (addInfo <> NumberAddInfo.NAI_OK) Then Return addInfo

            ' formatPhoneNumber returns Nothing when the number has no allowed route. Element 0 is
            ' the formatted number, and element 1 is passed on unchanged to the base add.
            Dim formattedNumber() As String = formatPhoneNumber(phoneNumber)
            If (formattedNumber Is Nothing) Then
                If (Not throwEx) Then Return NumberAddInfo.NAI_REJTD_ROUTE
                Throw New Exception(String.Format("Phone number '{0}' is invalid or not allowed on registered routes.", phoneNumber))
            End If

            Dim fmtPhn As String = formattedNumber(0)
            ' The number may already hold other value sets. The same number can receive several
            ' personalised messages as long as each set of values differs.
            Dim pvl As PersonalisedValuesList = getDestinationPersonalisedValues(fmtPhn)
            ' An identical set for the same number is refused, so each number and value set pair
            ' maps to one destination.
            If (pvl IsNot Nothing AndAlso personalisedValuesExist(pvl, values)) Then
                If (Not throwEx) Then Return NumberAddInfo.NAI_REJTD_VALUES_EXIST
                Throw New Exception(String.Format("The personalised values already exist for destination '{0}'.", fmtPhn))
            End If

            ' The values are wrapped only after every check has passed. No destination is built
            ' for a rejected call.
            Dim pv As New PersonalisedValues(values)
            Return addDestination(fmtPhn, formattedNumber(1), messageId, pv)
        End Function

        ''' <summary>
        ''' Adds a personalised destination phone number to the destinations list.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised phone number to be added.</param>
        ''' <param name="values">A string array containing an ordered list of values.</param>
        ''' 
        ''' <returns>A (<see cref="NumberAddInfo" />) value indicating the status of the add operation.</returns>
        <ComVisible(False)>
        Public Function addPersonalisedDestination(
                            ByVal phoneNumber As String,
                            ByVal values() As String) As NumberAddInfo Implements ISMSComposer.addPersonalisedDestination
            ' This is another name for addDestination with values, exposed through the interface
            ' for callers that look for it by this name.
            Return addDestination(phoneNumber, values)
        End Function

        ''' <summary>
        ''' Adds a personalised destination phone number to the destinations list using 
        ''' a custom message identifier.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised phone number to be added.</param>
        ''' <param name="values">A string array containing an ordered list of values.</param>
        ''' <param name="messageId">The custom unique message identifier for the destination.</param>
        ''' 
        ''' <returns>A (<see cref="NumberAddInfo" />) value indicating the status of the add operation.</returns>
        <ComVisible(False)>
        Public Function addPersonalisedDestination(
                            ByVal phoneNumber As String,
                            ByVal values() As String,
                            ByVal messageId As String) As NumberAddInfo Implements ISMSComposer.addPersonalisedDestination
            Return addDestination(phoneNumber, values, messageId)
        End Function

        ''' <summary>
        ''' Adds a personalised destination phone number to the destinations list.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised phone number to be added.</param>
        ''' <param name="throwEx">Specifies whether any processing exception should be raised instead of 
        ''' returning a status value.</param>
        ''' <param name="values">A string array containing an ordered list of values.</param>
        ''' 
        ''' <returns>A (<see cref="NumberAddInfo" />) value indicating the status of the add operation.</returns>
        <ComVisible(False)>
        Public Function addPersonalisedDestination(
                            ByVal phoneNumber As String,
                            ByVal throwEx As Boolean,
                            ByVal values() As String) As NumberAddInfo Implements ISMSComposer.addPersonalisedDestination
            Return addDestination(phoneNumber, throwEx, values)
        End Function

        ''' <summary>
        ''' Adds a personalised destination phone number to the destinations list using 
        ''' a custom message identifier.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised phone number to be added.</param>
        ''' <param name="throwEx">Specifies whether any processing exception should be raised instead of 
        ''' returning a status value.</param>
        ''' <param name="values">A string array containing an ordered list of values.</param>
        ''' <param name="messageId">The custom unique message identifier for the destination.</param>
        ''' 
        ''' <returns>A (<see cref="NumberAddInfo" />) value indicating the status of the add operation.</returns>
        <ComVisible(False)>
        Public Function addPersonalisedDestination(
                            ByVal phoneNumber As String,
                            ByVal throwEx As Boolean,
                            ByVal values() As String,
                            ByVal messageId As String) As NumberAddInfo Implements ISMSComposer.addPersonalisedDestination
            Return addDestination(phoneNumber, throwEx, values, messageId)
        End Function

        ''' <summary>
        ''' Adds a personalised destination phone number to the destinations list from 
        ''' an object array of values, for COM and scripting clients.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised phone number to be added to the 
        ''' destinations list.</param>
        ''' <param name="throwEx">Specifies whether any processing exception should be 
        ''' raised or a status value returned to indicate the success or failure of the add operation.</param>
        ''' <param name="values">An object array containing an ordered list of personalised values. 
        ''' If this reference is not a valid array then an exception is raised.</param>
        ''' <param name="messageId">An optional custom unique message identifier for the destination.</param>
        ''' 
        ''' <returns>A (<see cref="NumberAddInfo" />) value indicating the status of the add operation.</returns>
        <ComVisible(True)>
        Function addPersonalisedDestinationEx(ByVal phoneNumber As String,
                            Optional ByVal throwEx As Boolean = True,
                            Optional ByVal values As Object = Nothing,
                            Optional ByVal messageId As String = Nothing) As NumberAddInfo Implements ISMSComposer.addPersonalisedDestinationEx
            ' values is typed Object and optional so that COM and script clients can pass a
            ' variant array. It must still be an object array; Nothing is rejected.
            assertObjectArr(values)
            Dim pVals() As Object = values
            Dim aVals As New List(Of String)
            ' Each element is turned into text with ToString, so numbers and other variants are
            ' accepted as values. A Nothing element fails on the ToString call.
            For Each v As Object In pVals
                aVals.Add(v.ToString())
            Next

            ' An empty id is treated as no id, and the overload that supplies its own message id
            ' is used.
            If (Not String.IsNullOrEmpty(messageId)) Then Return addDestination(phoneNumber, throwEx, aVals.ToArray(), messageId)
            Return addDestination(phoneNumber, throwEx, aVals.ToArray())
        End Function

        ''' <summary>
        ''' Asserts an object reference as an object array to handle VBScript and other similar languages.
        ''' </summary>
        ''' 
        ''' <param name="objectArr">The object array reference to be asserted.</param>
        ''' 
        ''' <remarks>
        ''' Typically languages such as VBScript do not allow explicit typed arrays as they are 
        ''' check and verified as object types or as variant arrays depending on the underlying 
        ''' implementations. In such scenarios, it is of mutual benefit to assert the object type 
        ''' during method calls before performing type extraction.
        ''' </remarks>
        Private Sub assertObjectArr(ByVal objectArr As Object)
            ' A missing array is rejected with a message that script callers can read. Other type
            ' errors surface from the cast on the next line.
            If (objectArr Is Nothing) Then Throw New Exception("Invalid array object reference.")
            If (DirectCast(objectArr, Object())) Is Nothing Then Throw New Exception("Invalid array object reference.")
        End Sub

        ''' <summary>
        ''' Gets the registered sender IDs for the SMS client.
        ''' </summary>
        ''' 
        ''' <returns>A string array containing the list of registered 
        ''' sender IDs otherwise in any other case a null array is returned.</returns>
        <ComVisible(True)>
        Public Function getRegisteredSenderIds() As String() Implements ISMSComposer.getRegisteredSenderIds
            ' Sender ids come from the account's user data. A composer without a loaded profile
            ' has none and returns Nothing.
            If (_userData Is Nothing) Then Return Nothing
            Dim sendersMap As Dictionary(Of String, Object) = _userData.getMessageSenders()
            ' The senders map is keyed by category label, and only the SMS label is looked up
            ' here, even when the category is USSD.
            Dim category As Object = MessageUtil.getMessageCategoryLabel(MessageCategory.MC_SMS)
            If (sendersMap Is Nothing OrElse sendersMap.Count = 0) Then Return Nothing
            If (Not sendersMap.ContainsKey(category)) Then Return Nothing
            Return extractSenderIds(sendersMap.Item(category))
        End Function

        ''' <summary>
        ''' Extracts the sender IDs from the senders data map.
        ''' </summary>
        ''' 
        ''' <param name="sendersMap">The target senders data map containing the sender IDs.</param>
        ''' 
        ''' <returns>A string array containing the list of sender IDs extracted from the data map.</returns>
        Private Function extractSenderIds(ByVal sendersMap As Dictionary(Of String, Dictionary(Of String, Object))) As String()
            ' The array is sized to the entry count, so an empty map gives a zero-length array
            ' rather than Nothing. The ids follow the dictionary's enumeration order.
            Dim rslt(0 To (sendersMap.Count - 1)) As String
            Dim i As Integer = 0
            For Each entry As KeyValuePair(Of String, Dictionary(Of String, Object)) In sendersMap
                rslt(i) = entry.Key
                i += 1
            Next
            Return rslt
        End Function

        ''' <summary>
        ''' Gets the URL that was set for WAP PUSH messaging.
        ''' </summary>
        ''' 
        ''' <returns>The WAP URL if has been set for SMS WAP PUSH; otherwise 
        ''' in any other case an empty string is returned.</returns>
        <ComVisible(True)>
        Public Function getWapURL() As String Implements ISMSComposer.getWapURL
            Return _wpushURL
        End Function

        ''' <summary>
        ''' Determines whether the message has been personalised.
        ''' </summary>
        ''' 
        ''' <returns>True if the message has been personalised <b>(using the method 
        ''' <see cref="SMSComposer.setMessage" />)</b> otherwise in any other case False is returned.</returns>
        <ComVisible(True)>
        Public Function isPersonalised() As Boolean Implements ISMSComposer.isPersonalised
            Return _isPsnd
        End Function

        ''' <summary>
        ''' Validates personalised values for a destination phone number.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The destination phone number for which the personalised 
        ''' values are to be validated.</param>
        ''' <param name="throwEx">Specifies whether to raise an exception if the values 
        ''' could not be validated; otherwise the process simply returns a status value that indicates 
        ''' the outcome of the validation.</param>
        ''' <param name="values">The personalised values as a string array to be validated 
        ''' for the destination phone number.</param>
        ''' 
        ''' <returns>If the values have been validated then <see cref="NumberAddInfo.NAI_OK" /> is returned; otherwise 
        ''' in other cases an appropriate status indicator is returned in the form of <see cref="NumberAddInfo" />.</returns>
        ''' 
        ''' <remarks>
        ''' This method is internally in use and used to validate personalised values if processing 
        ''' is only bound to instance rules and state values. Currently, it ensures that the personalised 
        ''' values contains the correct size array and non-empty or null data.
        ''' </remarks>
        Private Function assertPersonalisedValues(
                            ByVal phoneNumber As String,
                            ByVal throwEx As Boolean,
                            ByVal values() As String) As NumberAddInfo
            ' The order of checks decides the status returned: empty input first, then a count
            ' mismatch, then the first empty value by position.
            If (values Is Nothing OrElse values.Length = 0) Then
                If (Not throwEx) Then Return NumberAddInfo.NAI_REJTD_VALUES_EMPTY
                Throw New Exception("Invalid reference to personalised values.")
            End If
            ' This check throws whatever throwEx says. Values cannot be measured without a message
            ' text.
            If (String.IsNullOrEmpty(_message)) Then
                Throw New Exception("Message text has not been set for validating personalised values.")
            End If
            Dim vars() As String = getMessageVariables()
            ' The values array must hold exactly one entry per variable occurrence in the current
            ' message. A message whose variables repeat therefore needs the repeated values too.
            ' With no variables, every values array is rejected.
            If (vars Is Nothing OrElse vars.Length <> values.Length) Then
                If (Not throwEx) Then Return NumberAddInfo.NAI_REJTD_VALUES_COUNT
                Throw New Exception("Mismatch variables and values length.")
            End If
            Dim i As Integer = 0
            ' Each value must be non-empty. An empty string would leave its variable replaced by
            ' nothing in the preview.
            Do While (i < values.Length)
                If (String.IsNullOrEmpty(values(i))) Then
                    If (Not throwEx) Then Return NumberAddInfo.NAI_REJTD_VALUES_MISVAL
                    Throw New Exception(String.Format("Invalid personalised value at position '{0}'.", i))
                End If
                i += 1
            Loop
            Return NumberAddInfo.NAI_OK
        End Function

        ''' <summary>
        ''' Gets the unique message identifier of a personalised destination phone number 
        ''' that exists in the personalised values.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised destination phone number for which the identifier 
        ''' is to be determined.</param>
        ''' <param name="values">The personalised values for which the identifier is to be 
        ''' determined for the phone number.</param>
        ''' 
        ''' <returns>The unique identifier of the personalised values if found otherwise an exception is raised.</returns>
        ''' 
        ''' <remarks>
        ''' Note that if the message is non-personalised, the identifier is determined from the 
        ''' phone number alone. The specified values must exactly match in the same order 
        ''' its defined elements for a destination for a match to occur.
        ''' </remarks>
        Public Overloads Function getMessageId(ByVal phoneNumber As String, ByVal values() As String) As String Implements ISMSComposer.getMessageId
            ' A non-personalised message holds one entry per number. The values are then ignored
            ' and the lookup goes by phone number alone.
            If (Not isPersonalised()) Then Return getMessageId(phoneNumber)
            ' The number and values are required only in personalised mode. Before that point, the
            ' non-personalised lookup handles whatever it is given.
            If (String.IsNullOrEmpty(phoneNumber)) Then Throw New Exception("Invalid reference to phone number for custom destination message identifier.")
            If (values Is Nothing OrElse values.Length = 0) Then Throw New Exception("Invalid reference to values list for custom destination message identifier.")

            ' Destinations are stored under the formatted number. The raw input has to go through
            ' formatPhoneNumber before any lookup. Element 0 of the result is the formatted
            ' number.
            Dim formattedNumber() As String = formatPhoneNumber(phoneNumber)
            If (formattedNumber Is Nothing) Then Throw New Exception("Invalid or unsupported phone number for custom destination message identifier.")
            Dim fmtPhn As String = formattedNumber(0)
            Dim destinations As List(Of ComposerDestination) = getMappedDestinations(fmtPhn)

            For Each cd As ComposerDestination In destinations
                Dim pv As PersonalisedValues = DirectCast(cd.getData(), PersonalisedValues)
                ' The match uses the same comma-joined comparison as personalisedValuesExist. Only
                ' the first destination whose values match gives its message id.
                If (String.Join(",", pv.export()) = String.Join(",", values)) Then Return cd.getMessageId()
            Next
            Throw New Exception("The specified personalised values were not found for the destination.")
        End Function

        ''' <summary>
        ''' Gets the unique message identifier of a personalised destination phone number 
        ''' that exists in the personalised values.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised destination phone number for which the identifier 
        ''' is to be determined.</param>
        ''' <param name="values">The personalised values for which the identifier is to be 
        ''' determined for the phone number.</param>
        ''' 
        ''' <returns>The unique identifier of the personalised values if found otherwise an exception is raised.</returns>
        ''' 
        ''' <remarks>
        ''' Note that if the message is non-personalised, the identifier is determined from the 
        ''' phone number alone. The specified values must exactly match in the same order 
        ''' its defined elements for a destination for a match to occur.
        ''' </remarks>
        <ComVisible(True)>
        Public Function getPersonalisedDestinationMessageId(ByVal phoneNumber As String, ByVal values() As String) As String Implements ISMSComposer.getPersonalisedDestinationMessageId
            Return getMessageId(phoneNumber, values)
        End Function

        ''' <summary>
        ''' Determines whether the personalised values exist for a personalised destination phone number.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised destination phone number for which the 
        ''' values existence status is to be determined.</param>
        ''' <param name="values">The personalised values to be checked for existence for the destination. If this 
        ''' value is not set then an exception is raised.</param>
        ''' 
        ''' <returns>True if the personalised values exist for the destination otherwise False.</returns>
        <ComVisible(True)>
        Public Function personalisedValuesExists(
                            ByVal phoneNumber As String,
                            ByVal values() As String) As Boolean Implements ISMSComposer.personalisedValuesExists
            If (String.IsNullOrEmpty(phoneNumber)) Then Throw New Exception("Invalid phone number for verifying personalised values.")
            ' An unknown number returns False instead of throwing, unlike most lookups in this
            ' class.
            If (Not destinationExists(phoneNumber)) Then Return False
            Dim fmtPhn As String = formatPhoneNumber(phoneNumber)(0)
            ' Values of the wrong size or with empty entries raise here rather than return False,
            ' because throwEx is True.
            assertPersonalisedValues(fmtPhn, True, values)
            Dim pvl As PersonalisedValuesList = getPersonalisedValues(fmtPhn)
            Return personalisedValuesExist(pvl, values)
        End Function

        ''' <summary>
        ''' Remove a personalised destination from the destinations list whose 
        ''' personalised values match the specified values.
        ''' To remove a phone number that have not been personalised then use the alternate  
        ''' and overloaded implementation of this method.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The destination phone number to be removed from the destinations 
        ''' list. This value cannot be null or empty string. If the specified number does not exist 
        ''' then an exception is raised. Note that in such cases the current destinations list 
        ''' remains unmodified.</param>
        ''' <param name="values">The personalised values to be used for instance identification and matching. 
        ''' If the destination personalised values do not match the specified values then a <b>[False]</b> 
        ''' value is returned; if the number was removed from the list then a <b>[True]</b> value is returned.</param>
        ''' 
        ''' <returns>This method throws an exception on any error detection otherwise if the 
        ''' destination personalised phone number was removed successfully then a value is returned;
        ''' otherwise in all cases a <b>[False]</b> value is returned.</returns>
        ''' 
        ''' <remarks>
        ''' If this method is successfully executed the current destination list of the sender for this 
        ''' instance will be modified. The removed destination is then marked for pending deletion at 
        ''' the server side.
        ''' <br /><br />
        ''' A destination number, message id or package id cannot be explicitly removed from the destinations list 
        ''' if removing the destination will result in removing all available destinations for the list
        ''' or the entire package has expired. In this case, only a call to 
        ''' <see cref="MessageComposer.reset" /> can be used to discard these changes.
        ''' <br /><br />
        ''' Typically removing a particular destination will remove all relationships and mappings 
        ''' that exists for it. It is the responsibility of the controller to ensure the current state 
        ''' of the specified schedule identifier, package or destination to ensure that it can be sent or 
        ''' removed from the system.
        ''' </remarks>
        <ComVisible(False)>
        Public Overloads Function removeDestination(ByVal phoneNumber As String, ByVal values() As String) As Boolean Implements ISMSComposer.removeDestination
            If (String.IsNullOrEmpty(phoneNumber)) Then Throw New Exception("Invalid phone number for removing message destination.")
            If (values Is Nothing OrElse values.Length = 0) Then Throw New Exception("Invalid values for removing personalised message destination.")
            ' The number must exist, otherwise this throws. A known number whose values match no
            ' set returns False instead.
            If (Not destinationExists(phoneNumber)) Then Throw New Exception(String.Format("Phone number '{0}' does not exist.", phoneNumber))

            Dim formattedNumber As String = formatPhoneNumber(phoneNumber)(0)
            Dim destinations As List(Of ComposerDestination) = getMappedDestinations(formattedNumber)

            For Each cd As ComposerDestination In destinations
                Dim pv As PersonalisedValues = DirectCast(cd.getData(), PersonalisedValues)
                ' Only the first destination with matching values is removed, and the result of
                ' removeDestination is returned as is.
                If (String.Join(",", pv.export()) = String.Join(",", values)) Then Return removeDestination(cd)
            Next
            Return False
        End Function

        ''' <summary>
        ''' Removes a personalised destination from the destinations list using its 
        ''' personalised or registered phone number and associated personalised values.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The destination phone number to be removed from the destinations 
        ''' list. This value cannot be null or empty string. If the specified number does not exist 
        ''' then an exception is raised. Note that in such cases the current 
        ''' destinations list remains unmodified.</param>
        ''' <param name="values">The personalised values to be used for instance identification 
        ''' and matching. This value type will always be a string array.</param>
        ''' 
        ''' <returns>If the specified personalised values are not matched 
        ''' for the number then a <b>[False]</b> value is returned otherwise if the number 
        ''' was removed from the destinations list then a <b>[True]</b> value is returned.</returns>
        ''' 
        ''' <remarks>
        ''' If this method is successfully executed the current destination list for this current composer instance will be 
        ''' modified. The removed destination is then marked for pending deletion as records 
        ''' at the server side.
        ''' <br /><br />
        ''' A destination number, message id or package id cannot be explicitly removed from the destinations list 
        ''' if removing the destination will result in removing all available destinations for the list
        ''' or the entire package. In this case, only a call to <see cref="MessageComposer.reset" /> can be used to discard 
        ''' these changes.
        ''' <br /><br />
        ''' Typically removing a particular destination will remove all relationships and mappings 
        ''' that exists for it. It is the responsibility of the controller to ensure the current state 
        ''' of the specified schedule identifier, package or destination to ensure that it can be sent or 
        ''' removed from the system.
        ''' </remarks>
        <ComVisible(True)>
        Public Function removePersonalisedDestination(
                                ByVal phoneNumber As String,
                                ByVal values() As String) As Boolean Implements ISMSComposer.removePersonalisedDestination
            Return removeDestination(phoneNumber, values)
        End Function

        ''' <summary>
        ''' Remove personalised values for a destination from the composers destinations 
        ''' list. 
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The destination phone number for which the personalised 
        ''' value is to be removed.</param>
        ''' <param name="values">The personalised value object to be removed for the destination.</param>
        ''' 
        ''' <returns>If the personalised values was successfully removed from the destinations list, then
        ''' a [True] value is returned otherwise a [False] value is returned. Note that [False] 
        ''' can be set in the following situations: <br />
        ''' 1. The personalised values was not found.<br />
        ''' 2. The phone number does not exist in the destinations list.</returns>
        ''' 
        ''' <remarks>
        ''' If this method is successfully executed the current destination list for this current composer instance will be 
        ''' modified. The removed destination is then marked for pending deletion as records 
        ''' at the server side.
        ''' <br /><br />
        ''' Personalised values cannot be removed for a destination that has only one set of values; 
        ''' in this case an exception is raised.
        ''' <br /><br />
        ''' The message must be a personalised message otherwise the call to this method will raise an exception.</remarks>
        <ComVisible(True)>
        Public Function removePersonalisedValues(ByVal phoneNumber As String, ByVal values() As String) As Boolean Implements ISMSComposer.removePersonalisedValues
            If (String.IsNullOrEmpty(phoneNumber)) Then Throw New Exception("Invalid reference to phone number for deleting personalised message values.")
            If (values Is Nothing OrElse values.Length = 0) Then Throw New Exception("Invalid reference to object for deleting personalised message values.")
            ' Here an unknown number returns False, while a non-personalised message or a single
            ' remaining set throws.
            If (Not destinationExists(phoneNumber)) Then Return False
            If (Not isPersonalised()) Then Throw New Exception("Message has not been personalised for removing values.")

            Dim formattedNumber As String = formatPhoneNumber(phoneNumber)(0)
            Dim destinations As List(Of ComposerDestination) = getMappedDestinations(formattedNumber)
            ' The country code is read while the destination still exists. The replacement added
            ' below needs it after cd has been removed.
            Dim countryCode As String = getDestinationCountryCode(formattedNumber)

            ' A number keeps at least one value set through this method. To drop the last set, the
            ' whole destination has to be removed with removeDestination.
            If (destinations.Count <= 1) Then Throw New Exception("Cannot remove personalised values for destination with one set Of values.")
            For Each cd As ComposerDestination In destinations
                Dim pv As PersonalisedValues = DirectCast(cd.getData(), PersonalisedValues)
                If (String.Join(",", pv.export()) = String.Join(",", values)) Then
                    Dim rplDst As ComposerDestination = Nothing
                    ' A scheduled destination is not simply dropped. A copy with the same message
                    ' id is built in DM_DELETE mode and added back after the removal. The stored
                    ' schedule entry is therefore still represented, marked for deletion.
                    If (cd.isScheduled()) Then
                        Dim msgId As String = cd.getMessageId()
                        Dim dstMode As DestinationMode = DestinationMode.DM_DELETE
                        ' The copy is built before removeDestination, while cd still gives its
                        ' message id.
                        rplDst = createComposerDestination(formattedNumber, msgId, dstMode, pv, True)
                    End If
                    removeDestination(cd)
                    If (rplDst IsNot Nothing) Then addDestination(rplDst, countryCode)
                    ' True is returned once a match is found, whether or not a delete-mode copy
                    ' was added.
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Sets the text message that will be used for sending to destinations.
        ''' </summary>
        ''' 
        ''' <param name="msg">The text that is to be sent to destinations. If the specified 
        ''' text constains valid variables then the message is set as personalised otherwise it is 
        ''' just set as a basic text message. In the case where the personalisation of the message 
        ''' changes, the destinations are cleared from the list prior to 
        ''' replacing the message text. <br /><br />
        ''' If the text is empty or invalid then an exception is raised.</param>
        ''' <param name="psnd">Specifies whether the message should be set for personalisation. 
        ''' If the specified object is not null and not of type Boolean then an exception is raised. If not 
        ''' specified then the personalisation is determined from the presence of variables in the text.</param>
        ''' 
        ''' <remarks>This method raises an exception if the <paramref name="psnd" /> 
        ''' parameter has been set as True but the message does not contain variables.</remarks>
        <ComVisible(True)>
        Public Sub setMessageEx(ByVal msg As String, Optional ByVal psnd As Object = Nothing) Implements ISMSComposer.setMessageEx
            ' Script clients pass the flag as a variant. Only a real Boolean is accepted; strings
            ' such as "True" are rejected.
            If (psnd IsNot Nothing) Then
                If (Not TypeOf psnd Is Boolean) Then
                    Throw New Exception("Invalid argument value for messagee personalisation.")
                End If
                setMessage(msg, CBool(psnd))

            Else
                setMessage(msg)
            End If
        End Sub

        ''' <summary>
        ''' Sets the text message that will be used for sending to destinations.
        ''' </summary>
        ''' 
        ''' <param name="message">The text that is to be sent to destinations. If the specified 
        ''' text constains valid variables then the message is set as personalised otherwise it is 
        ''' just set as a basic text message. In the case where the personalisation of the message 
        ''' changes, the destinations are cleared from the list prior to 
        ''' replacing the message text.</param>
        ''' 
        ''' <remarks>
        ''' If the text in the <paramref name="message" /> parameter is empty or invalid then an exception is raised.</remarks>
        <ComVisible(False)>
        Public Overrides Sub setMessage(ByVal message As String)
            ' With no flag given, personalisation follows the text: any variable occurrence makes
            ' the message personalised.
            setMessage(message, (getMessageVariablesCount(message) > 0))
        End Sub

        ''' <summary>
        ''' Sets the text message that will be used for sending to destinations.
        ''' </summary>
        ''' 
        ''' <param name="message">The text that is to be sent to destinations. In the case where the 
        ''' personalisation of the message changes, the destinations are cleared from the list prior to 
        ''' replacing the message text. If the message is scheduled then the new text is validated 
        ''' against the scheduled message text.</param>
        ''' <param name="isPsnd">Specifies whether the message should be set for personalisation. 
        ''' If set as False then the variables will be treated as part of the original text.</param>
        ''' 
        ''' <remarks>This method raises an exception if the <paramref name="isPsnd" /> 
        ''' parameter has been set as True but the message does not contain variables. In such cases please 
        ''' use the overloaded version of <see cref="SMSComposer.setMessage(String)" />.
        ''' <br /><br />
        ''' If the text in the <paramref name="message" /> parameter is empty or invalid then an 
        ''' exception is raised.</remarks>
        <ComVisible(False)>
        Public Overloads Sub setMessage(ByVal message As String, ByVal isPsnd As Boolean) Implements ISMSComposer.setMessage
            ' Empty text is always rejected, so a message cannot be cleared through this method.
            If (String.IsNullOrEmpty(message)) Then Throw New Exception("Invalid message text.")
            Dim vars As Integer = SMSComposer.getMessageVariablesCount(message)
            ' Asking for personalisation needs at least one variable. The reverse is allowed: a
            ' text with variables can be set with isPsnd False, and its tokens are then sent as
            ' plain text.
            If (isPsnd And vars = 0) Then Throw New Exception("Message does not contain variables for setting message personalising.")

            ' The scheduled-text check and the clearing step both read the current message and
            ' flag. They must run before _message and _isPsnd are overwritten below. When no
            ' message was set before, a first personalised text clears the destinations that
            ' were added without values.
            If (Not String.IsNullOrEmpty(getMessage())) Then
                ' For a scheduled message this throws before any state changes. A rejected
                ' replacement therefore leaves the old text, the flag and the destinations as they
                ' were.
                If (isScheduled()) Then validateScheduledMessageTextUpdate(message, isPsnd)
                ' The And operators bind tighter than OrElse, so this reads as "switching on
                ' personalisation, or switching it off". Destinations are cleared only when the
                ' personalisation state flips. The existing destinations were built for the other
                ' mode: with or without personalised values attached.
                If (isPsnd And Not isPersonalised() OrElse
                        Not isPsnd And isPersonalised()) Then clearDestinations()
            ElseIf (isPsnd) Then
                clearDestinations()
            End If

            ' The text and the flag are assigned together and last. isPersonalised() and the
            ' variable count therefore always describe the same text.
            _message = message
            _isPsnd = isPsnd
        End Sub

        ''' <summary>
        ''' Validates the verification variables count for a scheduled message text that 
        ''' is to be replaced with a new message text.
        ''' </summary>
        ''' 
        ''' <param name="newMessageText">The new message text for the scheduled message 
        ''' whose variable count is to be verified.</param>
        ''' <param name="isPsnd">Specifies whether the message is to be set as personalised. If 
        ''' this value is False then the scheduled message is verified against a 
        ''' non-personalised message; otherwise the scheduled message is verified 
        ''' against an intended personalised message.</param>
        ''' 
        ''' <remarks>This routine raises an exception if the personalisation of the 
        ''' scheduled message and the replacement message differ, or if both are 
        ''' personalised and a different variable count is detected.</remarks>
        Private Sub validateScheduledMessageTextUpdate(ByVal newMessageText As String, ByVal isPsnd As Boolean)
            ' A scheduled message keeps its personalisation mode. Only the text may change, and
            ' for personalised text only if the number of variable occurrences stays the same. For
            ' example, "{$Name1} {$Age1}" may become "Hi {$Name1}, {$Age1}" but not "Hi {$Name1}".
            If (isPsnd And Not isPersonalised()) Then
                Throw New Exception("Cannot replace non-personalised scheduled message with a personalised message.")
            End If
            If (Not isPsnd And isPersonalised()) Then
                Throw New Exception("Cannot replace a scheduled personalised message with non-personalised message.")
            End If
            If (isPsnd And isPersonalised()) Then
                ' This count is read from the text still in place, because setMessage calls this
                ' check before assigning the new text.
                Dim existCount As Integer = getMessageVariablesCount()
                Dim newCount As Integer = getMessageVariablesCount(newMessageText)
                If (existCount <> newCount) Then Throw New Exception("Mismatch variables count in scheduled message text and replacement message text.")
            End If
        End Sub

        ''' <summary>
        ''' Gets the write mode used for applying the specified phone number 
        ''' personalised values with the specified values.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The phone number whose personalised values to be verified against 
        ''' the target values. The specified number must exist in the destinations list. If the specified destination 
        ''' does not match the specified personalised object then an exception is raised. 
        ''' The set phone number must exist in the list of destinations.</param>
        ''' <param name="values">The personalised values whose destination write mode is to be determined.</param>
        ''' 
        ''' <returns>Returns the destination write mode for the specified personalised values 
        ''' from the <see cref="DestinationMode" /> enumeration.</returns>
        ''' 
        ''' <remarks>The specified destination must exist in the list of 
        ''' destinations pending save otherwise an exception is raised.</remarks>
        <ComVisible(False)>
        Public Overloads Function getDestinationWriteMode(
                            ByVal phoneNumber As String,
                            ByVal values() As String) As DestinationMode Implements ISMSComposer.getDestinationWriteMode
            ' Write modes are looked up per value set, so only personalised messages can be asked.
            If (Not isPersonalised()) Then Throw New Exception("Invalid call for destination mode for non-personalised message.")
            If (Not destinationExists(phoneNumber)) Then Throw New Exception(String.Format("Phone number '{0}' does not exist in the destinations list.", phoneNumber))

            Dim formattedNumber As String = formatPhoneNumber(phoneNumber)(0)
            Dim destinations As List(Of ComposerDestination) = getMappedDestinations(formattedNumber)
            For Each cd As ComposerDestination In destinations
                Dim pv As PersonalisedValues = DirectCast(cd.getData(), PersonalisedValues)
                ' The first set whose comma-joined values match gives its write mode. The values
                ' are not checked against the variable count first.
                If (String.Join(",", pv.export()) = String.Join(",", values)) Then Return cd.getWriteMode()
            Next
            Throw New Exception("The specified personalised values were not found for the destination.")
        End Function

        ''' <summary>
        ''' Gets the write mode used for applying the specified phone number 
        ''' personalised values with the specified values.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The phone number whose personalised values to be verified against 
        ''' the target values. The specified number must exist in the destinations list. If the specified destination 
        ''' does not match the specified personalised object then an exception is raised. 
        ''' The set phone number must exist in the list of destinations.</param>
        ''' <param name="values">The personalised values whose destination write mode is to be determined.</param>
        ''' 
        ''' <returns>Returns the destination write mode for the specified personalised values 
        ''' from the <see cref="DestinationMode" /> enumeration.</returns>
        ''' 
        ''' <remarks>The specified destination must exist in the list of 
        ''' destinations pending save otherwise an exception is raised.</remarks>
        <ComVisible(True)>
        Public Function getPersonalisedDestinationWriteMode(
                            ByVal phoneNumber As String,
                            ByVal values() As String) As DestinationMode Implements ISMSComposer.getPersonalisedDestinationWriteMode
            Return getDestinationWriteMode(phoneNumber, values)
        End Function

        ''' <summary>
        ''' Gets the system set default text message type.
        ''' </summary>
        ''' 
        ''' <returns>The default message text type set by the 
        ''' account owner/seller, otherwise returns a generic text type.</returns>
        <ComVisible(True)>
        Public Function getDefaultMessageType() As TextMessageType Implements ISMSComposer.getDefaultMessageType
            ' Without user data there is no account default, so TEXT is returned.
            If (_userData Is Nothing) Then Return TextMessageType.TEXT
            Return _userData.getDefaultTextMessageType()
        End Function

        ''' <summary>
        ''' Sets the message type that represents the text encoding 
        ''' format to be used for sending messages.
        ''' </summary>
        ''' 
        ''' <param name="type">The text character encoding type to be used 
        ''' for sending messages to destinations. If this value is set then all 
        ''' destinations owned by a message are packed in the same message
        ''' type pending for save</param>
        ''' 
        ''' <remarks>If authentication credentials have been verified then the seller-defined 
        ''' default message type will be automatically set; see <see cref="SMSComposer.getDefaultMessageType" /> 
        ''' otherwise the system will automatically set <see cref="TextMessageType.TEXT" /> as the message type.</remarks>
        <ComVisible(False)>
        Public Overloads Sub setMessageType(ByVal type As TextMessageType) Implements ISMSComposer.setMessageType
            ' The type is stored without checking it against getMessageTypes. An unsupported type
            ' shows up only later, when getMessageCount returns -1.
            _type = type
        End Sub

        ''' <summary>
        ''' Sets the message type that represents the text encoding 
        ''' format to be used for sending messages.
        ''' </summary>
        ''' 
        ''' <param name="type">The text character encoding type to be used 
        ''' for sending messages to destinations. If a value is set then all 
        ''' destinations owned by a message are packed in the same message
        ''' type pending for save</param>
        ''' 
        ''' <remarks>This method raises an exception if the user data has not been loaded.</remarks>
        <ComVisible(False)>
        Public Overloads Sub setMessageType(ByVal type As String) Implements ISMSComposer.setMessageType
            ' Conversion from a name needs loaded user data, so this throws on a composer created
            ' without a profile.
            If (_userData Is Nothing) Then Throw New Exception("User data has not been loaded.")
            _type = MessageUtil.messageTypeToEnum(type)
        End Sub

        ''' <summary>
        ''' Sets the message type that represents the text encoding 
        ''' format to be used for sending messages.
        ''' </summary>
        ''' 
        ''' <param name="type">The message character encoding type 
        ''' to be used for sending messages to destinations. If a value is set then all 
        ''' destinations owned by a message are packed in the same message
        ''' type pending for save</param>
        ''' 
        ''' <remarks>This method can throw an exception if the user data has not been validated. 
        ''' This can ensured simply by validating the account credentials prior to using this 
        ''' method. If no message type is set then the system automatically sets
        ''' the message type [TEXT].</remarks>
        <ComVisible(True)>
        Public Sub setMessageTypeEx(ByVal type) Implements ISMSComposer.setMessageTypeEx
            If (type Is Nothing) Then Throw New Exception("Invalid reference to message type.")
            ' Any string goes to the name overload (tested first, because IsDefined also accepts
            ' member names). Enum values and integers of any width go through the enum overload, and
            ' every other type is refused.
            If (TypeOf type Is String) Then
                setMessageType(DirectCast(type, String))
            ElseIf (IsNumeric(type) AndAlso [Enum].IsDefined(GetType(TextMessageType), CInt(type))) Then
                setMessageType(CType(CInt(type), TextMessageType))
            Else
                Throw New Exception("Unknown message type object.")
            End If
        End Sub

        ''' <summary>
        ''' Sets the base message sender ID. 
        ''' </summary>
        ''' 
        ''' <param name="sender">The base SMS message sender identifier.</param>
        ''' 
        ''' <remarks>The sender value has a dependency to the gateway used for sending 
        ''' messages and its associated message pattern format. The maximum length of the sender 
        ''' value is dependent on the capability of the gateway. A general pattern for a message sender will 
        ''' be of the following maximum character lengths based on a one-way message pattern (MO).<br />
        ''' 1. Numeric pattern: 18 digits.<br />
        ''' 2. Alphanumeric pattern: 11 characters.</remarks>
        <ComVisible(True)>
        Public Overrides Sub setSender(ByVal sender As String)
            If (String.IsNullOrEmpty(sender)) Then Throw New Exception("Missing or invalid message sender identifier.")
            ' A sender that passes the phone number check is held to the numeric limit of 18
            ' characters. Anything else is held to the alphanumeric limit of 11. For example, a
            ' 12-character name is rejected, while a 15-digit number is accepted.
            If (PhoneUtil.isValidPhoneNumber(sender)) Then
                If (sender.Length > __NUMERIC_SENDER_MAX_LEN__) Then
                    Throw New Exception(
                        String.Format("Numeric message sender must not be greater than {0} characters.", __NUMERIC_SENDER_MAX_LEN__))
                End If
            Else
                If (sender.Length > __ALPHA_NUMERIC_SENDER_MAX_LEN__) Then
                    Throw New Exception(
                        String.Format("Alphanumeric message sender must not be greater than {0} characters.", __ALPHA_NUMERIC_SENDER_MAX_LEN__))
                End If
            End If
            ' The length rules are applied here before the base class stores the sender.
            MyBase.setSender(sender)
        End Sub

        ''' <summary>
        ''' Sets the URL that contains the SMS WAP message to be sent or pushed to the destination.
        ''' </summary>
        ''' 
        ''' <param name="url">The URL that is pushed the destination subscriber. The property value 
        ''' can be empty or a full HTTP(S) path. If a URL is specified, then the message should 
        ''' point to the same URL; otherwise the URL and message might not match during 
        ''' message send time.</param>
        <ComVisible(True)>
        Public Sub setWapURL(ByVal url As String) Implements ISMSComposer.setWapURL
            ' The URL is stored as given, with no format check. Empty is allowed.
            _wpushURL = url
        End Sub

        ''' <summary>
        ''' Sets the message category that represents the type of text messaging.
        ''' </summary>
        ''' 
        ''' <param name="category">The message category to be set as a value in the 
        ''' <see cref="MessageCategory"/> enumeration. Valid category selectors that 
        ''' can be used are: <see cref="MessageCategory.MC_SMS" /> and <see cref="MessageCategory.MC_USSD" /> otherwise an 
        ''' exception is raised if an invalid category is used.</param>
        <ComVisible(True)>
        Public Sub setMessageCategory(ByVal category As MessageCategory) Implements ISMSComposer.setMessageCategory
            ' And is used as a plain logical operator here. The category must be one of the two
            ' text categories.
            If (category <> MessageCategory.MC_SMS And category <> MessageCategory.MC_USSD) Then
                Throw New Exception("Invalid message category for text messaging.")
            End If
            _category = category
        End Sub
#End Region

#Region "Methods."
        ''' <summary>
        ''' Gets all the personalised values that have been defined 
        ''' for the specified phone number in this composer instance.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The target formatted phone number whose associated <see cref="PersonalisedValues" /> 
        ''' object is to be retrieved.</param>
        ''' 
        ''' <returns>An instance of <see cref="PersonalisedValuesList"/> containing valid <see cref="PersonalisedValues" /> 
        ''' object(s) if successful; otherwise a null value is returned if the formatted phone number 
        ''' does not exist.</returns>
        Private Function getDestinationPersonalisedValues(ByVal phoneNumber As String) As PersonalisedValuesList
            ' This expects an already formatted number and returns Nothing, not an exception, when
            ' it is unknown. The public wrapper below does the checking and formatting.
            If (formattedDestinationExists(phoneNumber)) Then
                Dim destinations As List(Of ComposerDestination) = getMappedDestinations(phoneNumber)
                Dim pvalues As New PersonalisedValuesList

                For Each cd As ComposerDestination In destinations
                    ' Every mapped destination is cast to PersonalisedValues. A destination
                    ' without personalised data adds Nothing to the list.
                    Dim pv As PersonalisedValues = DirectCast(cd.getData(), PersonalisedValues)
                    pvalues.addItem(pv)
                Next
                Return pvalues
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Gets all the personalised values that have been defined 
        ''' for the specified phone number in this composer instance.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The target phone number whose associated <see cref="PersonalisedValues" /> 
        ''' object is to be retrieved.</param>
        ''' 
        ''' <returns>An instance of <see cref="PersonalisedValuesList"/> containing valid <see cref="PersonalisedValues" /> 
        ''' object(s).</returns>
        ''' 
        ''' <remarks>This method raises an exception if :<br />
        ''' 1. a non-personalised message has been yet set. <br />
        ''' 2. a null or empty value is specified. <br />
        ''' 3. the specified phone number does not exist.</remarks>
        <ComVisible(True)>
        Public Function getPersonalisedValues(ByVal phoneNumber As String) As PersonalisedValuesList Implements ISMSComposer.getPersonalisedValues
            If (String.IsNullOrEmpty(phoneNumber)) Then Throw New Exception("Invalid reference to phone number for personalised message values.")
            If (Not isPersonalised()) Then Throw New Exception("Message is not personalised for getting destination personalised values.")
            If (Not destinationExists(phoneNumber)) Then Throw New Exception(String.Format("Phone number '{0}' does not exist for getting personalised values.", phoneNumber))
            ' Existence was checked on the raw number, so formatting is expected to succeed here.
            Dim fmtPhn As String = formatPhoneNumber(phoneNumber)(0)
            Return getDestinationPersonalisedValues(fmtPhn)
        End Function

        ''' <summary>
        ''' Gets the personalised values for the specified message identifier.
        ''' </summary>
        ''' 
        ''' <param name="messageId">The target destination message identifier for which the 
        ''' destination personsalised values are to be determined.</param>
        ''' 
        ''' <returns>If the message identifier exists in the list of destination 
        ''' message identifiers then its associated personalised values list 
        ''' is returned. If a message identifier is not found or does not exist then an 
        ''' exception is raised.</returns>
        <ComVisible(True)>
        Public Function getPersonalisedValuesById(ByVal messageId As String) As String() Implements ISMSComposer.getPersonalisedValuesById
            If (String.IsNullOrEmpty(messageId)) Then Throw New Exception("Invalid reference to message identifier for personalised message values.")
            ' The id map is read directly, so only ids held by this composer can be found.
            If (Not _messageIdsMap.ContainsKey(messageId)) Then
                Throw New Exception(String.Format("Message identifier '{0}' does not exist for personalised message values.", messageId))
            End If
            Dim cd As ComposerDestination = _messageIdsMap(messageId)
            Dim values As PersonalisedValues = DirectCast(cd.getData(), PersonalisedValues)
            ' A destination added without personalisation has no values. Nothing is returned
            ' instead of an empty array.
            If (values IsNot Nothing) Then Return values.export()
            Return Nothing
        End Function

        ''' <summary>
        ''' Gets the message preview from the current message template from a destination's 
        ''' personalised values.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised destination phone number for which 
        ''' message preview is to be generated.</param>
        ''' 
        ''' <returns>The personalised text messages by replacing variables in the message with 
        ''' actual values, one for each set of values of the destination.</returns>
        ''' 
        ''' <remarks>
        ''' This method raises an exception if: <br />
        ''' 1. Null or invalid phone number is specified. <br />
        ''' 2. Non-existent phone number in the destinations list. <br />
        ''' 3. Message is not set for personalisation. <br />
        ''' 4. Values were not set for the destination or not match.
        ''' </remarks>
        <ComVisible(False)>
        Public Function getPersonalisedMessagePreview(ByVal phoneNumber As String) As String() Implements ISMSComposer.getPersonalisedMessagePreview
            ' All context checks run before the values list is read.
            validatePersonalisedMessagePreview(phoneNumber)
            Dim pvl As PersonalisedValuesList = getPersonalisedValues(phoneNumber)
            ' One preview is returned per value set, in the order the list enumerates them.
            Dim rslt(0 To (pvl.getCount() - 1)) As String
            Dim i As Integer = 0
            For Each pv As PersonalisedValues In pvl
                rslt(i) = getPersonalisedMessagePreview(phoneNumber, pv)
                i += 1
            Next
            Return rslt
        End Function

        ''' <summary>
        ''' Gets the message preview from the current message template from a destination's 
        ''' personalised values.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised destination phone number for which 
        ''' message preview is to be generated.</param>
        ''' <param name="pv">The personalised values for the destination to be used for 
        ''' generating the message preview. If the values do not exist for the destination then an exception is 
        ''' raised.</param>
        ''' 
        ''' <returns>The personalised text message by replacing variables in the message with 
        ''' actual values.</returns>
        ''' 
        ''' <remarks>
        ''' This method raises an exception if: <br />
        ''' 1. Null or invalid phone number is specified. <br />
        ''' 2. Non-existent phone number in the destinations list. <br />
        ''' 3. Message is not set for personalisation. <br />
        ''' 4. Values were not set for the destination or not match.
        ''' </remarks>
        <ComVisible(False)>
        Public Function getPersonalisedMessagePreview(
                                ByVal phoneNumber As String,
                                ByVal pv As PersonalisedValues) As String Implements ISMSComposer.getPersonalisedMessagePreview
            ' The values object is exported to a string array and checked like any caller-supplied
            ' array.
            Return getPersonalisedMessagePreview(phoneNumber, pv.export())
        End Function

        ''' <summary>
        ''' Gets the message preview from the current message template from a destination's 
        ''' personalised values.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The personalised destination phone number for which 
        ''' message preview is to be generated.</param>
        ''' <param name="values">The personalised values for the destination to be used for 
        ''' generating the message preview. If the values do not exist for the destination then an exception is 
        ''' raised.</param>
        ''' 
        ''' <returns>The personalised text message by replacing variables in the message with 
        ''' actual values.</returns>
        ''' 
        ''' <remarks>
        ''' This method raises an exception if: <br />
        ''' 1. Null or invalid phone number is specified. <br />
        ''' 2. Non-existent phone number in the destinations list. <br />
        ''' 3. Message is not set for personalisation. <br />
        ''' 4. Values were not set for the destination or not match.
        ''' </remarks>
        <ComVisible(False)>
        Public Function getPersonalisedMessagePreview(
                                ByVal phoneNumber As String,
                                ByVal values() As String) As String Implements ISMSComposer.getPersonalisedMessagePreview
            validatePersonalisedMessagePreview(phoneNumber)
            ' The values must already belong to this number. A preview cannot be made for values
            ' not yet added.
            If (Not personalisedValuesExists(phoneNumber, values)) Then
                Throw New Exception("The specified personalised values do not exist for message preview.")
            End If

            ' The untrimmed tokens are needed here, because the text still contains the enclosing
            ' "{$" and "}".
            Dim vars() As String = getMessageVariables(False)
            Dim txt As String = _message
            ' Values are applied by position: the value at index i replaces the token found at
            ' occurrence i. The values were checked against the variable count by
            ' personalisedValuesExists above, so the indexes line up.
            For i As Integer = 0 To (vars.Length - 1)
                ' String.Replace swaps every occurrence of the token at once. When a token appears
                ' twice, the value at its first index fills both places. The later index then
                ' finds nothing left to replace. A value that itself contains a later token text
                ' is replaced again in a later pass.
                txt = txt.Replace(vars(i), values(i))
            Next
            Return txt
        End Function

        ''' <summary>
        ''' Validates the current context and personalised values for generating 
        ''' a personalised message preview text.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The destination phone number whose personalised 
        ''' values are to be verified against in-context requirements for generating message 
        ''' preview text. If the specified number is null or does not exist, then an exception is raised.</param>
        ''' 
        ''' <remarks>
        ''' This method raises an exception if the context and value validation fails.
        ''' </remarks>
        Private Sub validatePersonalisedMessagePreview(ByVal phoneNumber As String)
            If (String.IsNullOrEmpty(phoneNumber)) Then Throw New Exception("Invalid phone number for message preview.")
            ' The number must exist before personalisation is checked. The error therefore names
            ' the missing number first.
            If (Not destinationExists(phoneNumber)) Then Throw New Exception(String.Format("'{0}' does not exist in destinations list.", phoneNumber))
            If (Not isPersonalised()) Then Throw New Exception("Message is not personalised for generating preview.")
        End Sub

        ''' <summary>
        ''' Gets the personalised message preview text for a personalised destination phone number.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The destination personalised phone number.</param>
        ''' <param name="values">The object that represents the destination personalised values. 
        ''' The value types allowed are: <br />
        ''' 1. <b>String array.</b><br />
        ''' 2. <b><see cref="PersonalisedValues" /></b> instance. <br /><br />
        ''' If these values are not specified then the message previews for all values of the phone number 
        ''' are returned as an instance of <see cref="PersonalisedMessagesList" />. However, 
        ''' an exception is raised if an invalid value type is specified.</param>
        ''' 
        ''' <returns>If the <paramref name="values" /> parameter is set then 
        ''' its message preview is returned as an instance of <see cref="PersonalisedMessagesList" />; otherwise 
        ''' in other cases all the phone number message preview texts are returned as an instance of 
        ''' <see cref="PersonalisedMessagesList" />. <br /><br />
        ''' A personalised message is returned based on the text message and the phone number personalised 
        ''' values, with each variable in the message replaced with its corresponding value.</returns>
        ''' 
        ''' <remarks>
        ''' The destination phone number must be personalised and have valid associated values; 
        ''' otherwise an exception will be raised. Any error detected will be rejected by raising an exception.
        ''' </remarks>
        <ComVisible(True)>
        Public Function getPersonalisedMessagePreviewEx(
                                ByVal phoneNumber As String,
                                Optional values As Object = Nothing) As PersonalisedMessagesList Implements ISMSComposer.getPersonalisedMessagePreviewEx
            Dim pvMap As PersonalisedMessagesList = Nothing
            ' With no values given, previews for every set of the number are returned, wrapped in
            ' one list.
            If (values Is Nothing) Then
                Dim msgs() As String = getPersonalisedMessagePreview(phoneNumber)
                pvMap = New PersonalisedMessagesList
                For Each m As String In msgs
                    pvMap.addItem(m)
                Next
                Return pvMap

            Else
                Dim msg As String = Nothing
                ' A PersonalisedValues object is checked before a string array. Any other type,
                ' including an object array from a script, is refused.
                If (TypeOf values Is PersonalisedValues) Then
                    msg = getPersonalisedMessagePreview(phoneNumber, DirectCast(values, PersonalisedValues))
                Else
                    If (TypeOf values Is String()) Then
                        msg = getPersonalisedMessagePreview(phoneNumber, DirectCast(values, String()))
                    Else
                        Throw New Exception("Invalid values reference for personalised message preview text.")
                    End If
                End If
                ' A single preview is still wrapped in a list, so COM callers get one return type
                ' either way.
                pvMap = New PersonalisedMessagesList
                pvMap.addItem(msg)
                Return pvMap
            End If
        End Function

        ''' <summary>
        ''' Updates the personalised values of the specified message identifier.
        ''' </summary>
        ''' 
        ''' <param name="messageId">The message identifier whose personalised values 
        ''' are to be replaced.</param>
        ''' <param name="newValues">The new personalised values.</param>
        ''' 
        ''' <returns>True if successful; otherwise False is returned.</returns>
        ''' 
        ''' <remarks>The update only takes place is the message identifier and the 
        ''' destination personalised values are found for the message identifier 
        ''' otherwise an exception is raised. <br /><br />
        ''' 
        ''' An exception is also raised if the message identifier is null or invalid, 
        ''' as well as new values being null or invalid.</remarks>
        <ComVisible(True)>
        Public Function updatePersonalisedValuesById(
                            ByVal messageId As String,
                            ByVal newValues() As String) As Boolean Implements ISMSComposer.updatePersonalisedValuesById
            If (String.IsNullOrEmpty(messageId)) Then Throw New Exception("Invalid reference to message identifier for updating personalised message values.")
            If (Not messageIdExists(messageId)) Then Throw New Exception(String.Format("Message identifier '{0}' does not exist.", messageId))

            ' The id is known to exist, from the check above, before the destination is fetched.
            Dim cd As ComposerDestination = getComposerDestinationById(messageId)
            Dim pv As PersonalisedValues = DirectCast(cd.getData(), PersonalisedValues)
            ' Destinations added without personalisation carry no PersonalisedValues. That case is
            ' rejected here rather than failing later on pv.export().
            If (pv Is Nothing) Then Throw New Exception("The specified destination does not have personalised values for update.")
            ' The current values are passed as the previous values. Both sets must therefore match
            ' the variable count of the current message.
            validatePersonalisedValuesForUpdate(cd.getPhoneNumber(), newValues, pv.export())
            Return updatePersonalisedValues(cd, newValues)
        End Function

        ''' <summary>
        ''' Updates the personalised values of a personalised destination.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The desintation phone number whose personalised values 
        ''' are to be replaced.</param>
        ''' <param name="newValues">The new personalised values.</param>
        ''' 
        ''' <returns>True if successful; otherwise False is returned.</returns>
        ''' 
        ''' <remarks>This method can raise an exception in the case where:<br />
        ''' 1. Null or invalid phone number is specified. <br />
        ''' 2. Phone number does not exist in the destinations list for this instance. <br />
        ''' 3. Message is not personalised. <br />
        ''' 4. Personalised values is not set or invalid for the phone number.</remarks>
        <ComVisible(False)>
        Public Function updatePersonalisedValues(
                            ByVal phoneNumber As String,
                            ByVal newValues() As String) As Boolean Implements ISMSComposer.updatePersonalisedValues
            Dim prevValues() As String = Nothing
            Return updatePersonalisedValues(phoneNumber, newValues, prevValues)
        End Function

        ''' <summary>
        ''' Updates the personalised values of a personalised destination.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The desintation phone number whose personalised values 
        ''' are to be replaced.</param>
        ''' <param name="newValues">The new personalised values.</param>
        ''' <param name="prevValues">The previous personalised values to be replaced. 
        ''' If a null value is specified then all values of <paramref name="phoneNumber" /> are 
        ''' replaced with <paramref name="newValues" />. In any other 
        ''' case, the current values are only updated if the destination has already defined 
        ''' values for which <paramref name="prevValues" /> is replacing.</param>
        ''' 
        ''' <returns>True if successful; otherwise False is returned.</returns>
        ''' 
        ''' <remarks>This method can raise an exception in the case where:<br />
        ''' 1. Null or invalid phone number is specified. <br />
        ''' 2. Phone number does not exist in the destinations list for this instance. <br />
        ''' 3. Message is not personalised. <br />
        ''' 4. Personalised values is not set or invalid for the phone number.<br />
        ''' 5. The new personalised values already exist for the destination.</remarks>
        <ComVisible(False)>
        Public Function updatePersonalisedValues(
                            ByVal phoneNumber As String,
                            ByVal newValues() As String,
                            ByVal prevValues() As String) As Boolean Implements ISMSComposer.updatePersonalisedValues
            ' This raises on a missing number, a non-personalised message, or values of the wrong
            ' size, before anything is looked up.
            validatePersonalisedValuesForUpdate(phoneNumber, newValues, prevValues)
            Dim fmtPhn As String = formatPhoneNumber(phoneNumber)(0)
            ' With no previous values, every set of the number is replaced by this one set. The
            ' raw number is passed on because replacePersonalisedValues formats it itself.
            If (prevValues Is Nothing) Then Return replacePersonalisedValues(phoneNumber, newValues, Nothing)

            ' This check runs only for the targeted update. It stops the new values from
            ' duplicating a set the number already has, which would make the comma-joined lookups
            ' ambiguous.
            If (personalisedValuesExist(getPersonalisedValues(fmtPhn), newValues)) Then
                Throw New Exception(String.Format("The new personalised values already exist for destination '{0}'.", fmtPhn))
            End If

            For Each cd As ComposerDestination In getMappedDestinations(fmtPhn)
                Dim pv As PersonalisedValues = DirectCast(cd.getData(), PersonalisedValues)
                ' Only the first set that matches the previous values is updated. When none
                ' matches, the method returns False without throwing.
                If (String.Join(",", pv.export()) = String.Join(",", prevValues)) Then
                    Return updatePersonalisedValues(cd, newValues)
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Updates the personalised values of a destination phone number.
        ''' </summary>
        ''' 
        ''' <param name="cd">The destination whose personalised values 
        ''' are to be replaced.</param>
        ''' <param name="values">The new personalised values.</param>
        ''' 
        ''' <returns>True if successful; otherwise False is returned.</returns>
        Private Function updatePersonalisedValues(
                            ByVal cd As ComposerDestination,
                            ByVal values() As String)
            Dim schd As Boolean = cd.isScheduled()
            Dim msgId As String = cd.getMessageId()
            Dim phoneNumber As String = cd.getPhoneNumber()
            Dim dmode As DestinationMode = cd.getWriteMode()
            ' A destination that is already scheduled is written back as an update. An unscheduled
            ' one keeps its current write mode, so one still pending as an add stays an add.
            If (schd) Then dmode = DestinationMode.DM_UPDATE
            Dim pr As New PersonalisedValues(values)
            ' The new destination keeps the old message id, phone number and scheduled flag. To
            ' callers it is the same entry with new values.
            Dim dst As ComposerDestination = createComposerDestination(
                        phoneNumber, msgId, dmode, pr, schd)
            ' The country code is read before the old destination is removed.
            Dim cntryCode As String = getDestinationCountryCode(phoneNumber)

            ' The new destination is added only after the old one is removed, so a failed removal
            ' leaves the list unchanged and returns False. The remove-then-add order also stops
            ' the reused message id from being held twice.
            If (removeDestination(cd)) Then
                addDestination(dst, cntryCode)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Updates the personalised values of a destination phone number using a 
        ''' specified new unique message identifier.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The desintation phone number whose personalised values 
        ''' are to be replaced.</param>
        ''' <param name="newValues">The new personalised values.</param>
        ''' <param name="messageId">The new unique message identifier to be used when replacing 
        ''' the values.</param>
        ''' 
        ''' <returns>True if successful; otherwise False is returned.</returns>
        ''' 
        ''' <remarks>This method can raise an exception in the case where:<br />
        ''' 1. Null or invalid phone number is specified. <br />
        ''' 2. Phone number does not exist in the destinations list for this instance. <br />
        ''' 3. Message is not personalised. <br />
        ''' 4. Personalised values is not set or invalid for the phone number.<br />
        ''' 5. Null Or invalid message id.<br />
        ''' 6. Existing message id specified.</remarks>
        <ComVisible(False)>
        Public Function updatePersonalisedValues(
                            ByVal phoneNumber As String,
                            ByVal newValues() As String,
                            ByVal messageId As String) As Boolean Implements ISMSComposer.updatePersonalisedValues
            ' Unlike the other update overloads, this one checks the number's format with
            ' PhoneUtil first. An invalid number is rejected before any lookup.
            If (String.IsNullOrEmpty(phoneNumber) OrElse
                    Not PhoneUtil.isValidPhoneNumber(phoneNumber)) Then
                Throw New Exception("Invalid phone number for updating personalised values.")
            End If
            If (String.IsNullOrEmpty(messageId)) Then Throw New Exception("Invalid message identifier for updating personalised values.")
            ' The new message id must not be in use yet. This guard is what keeps message ids
            ' unique within the composer.
            If (messageIdExists(messageId)) Then Throw New Exception(String.Format("Message identifier '{0}' already exists.", messageId))

            Dim fmtPhn As String = formatPhoneNumber(phoneNumber)(0)
            ' The number is checked in its formatted form, because that is the form
            ' replacePersonalisedValues works on.
            If (Not formattedDestinationExists(fmtPhn)) Then
                Throw New Exception(String.Format("Phone number '{0}' does not exist for updating personalised values.", phoneNumber))
            End If
            Return replacePersonalisedValues(fmtPhn, newValues, messageId)
        End Function

        ''' <summary>
        ''' Updates the personalised values of a personalised destination.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The desintation phone number whose personalised values 
        ''' are to be replaced.</param>
        ''' <param name="newValues">The new personalised values.</param>
        ''' <param name="prevValues">The previous personalised values to be replaced, as a string array. 
        ''' If a null value is specified then all values of <paramref name="phoneNumber" /> are 
        ''' replaced with <paramref name="newValues" />.</param>
        ''' 
        ''' <returns>True if successful; otherwise False is returned.</returns>
        ''' 
        ''' <remarks>This method can raise an exception in the case where:<br />
        ''' 1. Null or invalid phone number is specified. <br />
        ''' 2. Phone number does not exist in the destinations list for this instance. <br />
        ''' 3. Message is not personalised. <br />
        ''' 4. Personalised values is not set or invalid for the phone number.<br />
        ''' 5. Previous personalised values <paramref name="prevValues" /> is not null and cannot be replaced.</remarks>
        <ComVisible(True)>
        Public Function updatePersonalisedValuesEx(
                            ByVal phoneNumber As String,
                            ByVal newValues() As String,
                            Optional ByVal prevValues As Object = Nothing) As Boolean Implements ISMSComposer.updatePersonalisedValuesEx
            If (prevValues IsNot Nothing) Then
                ' The Object parameter lets script callers leave the previous values out. When
                ' given, it must convert to a string array.
                Dim prev() As String = prevValues
                If (prev) Is Nothing Then Throw New Exception("Invalid reference to previous values for updating personalised message values.")
                Return updatePersonalisedValues(phoneNumber, newValues, prev)
            End If
            Return updatePersonalisedValues(phoneNumber, newValues)
        End Function

        ''' <summary>
        ''' Updates the personalised values of a personalised destination phone number using a 
        ''' specified new unique message identifier.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The desintation phone number whose personalised values 
        ''' are to be replaced.</param>
        ''' <param name="newValues">The new personalised values.</param>
        ''' <param name="newMessageId">The new unique message identifier to 
        ''' be used when replacing the values.</param>
        ''' 
        ''' <returns>True if successful; otherwise False is returned.</returns>
        ''' 
        ''' <remarks>This method can raise an exception in the case where:<br />
        ''' 1. Null or invalid phone number is specified. <br />
        ''' 2. Phone number does not exist in the destinations list for this instance. <br />
        ''' 3. Message is not personalised. <br />
        ''' 4. Personalised values is not set or invalid for the phone number.<br />
        ''' 5. Null Or invalid message id.<br />
        ''' 6. Existing message id specified.</remarks>
        <ComVisible(True)>
        Public Function updatePersonalisedValuesExWithId(
                            ByVal phoneNumber As String,
                            ByVal newValues() As String,
                            ByVal newMessageId As String) As Boolean Implements ISMSComposer.updatePersonalisedValuesExWithId
            ' The new id must be unused. The number's value sets are replaced by one set under
            ' that id.
            Return updatePersonalisedValues(phoneNumber, newValues, newMessageId)
        End Function

        ''' <summary>
        ''' Replaces the personalised values of a personalised destination.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The desintation phone number whose personalised values 
        ''' are to be replaced.</param>
        ''' <param name="newValues">The new personalised values.</param>
        ''' <param name="messageId">The new unique message identifier to be used 
        ''' for replacing the values.</param>
        ''' 
        ''' <returns>True if successful.</returns>
        ''' 
        ''' <remarks>This method can raise an exception in the case where:<br />
        ''' 1. Null or invalid phone number is specified. <br />
        ''' 2. Phone number does not exist in the destinations list for this instance. <br />
        ''' 3. Message is not personalised. <br />
        ''' 4. Personalised values is not set or invalid for the phone number.</remarks>
        Private Function replacePersonalisedValues(
                            ByVal phoneNumber As String,
                            ByVal newValues() As String,
                            ByVal messageId As String) As Boolean
            If (Not isPersonalised()) Then
                Throw New Exception("Message has not been personalised for updating values.")
            End If
            ' Passing Nothing for the previous values checks only the new ones.
            validatePersonalisedValuesForUpdate(phoneNumber, newValues, Nothing)
            Dim fmtPhn As String = formatPhoneNumber(phoneNumber)(0)
            Dim cntryCode As String = getDestinationCountryCode(fmtPhn)
            Dim cdList As List(Of ComposerDestination) = getComposerDestinations(fmtPhn)
            ' Every value set of the number is removed, and a single set takes their place. After
            ' this call the number has exactly one set, whatever it held before.
            Me.removeDestinationsList(fmtPhn, cdList)

            ' The replacement is always written as a new add, even if the removed sets were
            ' scheduled.
            Dim dstMode As DestinationMode = DestinationMode.DM_ADD
            Dim pr As New PersonalisedValues(newValues)
            ' When messageId is Nothing, it is passed through as Nothing to
            ' createComposerDestination.
            Dim cdst As ComposerDestination = createComposerDestination(
                        fmtPhn, messageId, dstMode, pr)
            addDestination(cdst, cntryCode)
            Return True
        End Function

        ''' <summary>
        ''' Validates personalised values for a personalised destination.
        ''' </summary>
        ''' 
        ''' <param name="phoneNumber">The desintation phone number.</param>
        ''' <param name="newValues">The personalised values to be validated. 
        ''' If this value is null then an exception is raised.</param>
        ''' <param name="preValues">The previous personalised values to be validated. 
        ''' If a null value is specified then these values are not validated.</param>
        ''' 
        ''' <remarks>This method can raise an exception in the case where:<br />
        ''' 1. Null or invalid phone number is specified. <br />
        ''' 2. Phone number does not exist in the destinations list for this instance. <br />
        ''' 3. Message is not personalised. <br />
        ''' 4. Null or invalid personalised values <paramref name="newValues" />.<br />
        ''' 5. Previous personalised values <paramref name="preValues" /> is not null and invalid for replacement validation.</remarks>
        Private Sub validatePersonalisedValuesForUpdate(
                            ByVal phoneNumber As String,
                            ByVal newValues() As String,
                            ByVal preValues() As String)
            ' These checks decide which error a caller sees first: number, then mode, then
            ' existence, then values.
            If (String.IsNullOrEmpty(phoneNumber)) Then Throw New Exception("Invalid phone number for updating personalised message values.")
            If (Not isPersonalised()) Then Throw New Exception("The message has not been personalised for updating values.")
            If (Not destinationExists(phoneNumber)) Then
                Throw New Exception(String.Format("Phone number '{0}' does not exist in the destinations list.", phoneNumber))
            End If

            assertPersonalisedValues(phoneNumber, True, newValues)
            ' Previous values, when given, must have the same shape as the new ones. Both are
            ' measured against the current message's variables.
            If (preValues IsNot Nothing) Then assertPersonalisedValues(phoneNumber, True, preValues)
        End Sub
#End Region

    End Class

End Namespace
