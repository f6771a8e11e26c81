' Builds the text bodies of outgoing notification requests (SMS, voice, destination lists,
' delivery queries, and loading or updating scheduled messages) from composer objects. An abstract
' base stores authentication values, holds shared validation and date formatting, and picks a
' concrete writer from the request content type. A key/value layer turns composer properties,
' schedule, delivery callback and destinations into an ordered series of pairs, and hands the
' serialising of each pair to a subclass. One subclass writes each pair as a multipart/form-data
' part under a random boundary fixed per instance. The other joins URL-encoded pairs with
' ampersands.
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Utils
Imports System.Text
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Collections
Imports Fenvirel.Notify.Store
Imports System.Web
Imports Fenvirel.Notify.Build.Parse
Imports System.IO

Namespace Build.Writer
#Region "IDataWriter Interface"
#End Region

#Region "DataWriter Class"
    ''' <summary>
    ''' Abstract root of the request writers. Authentication values arrive only through the public
    ''' setters, and every body-building function is left to subclasses.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public MustInherit Class DataWriter
        Implements IDataWriter

#Region "Private / Protected - Shared Fields and Constants"
        Private Shared AUTH_FACTOR_SEPARATOR As String = "__::"
#End Region

#Region "Private / Protected - Instance Fields and Constants"
        ''' <summary>
        ''' These stay at their defaults until the matching setter runs. The string setters refuse
        ''' Nothing and empty values, so a stored login, password or key is never blank.
        ''' assertAuthData checks that the values the chosen model needs are present.
        ''' </summary>
        Protected _authModel As AuthModel
        Protected _authApiKey As String
        Protected _authLogin As String
        Protected _authPassword As String
        Protected _authLoadAPS As Boolean
#End Region

#Region "Private / Protected - Private Shared Methods"
#End Region

#Region "Private / Protected - Private Instance Methods"
#End Region

#Region "Private / Protected - Protected Shared Methods"
#End Region

#Region "Private / Protected - Protected Instance Methods"
        ''' <summary>
        ''' The store is typed Object so each writer family can pass its own accumulator. The
        ''' key/value writers require a StringBuilder and throw for anything else.
        ''' </summary>
        Protected MustOverride Sub writeCommonPropertiesData(mc As MessageComposer, store As Object)

        Protected MustOverride Sub writeDestinations(mc As Composer, store As Object)

        ''' <summary>
        ''' Receives the two parts of a composer's schedule, the date and the UTC offset string, and
        ''' writes them into the store.
        ''' </summary>
        Protected MustOverride Sub writeScheduleInfo(dateTime As Date, utcOffset As String, store As Object)

        ''' <summary>
        ''' Receives the delivery callback URL and the content type the callback should accept, and
        ''' writes them into the store.
        ''' </summary>
        Protected MustOverride Sub writeCallbackInfo(url As String, contentType As ContentType, store As Object)
#End Region

#Region "Internals"
        ''' <summary>
        ''' Plain and gzip XML share the XML writer, and plain and gzip URL-encoded share the
        ''' URL-encoded writer. The writer is not told which variant was chosen, so it produces the
        ''' same text for both. Every other value, JSON included, throws.
        ''' </summary>
        Friend Shared Function create(contentType As ContentType) As DataWriter
            If contentType = ContentType.XML OrElse contentType = ContentType.GZBIN_XML Then
                Return New XmlDataWriter
            ElseIf contentType = ContentType.WWW_URL_ENCODED OrElse contentType = ContentType.GZBIN_WWW_URL_ENCODED Then
                Return New UrlEncodedDataWriter
            ElseIf contentType = ContentType.MULTIPART_FORM_DATA Then
                Return New MultiPartDataWriter
            Else
                Throw New Exception("Invalid or unsupported content type for initialising request data writer.")
            End If
        End Function
#End Region

#Region "Publics"
        ''' <summary>
        ''' Enum.IsDefined rejects integers cast to AuthModel that match no named member. For
        ''' example, CType(99, AuthModel) throws here unless 99 is a defined value.
        ''' </summary>
        Public Sub setAuthModel(model As AuthModel) Implements IDataWriter.setAuthModel
            If [Enum].IsDefined(GetType(AuthModel), model) = False Then
                Throw New Exception("Invalid authentication model specifier.")
            End If
            _authModel = model
        End Sub

        ''' <summary>
        ''' The key is stored as given, with no trimming or format check beyond refusing Nothing and
        ''' empty strings.
        ''' </summary>
        Public Sub setAuthApiKey(key As String) Implements IDataWriter.setAuthApiKey
            If String.IsNullOrEmpty(key) Then
                Throw New Exception("Invalid API key for building authentication data.")
            End If
            _authApiKey = key
        End Sub

        Public Sub setAuthLogin(login As String) Implements IDataWriter.setAuthLogin
            If String.IsNullOrEmpty(login) Then
                Throw New Exception("Invalid login for building authentication data.")
            End If
            _authLogin = login
        End Sub

        Public Sub setAuthPassword(psswd As String) Implements IDataWriter.setAuthPassword
            If String.IsNullOrEmpty(psswd) Then
                Throw New Exception("Invalid password for building authentication data.")
            End If
            _authPassword = psswd
        End Sub

        ''' <summary>
        ''' No validation is done. The flag is only stored for subclasses to read.
        ''' </summary>
        Public Sub setAPSLoad(load As Boolean) Implements IDataWriter.setAPSLoad
            _authLoadAPS = load
        End Sub

        ''' <summary>
        ''' Every body builder is left abstract here. Each returns the finished body as a string,
        ''' and writeRequestData turns such a string into bytes on a stream.
        ''' </summary>
        Public MustOverride Function getSMSRequestData(sc As SMSComposer) As String Implements IDataWriter.getSMSRequestData

        Public MustOverride Function getVoiceRequestData(vc As VoiceComposer) As String Implements IDataWriter.getVoiceRequestData

        Public MustOverride Function getUSSDRequestData(uc As USSDComposer) As String Implements IDataWriter.getUSSDRequestData

        Public MustOverride Function getDestinationsDeliveryRequestData(messageIds As List(Of String)) As String Implements IDataWriter.getDestinationsDeliveryRequestData

        Public MustOverride Function getDestinationsData(mc As Composer) As String Implements IDataWriter.getDestinationsData

        Public MustOverride Function getScheduledMessageUpdateRequestData(mc As Composer) As String Implements IDataWriter.getScheduledMessageUpdateRequestData

        Public MustOverride Function getScheduledMessagesLoadRequestData(ByVal data As Dictionary(Of String, Object)) As String Implements IDataWriter.getScheduledMessagesLoadRequestData

#End Region

#Region "Protected"
        ''' <summary>
        ''' Throws unless the model is LOGIN_PSSWD or API_KEY. LOGIN_PSSWD then needs both login and
        ''' password, and API_KEY needs the key. A writer whose model was never set keeps the enum's
        ''' default value, so it fails here unless that default is one of these two members.
        ''' </summary>
        Protected Sub assertAuthData()
            If _authModel = AuthModel.LOGIN_PSSWD = False And _authModel <> AuthModel.API_KEY Then
                Throw New Exception("Authentication model has not been set for writing request.")
            End If
            If _authModel = AuthModel.LOGIN_PSSWD Then
                If String.IsNullOrEmpty(_authLogin) Then
                    Throw New Exception("Account log has not been set for writing request.")
                End If
                If String.IsNullOrEmpty(_authPassword) Then
                    Throw New Exception("Account password has not been set for writing request.")
                End If
            Else
                If String.IsNullOrEmpty(_authApiKey) Then
                    Throw New Exception("API key has not been set for writing request.")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only the offset is checked and the date is accepted as given. A Nothing or empty offset
        ''' throws at once, so any offset that reaches the caller is non-empty and has passed
        ''' MessageUtil.isValidTimeZoneUTCOffset.
        ''' </summary>
        Protected Sub validateScheduleInfo(scheduleDateTime As Date, utcOffset As String)
            If String.IsNullOrEmpty(utcOffset) Then
                Throw New Exception("Invalid time zone UTC offset specifier.")
            End If
            If utcOffset IsNot Nothing Then
                If MessageUtil.isValidTimeZoneUTCOffset(utcOffset) = False Then
                    Throw New Exception("Invalid time zone UTC offset specifier.")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only emptiness of the URL is checked, not its form. The accepted type must be exactly
        ''' XML or JSON, so the gzip, URL-encoded and multipart types all throw.
        ''' </summary>
        Protected Sub validateDeliveryNotificationInfo(url As String, accept As ContentType)
            If String.IsNullOrEmpty(url) Then
                Throw New Exception("Invalid URL for message delivery notifications.")
            End If
            If accept <> ContentType.XML And accept <> ContentType.JSON Then
                Throw New Exception("Unsupported content type for message delivery notifications.")
            End If
        End Sub

        ''' <summary>
        ''' Only the presence of each key is checked. Values may still be Nothing, and
        ''' getScheduledMessagesLoadRequestData skips the ones that are. Checking every key up front
        ''' lets the later indexer lookups run without KeyNotFoundException.
        ''' </summary>
        Protected Sub validateScheduledMessagesLoadData(ByVal data As Dictionary(Of String, Object))
            If data Is Nothing OrElse data.Count = 0 Then
                Throw New Exception("Invalid object for writing scheduled messages request data.")
            End If
            If data.ContainsKey("category") = False Then
                Throw New Exception("Message category parameter has not been set for writing scheduled messages request data.")
            End If
            If data.ContainsKey("dateFrom") = False Then
                Throw New Exception("Date 'From' parameter has not been set for writing scheduled messages request data.")
            End If
            If data.ContainsKey("dateTo") = False Then
                Throw New Exception("Date 'To' parameter has not been set for writing scheduled messages request data.")
            End If
            If data.ContainsKey("offset") = False Then
                Throw New Exception("Time zone UTC offset parameter has not been set for writing scheduled messages request data.")
            End If
            If data.ContainsKey("batch") = False Then
                Throw New Exception("Message batch identifier has not been set.")
            End If
        End Sub

        ''' <summary>
        ''' Schedule dates and date-range bounds share MessageUtil's format string, so every date in
        ''' a body is written the same way.
        ''' </summary>
        Protected Function dateTimeToStr(dt As Date) As String
            Return dt.ToString(MessageUtil.getDateTimeFormatString())
        End Function

        ''' <summary>
        ''' The body is encoded as UTF-8. Encoding.GetBytes emits no byte-order mark, so the stream
        ''' receives only the body bytes. Flush pushes them through, but the stream is left open for
        ''' the caller, who owns it.
        ''' </summary>
        Protected Sub writeRequestData(strData As String, os As Stream)
            'Write the request parameters to the output stream...
            Dim buffer As Byte() = Encoding.UTF8.GetBytes(strData)
            os.Write(buffer, 0, buffer.Length)
            os.Flush()
        End Sub

#End Region

#Region "Infrastructure"
        ''' <summary>
        ''' Protected, so instances come only from subclasses, normally through create.
        ''' </summary>
        Protected Sub New()
            ' Initialization
        End Sub
#End Region

#Region "Shared Constructors and De-Constructors"
#End Region
    End Class
#End Region

#Region "KeyValueDataWriter Class"
    ''' <summary>
    ''' Serialises composers as an ordered run of key/value pairs. Each helper calls
    ''' appendKeyValueData once per pair, so pairs appear in the body in call order. Subclasses
    ''' decide only how a single pair is framed and encoded.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public MustInherit Class KeyValueDataWriter
        Inherits DataWriter

        ''' <summary>
        ''' Joins the values of one destination. For example, exported values "Ann" and "5" become
        ''' "Ann__@5".
        ''' </summary>
        Private Shared ReadOnly PSND_VALUES_UNIT_SEP As String = "__@"
        ''' <summary>
        ''' Joins the value groups of different destinations in scheduled-update bodies. In send
        ''' bodies, writeDestinations joins groups with the comma instead.
        ''' </summary>
        Private Shared ReadOnly PSND_VALUES_GRP_SEP As String = "__#"
        ''' <summary>
        ''' Joins recipients, message ids, and the value groups in send bodies.
        ''' </summary>
        Private Shared ReadOnly DESTINATIONS_SEPARATOR As String = ","

#Region "Private / Protected - Shared Fields and Constants"
#End Region

#Region "Private / Protected - Instance Fields and Constants"
#End Region

#Region "Private / Protected - Shared Constructors and De-Constructors"
#End Region

#Region "Private / Protected - Private Shared Methods"
#End Region

#Region "Private / Protected - Private Instance Methods"
        Private Sub writeUSSDData(tmc As SMSComposer, sb As StringBuilder)

        End Sub

        ''' <summary>
        ''' The SMS type is written as the numeric value of its enum, not its name.
        ''' "personalise=false" is written only when the message has variables and personalisation
        ''' is off. In every other case the key is left out.
        ''' </summary>
        Private Sub writeTextProperties(tmc As SMSComposer, sb As StringBuilder)
            appendKeyValueData(sb, "text", tmc.getMessage())
            appendKeyValueData(sb, "type", Convert.ToInt32(tmc.getSMSType()).ToString())
            appendKeyValueData(sb, "sender", tmc.getSender())
            If tmc.getMessageVariablesCount() > 0 AndAlso tmc.isPersonalised() = False Then
                appendKeyValueData(sb, "personalise", "false")
            End If
        End Sub

        ''' <summary>
        ''' Both keys are optional and are skipped when empty, so a voice body may contain only
        ''' destinations and common properties.
        ''' </summary>
        Private Sub writeVoiceProperties(vmc As VoiceComposer, sb As StringBuilder)
            Dim sender As String = vmc.getSender()
            Dim templateUid As String = vmc.getTemplateReference()
            If String.IsNullOrEmpty(sender) = False Then
                appendKeyValueData(sb, "sender", sender)
            End If
            If String.IsNullOrEmpty(templateUid) = False Then
                appendKeyValueData(sb, "template", templateUid)
            End If
        End Sub

        ''' <summary>
        ''' Whether to add a separator depends on whether the accumulated string is empty. Leading
        ''' empty values therefore add none: exported values "" and "x" give "x", while "x" and ""
        ''' give "x__@".
        ''' </summary>
        Private Function getPersonalisedValuesStr(pv As PersonalisedValues) As String
            Dim str As String = String.Empty
            Dim values As String() = pv.export()
            For Each value As String In values
                If str <> String.Empty Then str += PSND_VALUES_UNIT_SEP
                str += value
            Next
            Return str
        End Function

#End Region

#Region "Private / Protected - Protected Shared Methods"
#End Region

#Region "Private / Protected - Protected Instance Methods"
        ''' <summary>
        ''' The order is voice properties, then schedule and callback, then destinations. The
        ''' multipart writer appends its closing boundary after this, so all pairs must come before
        ''' it.
        ''' </summary>
        Protected Sub writeVoiceMessageData(vmc As VoiceComposer, sb As StringBuilder)
            writeVoiceProperties(vmc, sb)
            writeCommonPropertiesData(vmc, sb)
            writeDestinations(vmc, sb)
        End Sub

        ''' <summary>
        ''' getScheduleInfo is read as date at index 0 and offset at index 1. getDeliveryCallback is
        ''' read as URL at index 0 and content type at index 1. Schedule pairs are always written
        ''' before callback pairs.
        ''' </summary>
        Protected Overrides Sub writeCommonPropertiesData(mc As MessageComposer, store As Object)
            If mc Is Nothing Then
                Throw New Exception("Invalid reference to message object for writing common message properties data.")
            End If
            If store Is Nothing Then
                Throw New Exception("Invalid reference to storage object for writing common message properties data.")
            End If
            If TypeOf store Is StringBuilder = False Then
                Throw New Exception("Invalid reference to storage object for writing common message properties data.")
            End If

            Dim sb As StringBuilder = store

            If TypeOf mc Is MessageComposer AndAlso mc.schedule() Then
                Dim scheduleInfo As Object() = mc.getScheduleInfo()
                writeScheduleInfo(scheduleInfo(0), scheduleInfo(1), sb)
            End If

            If mc.notifyDeliveries() Then
                Dim callback_info As Object() = mc.getDeliveryCallback()
                writeCallbackInfo(callback_info(0), callback_info(1), sb)
            End If
        End Sub

        ''' <summary>
        ''' Validation runs before anything is appended, so a bad offset throws without leaving a
        ''' half-written schedule pair in the builder.
        ''' </summary>
        Protected Overrides Sub writeScheduleInfo(dateAndTime As Date, utcOffset As String, store As Object)
            validateScheduleInfo(dateAndTime, utcOffset)

            Dim sb As StringBuilder = store

            appendKeyValueData(sb, "schedule", dateTimeToStr(dateAndTime))
            If String.IsNullOrEmpty(utcOffset) = False Then
                appendKeyValueData(sb, "offset", utcOffset)
            End If
        End Sub

        ''' <summary>
        ''' The content type is written through RequestUtil's label rather than as its enum value.
        ''' </summary>
        Protected Overrides Sub writeCallbackInfo(url As String, contentType As ContentType, store As Object)
            validateDeliveryNotificationInfo(url, contentType)

            Dim sb As StringBuilder = store

            appendKeyValueData(sb, "callback_url", url)
            appendKeyValueData(sb, "callback_accept", RequestUtil.getDataContentTypeLabel(contentType))
        End Sub

        ''' <summary>
        ''' Builds "to" as comma-joined recipients, where each is "messageId@number" when the
        ''' destination has a message id and the bare number otherwise. For example, number 111 with
        ''' id m1 and values ["Ann"], followed by number 222 with neither, gives to=m1@111,222 and
        ''' values=Ann. A destination without values adds nothing to "values", so positions there
        ''' line up with "to" only when every destination carries values.
        ''' </summary>
        Protected Overrides Sub writeDestinations(mc As Composer, store As Object)
            If mc Is Nothing Then
                Throw New Exception("Invalid reference to message object for writing destinations data.")
            End If

            Dim sb As StringBuilder = store
            Dim destList As ComposerDestinationsList = mc.getDestinations()

            ' An empty destination list throws, so every send body built here has a "to" pair.
            If destList.getCount = 0 Then
                Throw New Exception("There are no message destinations for writing.")
            End If

            Dim valueStr As String = String.Empty
            Dim destinations As String = String.Empty

            For Each dest As ComposerDestination In destList
                Dim msisdn As String = dest.getPhoneNumber()

                '--------------------------------------------------------------
                'NOTE: Seems to have less effect in multipart/form-data format
                '--------------------------------------------------------------
                If TypeOf mc Is MessageComposer Then
                    ' Runs for every number of a MessageComposer before the number is added to the
                    ' body.
                    CType(mc, MessageComposer).validateDestinationSenderName(msisdn)
                End If
                'Since we give the opportunity to add destinations individually
                'with or without personalised values, let's handle that here...
                Dim messageId As String = dest.getMessageId()
                Dim data As Object = dest.getData()
                Dim recipient As String = msisdn
                If String.IsNullOrEmpty(messageId) = False Then
                    recipient = String.Format("{0}@{1}", messageId, msisdn)
                End If
                If data IsNot Nothing And TypeOf data Is PersonalisedValues Then
                    'Build up personalised values
                    Dim pVals As String = getPersonalisedValuesStr(CType(data, PersonalisedValues))
                    If valueStr <> String.Empty Then
                        valueStr += DESTINATIONS_SEPARATOR
                    End If
                    valueStr += pVals
                End If
                If destinations <> String.Empty Then
                    destinations += DESTINATIONS_SEPARATOR
                End If
                destinations += recipient
            Next
            appendKeyValueData(sb, "to", destinations)
            If String.IsNullOrEmpty(valueStr) = False Then
                appendKeyValueData(sb, "values", valueStr)
            End If
        End Sub
#End Region

#Region "Publics"
        ''' <summary>
        ''' The key/value writers produce no USSD body and return an empty string rather than
        ''' throwing.
        ''' </summary>
        Public Overrides Function getUSSDRequestData(uc As USSDComposer) As String
            Return String.Empty
        End Function

        ''' <summary>
        ''' The result holds only the "to" and optional "values" pairs. In the multipart writer no
        ''' closing boundary is appended here.
        ''' </summary>
        Public Overrides Function getDestinationsData(mc As Composer) As String
            If mc Is Nothing Then
                Throw New Exception("Invalid reference to message object for writing destinations data.")
            End If
            Dim sb As New StringBuilder
            writeDestinations(mc, sb)
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Ids are joined with commas in list order into a single "to" pair. For example,
        ''' ["a","b","c"] gives to=a,b,c.
        ''' </summary>
        Public Overrides Function getDestinationsDeliveryRequestData(messageIds As List(Of String)) As String
            If messageIds Is Nothing OrElse messageIds.Count = 0 Then
                Throw New Exception("Invalid or no message identifiers for writing destinations delivery request data.")
            End If

            Dim sb As New StringBuilder
            Dim msgIds As String = String.Empty

            For Each msgId As String In messageIds
                If String.IsNullOrEmpty(msgIds) = False Then
                    msgIds += ","
                End If
                msgIds += msgId
            Next

            appendKeyValueData(sb, "to", msgIds)
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Pairs are written as text properties, then schedule and callback, then destinations. In
        ''' the multipart writer no closing boundary is appended here.
        ''' </summary>
        Public Overrides Function getSMSRequestData(sc As SMSComposer) As String
            Dim sb As New StringBuilder
            writeTextProperties(sc, sb)
            writeCommonPropertiesData(sc, sb)
            writeDestinations(sc, sb)
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The category is written as the integer value of MessageCategory. DirectCast needs exact
        ''' runtime types (a boxed MessageCategory, Date values and a String), or it throws
        ''' InvalidCastException. The batch key is required by validation but is not written to the
        ''' body.
        ''' </summary>
        Public Overrides Function getScheduledMessagesLoadRequestData(ByVal data As Dictionary(Of String, Object)) As String
            validateScheduledMessagesLoadData(data)

            Dim sb As New StringBuilder

            If data.ContainsKey("category") Then
                Dim v As Object = data.Item("category")
                If v IsNot Nothing Then
                    Dim cat As Integer = Convert.ToInt32(DirectCast(v, MessageCategory))
                    appendKeyValueData(sb, "category", cat.ToString())
                End If
            End If
            ' "from" and "to" are written only when both dates are present, and "offset" is
            ' written only inside this branch. A Nothing date drops all three pairs.
            If data.Item("dateFrom") IsNot Nothing And data("dateTo") IsNot Nothing Then
                Dim fromDate As Date = DirectCast(data("dateFrom"), Date)
                Dim toDate As Date = DirectCast(data.Item("dateTo"), Date)
                appendKeyValueData(sb, "from", dateTimeToStr(fromDate))
                appendKeyValueData(sb, "to", dateTimeToStr(toDate))
                Dim utcOffset As String = Nothing
                If data("offset") IsNot Nothing Then
                    utcOffset = DirectCast(data.Item("offset"), String)
                    appendKeyValueData(sb, "offset", utcOffset)
                End If
            End If
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' SMS and USSD categories get text properties, and every other category gets voice
        ''' properties. mc is narrowed at run time to SMSComposer or VoiceComposer, so the object
        ''' must be of the type its category implies. No schedule or callback pairs are written, and
        ''' destination pairs appear only when the composer has destinations.
        ''' </summary>
        Public Overrides Function getScheduledMessageUpdateRequestData(mc As Composer) As String
            If mc Is Nothing Then
                Throw New Exception("Invalid object reference for writing scheduled message update data.")
            End If
            Dim sb As New StringBuilder
            Dim cat As MessageCategory = mc.getCategory()

            Select Case cat
                Case MessageCategory.SMS, MessageCategory.USSD
                    writeTextProperties(mc, sb)
                Case Else
                    writeVoiceProperties(mc, sb)
            End Select

            If mc.getDestinationsCount() > 0 Then
                writeScheduledMessageDestinations(mc, sb)
            End If
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Sorts destinations by write mode into add, update and delete groups, and skips undefined
        ''' ones. Each destination's composer is cast to MessageComposer with no type check, so mc
        ''' must be one. Added recipients are written "number@messageId" when an id exists, updated
        ''' ones always "messageId@number", and deletions by message id alone. A delete without an
        ''' id is dropped.
        ''' </summary>
        Private Sub writeScheduledMessageDestinations(mc As Composer, sb As StringBuilder)
            Dim destList As ComposerDestinationsList = mc.getDestinations()

            If Not (destList Is Nothing Or destList.getCount = 0) Then
                Dim destinations As String = String.Empty
                Dim addDestinations As String = String.Empty
                Dim addValues As String = String.Empty
                Dim updateDestinations As String = String.Empty
                Dim updateValues As String = String.Empty

                For Each dest As ComposerDestination In destList
                    Dim writeMode As DestinationMode = dest.getWriteMode()

                    If writeMode = DestinationMode.DM_UNDEFINED Then
                        Continue For
                    End If
                    Dim msisdn As String = dest.getPhoneNumber()

                    '--------------------------------------------------------------
                    'NOTE: Seems to have less effect in multipart/form-data format
                    '--------------------------------------------------------------
                    CType(mc, MessageComposer).validateDestinationSenderName(msisdn)

                    'Get destination message identifier...
                    Dim messageId As String = dest.getMessageId()
                    'Get destination personalised values...
                    Dim data As Object = dest.getData()

                    ' Example: an add of 111 with values ["A","B"], an add of 222 with ["C"], an
                    ' update of 333 with id u1, and a delete with id d1 give to-add=111,222,
                    ' values-add=A__@B__#C, to-update=u1@333 and to-delete=d1.
                    Select Case writeMode
                        Case DestinationMode.DM_ADD
                            'Handle ADD mode...
                            Dim recipient As String = msisdn
                            If String.IsNullOrEmpty(messageId) = False Then
                                recipient = recipient + "@" + messageId
                            End If
                            If addDestinations <> String.Empty Then
                                addDestinations += DESTINATIONS_SEPARATOR
                            End If
                            addDestinations += recipient
                            If data Is Nothing = False AndAlso TypeOf data Is PersonalisedValues Then
                                'Build up personalised values
                                Dim pVals As String = getPersonalisedValuesStr(CType(data, PersonalisedValues))
                                If addValues <> String.Empty Then
                                    addValues += PSND_VALUES_GRP_SEP
                                End If
                                addValues += pVals
                            End If
                        Case DestinationMode.DM_UPDATE
                            'Handle UPDATE mode...
                            If updateDestinations <> String.Empty Then
                                updateDestinations += DESTINATIONS_SEPARATOR
                            End If
                            updateDestinations += String.Format("{0}@{1}", messageId, msisdn)
                            If data Is Nothing = False AndAlso TypeOf data Is PersonalisedValues Then
                                Dim pVals As String = getPersonalisedValuesStr(CType(data, PersonalisedValues))
                                If updateValues <> String.Empty Then
                                    updateValues += PSND_VALUES_GRP_SEP
                                End If
                                updateValues += pVals
                            End If
                        Case DestinationMode.DM_DELETE
                            'Handle DELETE mode...
                            If String.IsNullOrEmpty(messageId) = False Then
                                If destinations <> String.Empty Then
                                    destinations += DESTINATIONS_SEPARATOR
                                End If
                                destinations += messageId
                            End If
                    End Select
                Next

                'Handle addition of destinations and personalised values...
                If String.IsNullOrEmpty(addDestinations) = False Then
                    ' The keys are written in a fixed order: to-add, values-add, to-update,
                    ' values-update, to-delete. A values key appears only after its matching
                    ' destinations key, and only when at least one destination in that group had
                    ' values.
                    appendKeyValueData(sb, "to-add", addDestinations)
                    If String.IsNullOrEmpty(addValues) = False Then
                        appendKeyValueData(sb, "values-add", addValues)
                    End If
                End If

                'Handle update of destinations and personalised values...
                If String.IsNullOrEmpty(updateDestinations) = False Then
                    appendKeyValueData(sb, "to-update", updateDestinations)
                    If String.IsNullOrEmpty(updateValues) = False Then
                        appendKeyValueData(sb, "values-update", updateValues)
                    End If
                End If

                'Handle deletion of destinations...
                If String.IsNullOrEmpty(destinations) = False Then
                    appendKeyValueData(sb, "to-delete", destinations)
                End If
            End If
        End Sub
#End Region

#Region "Infrastructure"
        Protected Sub New()
            ' Initialization
        End Sub

        ''' <summary>
        ''' Each call adds exactly one pair. The subclass chooses the framing and decides whether
        ''' the value is encoded.
        ''' </summary>
        Protected MustOverride Sub appendKeyValueData(sb As StringBuilder, key As String, value As String)
#End Region

#Region "Shared Constructors and De-Constructors"
#End Region
    End Class
#End Region

#Region "MultiPartDataWriter Class"
    ''' <summary>
    ''' Frames each pair as a multipart/form-data part, using a boundary generated once when the
    ''' writer is constructed.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public NotInheritable Class MultiPartDataWriter
        Inherits KeyValueDataWriter

#Region "Private / Protected - Shared Fields and Constants"
#End Region

#Region "Private / Protected - Instance Fields and Constants"
        ''' <summary>
        ''' The boundary is fixed for the writer's lifetime, so every part and the closing line of
        ''' one body use the same value. A multipart body can only be parsed with the same boundary
        ''' declared in its Content-Type header.
        ''' </summary>
        Private _boundary As String
#End Region

#Region "Private / Protected - Private Shared Methods"
#End Region

#Region "Private / Protected - Private Instance Methods"
        ''' <summary>
        ''' Each part is the boundary line, a Content-Disposition header naming the field, a blank
        ''' line, then the raw value and a line break. Values are not encoded here.
        ''' </summary>
        Protected Overrides Sub appendKeyValueData(sb As StringBuilder, key As String, value As String)
            sb.Append(String.Format("--{0}{1}", _boundary, vbCrLf))
            sb.Append(String.Format("Content-Disposition: form-data; name=""{0}""{1}{1}", key, vbCrLf))
            sb.Append(String.Format("{0}{1}", value, vbCrLf))
        End Sub
#End Region

#Region "Private / Protected - Protected Shared Methods"
#End Region

#Region "Private / Protected - Protected Instance Methods"
#End Region

#Region "Infrastructure"
        Friend Sub New()
            MyBase.New()
            ' Removing the hyphens leaves the GUID's 32 hex digits. Adding 24 leading dashes makes
            ' a 56-character boundary, and each part line starts with two more dashes.
            Dim guidText As String = Guid.NewGuid().ToString().Replace("-", "")
            _boundary = String.Format("{0}{1}", "------------------------", guidText)
        End Sub
#End Region

#Region "Shared Constructors and De-Constructors"
#End Region

#Region "Publics"
        ''' <summary>
        ''' Exposes the boundary within the assembly so it can be paired with the body this writer
        ''' produces.
        ''' </summary>
        Friend Function getDataBoundary() As String
            Return _boundary
        End Function

        ''' <summary>
        ''' Voice bodies are built by this writer. The URL-encoded writer returns an empty string
        ''' for them. The body ends with the closing boundary.
        ''' </summary>
        Public Overrides Function getVoiceRequestData(vc As VoiceComposer) As String
            Dim sb As New StringBuilder
            writeVoiceMessageData(vc, sb)
            ' The trailing "--" marks the final delimiter, which a part line lacks. Without it, a
            ' reader of the multipart body finds no end to the last part.
            sb.Append(String.Format("--{0}--{1}", _boundary, vbCrLf))
            Return sb.ToString()
        End Function
#End Region
    End Class
#End Region

#Region "UrlEncodedDataWriter Class"
    ''' <summary>
    ''' Joins pairs as key=value with ampersands in the application/x-www-form-urlencoded style.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public NotInheritable Class UrlEncodedDataWriter
        Inherits KeyValueDataWriter

#Region "Private / Protected - Shared Fields and Constants"
#End Region

#Region "Private / Protected - Instance Fields and Constants"
#End Region

#Region "Private / Protected - Shared Constructors and De-Constructors"
#End Region

#Region "Private / Protected - Private Shared Methods"
#End Region

#Region "Private / Protected - Private Instance Methods"
        ''' <summary>
        ''' An ampersand is added only when the builder already has content, so the first pair has
        ''' none. Only the value is encoded: for example, key "text" with value "Hi there&amp;x"
        ''' becomes text=Hi+there%26x. Keys are written as given.
        ''' </summary>
        Protected Overrides Sub appendKeyValueData(sb As StringBuilder, key As String, value As String)
            If sb.Length <> 0 Then
                sb.Append("&")
            End If
            sb.Append(String.Format("{0}={1}", key, HttpUtility.UrlEncode(value)))
        End Sub
#End Region

#Region "Private / Protected - Protected Shared Methods"
#End Region

#Region "Private / Protected - Protected Instance Methods"
#End Region

#Region "Infrastructure"
        Friend Sub New()
            MyBase.New()
        End Sub
#End Region

#Region "Shared Constructors and De-Constructors"
#End Region

#Region "Publics"
        Public Overrides Function getVoiceRequestData(vc As VoiceComposer) As String
            Return String.Empty 'NOT SUPPORTED
        End Function
#End Region
    End Class
#End Region
End Namespace
