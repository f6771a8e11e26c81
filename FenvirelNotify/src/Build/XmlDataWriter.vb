' Serialises notification requests (SMS, voice, destination lists, delivery queries and
' scheduled-message operations) into XML text wrapped in a fixed `<request>` envelope. Each public
' `get...RequestData` method opens a fragment-mode `XmlWriter` over a `MemoryStream`, writes its
' elements through the shared private helpers (properties, common schedule/notify data,
' destinations), flushes, decodes the bytes as UTF-8 and substitutes the result for the data
' placeholder in `_requestBody`. The matching `write...Request` methods build that same string and
' pass it to the base class's `writeDataRequestData` together with the output stream. Validation
' happens inside the helpers, so a bad composer or destination throws before any request text is
' returned.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Fenvirel.Notify.Collections
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Utils


Namespace Build
''' <summary>
''' Concrete XML implementation of `DataWriter`; every XML fragment it writes ends up between
''' `&lt;request&gt;` and `&lt;/request&gt;`.
''' </summary>
Public NotInheritable Class XmlDataWriter
    Inherits DataWriter

    ''' <summary>
    ''' Envelope text built once in the shared constructor; only the `{1}` argument is used, so the
    ''' result is `&lt;request&gt;__%dataPH%__&lt;/request&gt;`.
    ''' </summary>
    Private Shared ReadOnly __REQ_STR_TPL__ As String
    ''' <summary>
    ''' Marker string passed to the envelope format call as argument `{0}`.
    ''' </summary>
    Private Shared ReadOnly __AUTH_PLACEHOLDER__ As String
    ''' <summary>
    ''' Marker that every builder replaces with its serialised XML fragment.
    ''' </summary>
    Private Shared ReadOnly __DATA_PLACEHOLDER__ As String

    ''' <summary>
    ''' Per-instance copy of the envelope; `String.Replace` returns a new string, so this value is
    ''' never altered and every call starts from the same template.
    ''' </summary>
    Private _requestBody As String

    Sub New()
        _requestBody = __REQ_STR_TPL__
    End Sub

    ''' <summary>
    ''' The placeholders must be assigned before the template is formatted, because `String.Format`
    ''' reads their current values; reversing the order would embed empty text instead of the
    ''' marker.
    ''' </summary>
    Shared Sub New()
        __AUTH_PLACEHOLDER__ = "__%authPH%__"
        __DATA_PLACEHOLDER__ = "__%dataPH%__"
        __REQ_STR_TPL__ = String.Format("<request>{1}</request>", __AUTH_PLACEHOLDER__, __DATA_PLACEHOLDER__)
    End Sub

    ''' <summary>
    ''' Fragment conformance lets a builder emit several top-level elements (for example `reference`
    ''' followed by `destinations`) without a single root element or an XML declaration. The stream
    ''' stays owned by the caller, which reads and closes it.
    ''' </summary>
    Private Function createWriter(ByRef ms As MemoryStream) As XmlWriter
        If (ms Is Nothing) Then
            Throw New ArgumentNullException
        End If

        Dim settings As New XmlWriterSettings
        settings.ConformanceLevel = ConformanceLevel.Fragment

        Return XmlWriter.Create(ms, settings)
    End Function


    '*** CREATE USSD XML DATA *******************************************************************

    Public Overrides Function getUSSDRequestData(ByVal uc As USSDComposer) As String
        Return String.Empty
    End Function

    Public Overrides Sub writeUSSDRequest(ByVal uc As USSDComposer, ByVal os As Stream)
    End Sub

    Private Sub writeUSSDData(ByVal tmc As SMSComposer, ByVal writer As XmlWriter)
    End Sub


    '*** CREATE SMS XML DATA ********************************************************************

    Public Overrides Function getSMSRequestData(ByVal msgsList As List(Of SMSComposer)) As String
        ' A null or empty list is rejected up front, so the returned request always holds at least
        ' one `message` element.
        If (msgsList Is Nothing) Then
            Throw New Exception("Invalid reference to list for writing text message data.")
        End If

        If (msgsList.Count = 0) Then
            Throw New Exception("There are no text message composer data to be written.")
        End If

        Dim ms As New MemoryStream
        Dim writer As XmlWriter = Me.createWriter(ms)

        writer.WriteStartElement("messages")

        ' Each composer becomes `<message>` containing its properties first and its
        ' `<destinations>` block last; property order inside the element follows
        ' `writeSMSProperties`.
        For Each tmc As SMSComposer In msgsList
            writer.WriteStartElement("message")
            Me.writeSMSProperties(tmc, writer)
            Me.writeDestinations(tmc, writer)

            writer.WriteEndElement()
        Next

        writer.WriteEndElement()

        ' `XmlWriter` buffers its output, so without this flush `ToArray` could return a partial
        ' or empty fragment.
        writer.Flush()

        Dim data() As Byte = ms.ToArray
        ms.Close()

        ' For one SMS to one number the result looks like
        ' `<request><messages><message><category>sms</category><text>Hi</text><type>0</type><sender>X</sender><destinations><item><to>123</to></item></destinations></message></messages></request>`
        ' (the type number depends on the enum).
        Return _requestBody.Replace(__DATA_PLACEHOLDER__, Encoding.UTF8.GetString(data))
    End Function

    Public Overrides Sub writeSMSRequest(ByVal msgsList As List(Of SMSComposer), ByVal os As Stream)
        ' The request text is fully built, and any validation exception thrown, before the base
        ' writer touches the output stream.
        Dim reqData As String = Me.getSMSRequestData(msgsList)
        MyBase.writeDataRequestData(reqData, os)
    End Sub

    ''' <summary>
    ''' Writes `category`, `text`, `type` and `sender` in that fixed order, then the optional
    ''' `wapURL` and `isPsnd`, then the schedule/notify data.
    ''' </summary>
    Private Sub writeSMSProperties(ByVal tmc As SMSComposer, ByVal writer As XmlWriter)
        Dim message As String = tmc.getMessage
        Dim messageType As TextMessageType = tmc.getMessageType
        Dim category As MessageCategory = tmc.getCategory

        Dim msgCat As String = String.Empty
        ' Only `MC_SMS` maps to "sms"; every other category, not just `MC_USSD`, is written as
        ' "ussd".
        If (category = MessageCategory.MC_SMS) Then
            msgCat = "sms"
        Else
            msgCat = "ussd"
        End If

        writer.WriteElementString("category", msgCat)
        writer.WriteElementString("text", message)
        ' The message type goes out as its numeric enum value, not its name.
        writer.WriteElementString("type", Convert.ToInt32(messageType))
        writer.WriteElementString("sender", tmc.getSender)

        ' A WAP push message must carry a URL; a null or empty URL throws while the message
        ' element is still open, which abandons the whole request.
        If (messageType = TextMessageType.WAP_PUSH) Then
            Dim wapURL As String = tmc.getWapURL
            If (String.IsNullOrEmpty(wapURL)) Then
                Throw New Exception("URL for wap push message has not been set.")
            End If

            writer.WriteElementString("wapURL", wapURL)
        End If

        ' `isPsnd` is written only when the text contains message variables and the composer is
        ' not personalised, and then only with the value "false". Personalised messages, and
        ' messages without variables, omit the element.
        If (SMSComposer.getMessageVariablesCount(message) > 0) Then
            If Not (tmc.isPersonalised) Then
                writer.WriteElementString("isPsnd", "false")
            End If
        End If

        Me.writeCommonPropertiesData(tmc, writer)
    End Sub


    '*** CREATE VOICE XML DATA ******************************************************************

    Public Overrides Function getVoiceRequestData(ByVal msgsList As List(Of VoiceComposer)) As String
        ' Same null/empty checks and `messages`/`message` layout as the SMS builder, with voice
        ' properties instead of SMS properties.
        If (msgsList Is Nothing) Then
            Throw New Exception("Invalid reference to messages list for writing voice message data.")
        End If

        If (msgsList.Count = 0) Then
            Throw New Exception("There are no message objects for writing voice message data.")
        End If

        Dim ms As New MemoryStream
        Dim writer As XmlWriter = Me.createWriter(ms)

        writer.WriteStartElement("messages")

        For Each vmc As VoiceComposer In msgsList
            writer.WriteStartElement("message")
            Me.writeVoiceProperties(vmc, writer)
            Me.writeDestinations(vmc, writer)

            writer.WriteEndElement()
        Next

        writer.WriteEndElement()
        writer.Flush()

        Dim data() As Byte = ms.ToArray
        ms.Close()

        Return _requestBody.Replace(__DATA_PLACEHOLDER__, Encoding.UTF8.GetString(data))
    End Function

    Public Overrides Sub writeVoiceRequest(ByVal msgsList As List(Of VoiceComposer), ByVal os As Stream)
        Dim reqData As String = Me.getVoiceRequestData(msgsList)
        MyBase.writeDataRequestData(reqData, os)
    End Sub

    Private Sub writeVoiceProperties(ByVal vmc As VoiceComposer, ByVal writer As XmlWriter)
        ' Only voice messages that refer to a template are supported here; a composer marked as
        ' local audio throws before anything is written.
        If (vmc.isLocalAudio) Then
            Throw New Exception("Unsupported data writer for writing offline voice data.")
        End If

        Dim sender As String = vmc.getSender
        Dim templateRef As String = vmc.getTemplateReference

        ' At this point a template reference is mandatory, so a voice message without one throws.
        If ((Not vmc.isLocalAudio) AndAlso (String.IsNullOrEmpty(templateRef))) Then
            Throw New Exception("Template reference has not been set for writing voice message data.")
        End If

        ' Voice properties get their own inner `message` element, nested inside the one opened by
        ' the caller, holding the optional `sender`, the `template` and the common data.
        writer.WriteStartElement("message")

        If (Not String.IsNullOrEmpty(sender)) Then
            writer.WriteElementString("sender", sender)
        End If

        If Not (String.IsNullOrEmpty(templateRef)) Then
            writer.WriteElementString("template", templateRef)
        End If

        Me.writeCommonPropertiesData(vmc, writer)

        writer.WriteEndElement()
    End Sub


    '*** WRITE COMMON MESSAGE PROPERTIES ********************************************************

    Protected Overrides Sub writeCommonPropertiesData(ByVal mc As Composer, _
                                                 ByVal store As Object)
        ' `store` is typed `Object` to satisfy the base signature, so it is checked to be an
        ' `XmlWriter` before the casts below.
        If (store Is Nothing) Then
            Throw New Exception("Invalid storage object for writing commom message properties.")
        End If

        If Not (TypeOf store Is XmlWriter) Then
            Throw New Exception("Invalid storage object for writing common message properties.")
        End If

        ' Schedule data applies only to `MessageComposer` instances whose schedule flag is set.
        ' `getScheduleInfo` returns the date at index 0 and the UTC offset at index 1, matching
        ' the parameter order of `writeScheduleInfoData`.
        If (TypeOf mc Is MessageComposer) Then
            If (CType(mc, MessageComposer).schedule) Then
                Dim objSched As Object() = CType(mc, MessageComposer).getScheduleInfo
                Me.writeScheduleInfoData(objSched(0), objSched(1), CType(store, XmlWriter))
            End If
        End If

        ' The notification block is written after any schedule block, and only when delivery
        ' notification is enabled. Its array holds the URL at index 0 and the accepted content
        ' type at index 1.
        If (mc.notifyDeliveries) Then
            Dim objNotify() As Object = mc.getNotifyURLInfo
            Me.writeNotifyInfoData(objNotify(0), objNotify(1), CType(store, XmlWriter))
        End If
    End Sub

    Protected Overrides Sub writeScheduleInfoData(ByVal scheduleDateTime As Date, _
                                                     ByVal utcOffset As String, _
                                                     ByVal store As Object)
        ' Validation runs before `schedule` is opened, so a rejected date or offset throws without
        ' leaving an unclosed element from this method.
        MyBase.validateScheduleInfo(scheduleDateTime, utcOffset)

        Dim writer As XmlWriter = CType(store, XmlWriter)

        writer.WriteStartElement("schedule")
        writer.WriteElementString("dateTime", Me.dateTimeToStr(scheduleDateTime))

        ' The UTC offset is optional; an empty offset omits the element and leaves only `dateTime`
        ' inside `schedule`.
        If (Not String.IsNullOrEmpty(utcOffset)) Then
            writer.WriteElementString("utcOffset", utcOffset)
        End If

        writer.WriteEndElement()
    End Sub

    Protected Overrides Sub writeNotifyInfoData(ByVal url As String, _
                                                ByVal accept As DataContentType, _
                                                ByVal store As Object)
        ' Validated before writing, for the same reason as the schedule data.
        MyBase.validateDeliveryNotificationInfo(url, accept)

        Dim writer As XmlWriter = CType(store, XmlWriter)

        writer.WriteStartElement("notify")
        writer.WriteElementString("url", url)
        ' The content type is written as its label text, not as its numeric enum value.
        writer.WriteElementString("accept", RequestUtil.getDataContentTypeLabel(accept))
        writer.WriteEndElement()
    End Sub


    '*** CREATE MESSAGE DESTINATIONS XML DATA ***************************************************

    Public Overrides Function getDestinationsData(ByVal mc As Composer) As String
        ' Produces a request whose payload is only a `<destinations>` block, with no message
        ' properties.
        If (mc Is Nothing) Then
            Throw New Exception("Invalid reference to message object for writing destinations.")
        End If

        Dim ms As New MemoryStream
        Dim writer As XmlWriter = Me.createWriter(ms)

        Me.writeDestinations(mc, writer)
        writer.Flush()

        Dim data() As Byte = ms.ToArray
        ms.Close()

        Return _requestBody.Replace(__DATA_PLACEHOLDER__, Encoding.UTF8.GetString(data))
    End Function

    ''' <summary>
    ''' This overload takes a `Stream`; calls that pass an `XmlWriter` bind to the `Object` overload
    ''' below instead.
    ''' </summary>
    Public Overrides Sub writeDestinations(ByVal mc As Composer, ByVal os As Stream)
        MyBase.writeDataRequestData(Me.getDestinationsData(mc), os)
    End Sub

    ''' <summary>
    ''' Shared by the SMS, voice and destinations builders to write one `&lt;destinations&gt;`
    ''' element of `&lt;item&gt;` entries.
    ''' </summary>
    Protected Overrides Sub writeDestinations(ByVal mc As Composer, ByVal store As Object)
        If (mc Is Nothing) Then
            Throw New Exception("Invaid reference to container object for writing message destinations data.")
        End If

        If ((store Is Nothing) OrElse (Not TypeOf store Is XmlWriter)) Then
            Throw New Exception("Invalid store object for writing message destinations data.")
        End If

        Dim destList As ComposerDestinationsList = mc.getDestinations

        ' An empty list throws. A list whose entries are all `DM_NONE` passes this check and
        ' yields an empty `<destinations/>` element.
        If (destList.getCount = 0) Then
            Throw New Exception("There are no message destinations for writing.")
        End If

        Dim writer As XmlWriter = CType(store, XmlWriter)
        writer.WriteStartElement("destinations")

        For Each dest As ComposerDestination In destList
            ' Destinations in `DM_NONE` write mode are skipped. All other modes are written alike
            ' here; only the scheduled-update path splits them by mode.
            If (dest.getWriteMode <> DestinationMode.DM_NONE) Then
                Dim phoneNumber As String = dest.getPhoneNumber
                If (TypeOf mc Is MessageComposer) Then
                    ' Each written number of a `MessageComposer` goes through its sender-name
                    ' check, and any exception raised there aborts the whole request.
                    CType(mc, MessageComposer).validateDestinationSenderName(phoneNumber)
                End If
                Dim msgId As String = dest.getMessageId
                Dim data As Object = dest.getData

                Me.writeDestinationItem(phoneNumber, msgId, data, writer)
            End If
        Next

        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Wraps the item details in `&lt;item&gt;` so that every destination, delivery and delete
    ''' entry shares one shape.
    ''' </summary>
    Private Sub writeDestinationItem(ByVal phoneNumber As String, _
                                     ByVal messageId As String, _
                                     ByVal data As Object, _
                                     ByVal writer As XmlWriter)
        writer.WriteStartElement("item")
        Me.writeDestinationItemInfo(phoneNumber, messageId, data, writer)
        writer.WriteEndElement()
    End Sub

    Private Sub writeDestinationItemInfo(ByVal destination As String, _
                                         ByVal messageId As String, _
                                         ByVal data As Object, _
                                         ByVal writer As XmlWriter)
        ' An item needs a number, an identifier or both. `to` comes before `id`, and either is
        ' omitted when empty.
        If (String.IsNullOrEmpty(destination) And String.IsNullOrEmpty(messageId)) Then
            Throw New Exception("Both destination and message identifier cannot be null for writing destination item info.")
        End If

        If Not (String.IsNullOrEmpty(destination)) Then
            writer.WriteElementString("to", destination)
        End If

        If Not (String.IsNullOrEmpty(messageId)) Then
            writer.WriteElementString("id", messageId)
        End If

        ' Only data of type `PersonalisedValues` is serialised; any other data object attached to
        ' a destination is ignored.
        If ((data IsNot Nothing) AndAlso (TypeOf data Is PersonalisedValues)) Then
            Me.writeDestinationPersonalisedValues(CType(data, PersonalisedValues), writer)
        End If
    End Sub

    Private Sub writeDestinationPersonalisedValues(ByVal pv As PersonalisedValues, ByVal writer As XmlWriter)
        writer.WriteStartElement("values")
        ' Values are written as consecutive `<value>` elements in the order `export` returns them,
        ' so their position is what pairs them with the message variables.
        Dim values() As String = pv.export

        For Each v As String In values
            writer.WriteElementString("value", v)
        Next

        writer.WriteEndElement()
    End Sub


    '*** MESSAGE REPORT DELIVERY REQUEST ********************************************************
    Public Overrides Function getMessageDeliveryRequestData(ByVal reference As String) As String
        ' The reference is checked here, then the request is built by the shared reference-only
        ' helper.
        If (String.IsNullOrEmpty(reference)) Then
            Throw New Exception("Invalid message template identifier for message delivery request.")
        End If

        Return Me.getMessageReferenceArgumentRequestData(reference)
    End Function

    Public Overrides Sub writeMessageDeliveryRequest(ByVal templateId As String, ByVal os As Stream)
        ' Goes straight to the shared helper, which builds the same `<reference>` payload as
        ' `getMessageDeliveryRequestData`.
        Me.writeTemplateIdArgumentRequest(templateId, os)
    End Sub

    Private Sub writeMessageReferenceId(ByVal reference As String, ByVal writer As XmlWriter)
        writer.WriteElementString("reference", reference)
    End Sub


    '*** MESSAGE DESTINATIONS DELIVERY REQUEST DATA *********************************************
    Public Overrides Function getDestinationsDeliveryRequestData(ByVal reference As String, _
                                                                 ByVal messageIds As List(Of String)) As String
        ' Payload is `<reference>` followed by `<destinations>` holding one id-only `<item>` per
        ' message identifier.
        If (String.IsNullOrEmpty(reference)) Then
            Throw New Exception("Invalid message template identifier for destinations delivery request.")
        End If

        If (messageIds Is Nothing OrElse messageIds.Count = 0) Then
            Throw New Exception("Invalid or no destination identifiers for writing destinations delivery request data.")
        End If

        Dim ms As New MemoryStream
        Dim writer As XmlWriter = Me.createWriter(ms)

        Me.writeMessageReferenceId(reference, writer)
        writer.WriteStartElement("destinations")

        ' Identifiers are checked one by one as they are written, so an empty identifier at index
        ' 2 throws "Invalid message identifier at index '2." after items 0 and 1 were already
        ' buffered; nothing is returned in that case.
        For idx As Integer = 0 To messageIds.Count - 1
            Dim msgId As String = messageIds.Item(idx)
            If (String.IsNullOrEmpty(msgId)) Then
                Throw New Exception(String.Format("Invalid message identifier at index '{0}.", idx))
            End If

            ' Passing no number and no data yields `<item><id>...</id></item>`.
            Me.writeDestinationItem(Nothing, msgId, Nothing, writer)
        Next

        writer.WriteEndElement()
        writer.Flush()

        Dim data() As Byte = ms.ToArray
        ms.Close()

        Return _requestBody.Replace(__DATA_PLACEHOLDER__, Encoding.UTF8.GetString(data))
    End Function

    Public Overrides Sub writeDestinationsDeliveryRequest(ByVal templateId As String, _
                                                          ByVal messageIds As List(Of String), _
                                                          ByVal os As Stream)
        MyBase.writeDataRequestData(Me.getDestinationsDeliveryRequestData(templateId, messageIds), os)
    End Sub


    '*** SCHEDULED MESSAGES LOAD REQUEST DATA ***************************************************

    Public Overrides Function getScheduledMessagesLoadRequestData(ByVal data As Dictionary(Of String, Object)) As String
        ' `data` is read by key below (`templateId`, `category`, `dateFrom`, `dateTo`,
        ' `utcOffset`); a key missing from the dictionary makes the indexer throw
        ' `KeyNotFoundException`.
        Me.validateScheduledMessagesLoadData(data)

        Dim ms As New MemoryStream
        Dim writer As XmlWriter = Me.createWriter(ms)

        ' A non-empty template id takes precedence. When it is present, category and date filters
        ' are not written at all.
        Dim templateId As String = CStr(data("templateId"))
        If Not (String.IsNullOrEmpty(templateId)) Then
            writeMessageReferenceId(templateId, writer)
        Else
            If (data("category") IsNot Nothing) Then
                ' The category filter is written as the enum's numeric value.
                writer.WriteElementString("category", Convert.ToInt32(DirectCast(data("category"), MessageCategory)))
            End If

            ' The date range is written only when both ends are present; a single bound is dropped
            ' silently. The `utcOffset` value is read only inside this branch.
            If ((data("dateFrom") IsNot Nothing) AndAlso (data("dateTo") IsNot Nothing)) Then
                Dim dateFrom As Date = DirectCast(data("dateFrom"), Date)
                Dim dateTo As Date = DirectCast(data("dateTo"), Date)

                writer.WriteStartElement("dateTime")
                writer.WriteElementString("from", dateTimeToStr(dateFrom))
                writer.WriteElementString("to", dateTimeToStr(dateTo))

                Dim utcOffset As String = DirectCast(data("utcOffset"), String)
                If Not (String.IsNullOrEmpty(utcOffset)) Then
                    writer.WriteElementString("utcOffset", utcOffset)
                End If

                writer.WriteEndElement()
            End If
        End If

        writer.Flush()

        Dim d() As Byte = ms.ToArray
        ms.Close()

        Return _requestBody.Replace(__DATA_PLACEHOLDER__, Encoding.UTF8.GetString(d))
    End Function

    Public Overrides Sub writeScheduledMessagesLoadRequest(ByVal data As Dictionary(Of String, Object), _
                                                           ByVal os As Stream)
        Dim reqData As String = Me.getScheduledMessagesLoadRequestData(data)
        MyBase.writeDataRequestData(reqData, os)
    End Sub


    '*** SCHEDULED MESSAGE UPDATE REQUEST *******************************************************

    Public Overrides Function getScheduledMessageUpdateRequestData(ByVal mc As Composer) As String
        ' Payload is `<reference>`, then the message properties, then, if the composer has
        ' destinations, add/update/delete groups.
        If (mc Is Nothing) Then
            Throw New Exception("Invalid object reference for writing scheduled message update data.")
        End If

        Dim ms As New MemoryStream
        Dim writer As XmlWriter = Me.createWriter(ms)

        Dim category As MessageCategory = mc.getCategory

        ' The composer must be a `MessageComposer`; any other `Composer` makes this cast throw.
        Me.writeMessageReferenceId(CType(mc, MessageComposer).getTemplateId, writer)

        ' SMS and USSD use the SMS property writer; every other category is treated as voice.
        If ((category = MessageCategory.MC_SMS) OrElse (category = MessageCategory.MC_USSD)) Then
            Me.writeSMSProperties(mc, writer)
        Else
            Me.writeVoiceProperties(mc, writer)
        End If

        ' With no destinations the update carries only the reference and the properties, so the
        ' stored destinations are left out of the request.
        If (mc.getDestinationsCount > 0) Then
            Me.writeScheduledMessageDestinations(mc, writer)
        End If

        writer.Flush()

        Dim d() As Byte = ms.ToArray
        ms.Close()

        Return _requestBody.Replace(__DATA_PLACEHOLDER__, Encoding.UTF8.GetString(d))
    End Function

    Public Overrides Sub writeScheduledMessageUpdateRequest(ByVal mc As Composer, _
                                                            ByVal os As Stream)
        Dim reqData As String = Me.getScheduledMessageUpdateRequestData(mc)
        MyBase.writeDataRequestData(reqData, os)
    End Sub

    ''' <summary>
    ''' Sorts destinations by write mode into three separate buffers, so each group can be emitted
    ''' contiguously no matter how the modes are interleaved in the list.
    ''' </summary>
    Private Sub writeScheduledMessageDestinations(ByVal mc As Composer, _
                                                  ByVal writer As XmlWriter)
        Dim destList As ComposerDestinationsList = mc.getDestinations

        Dim addMs As New MemoryStream
        Dim updateMs As New MemoryStream
        Dim deleteMs As New MemoryStream

        Dim addWriter As XmlWriter = Me.createWriter(addMs)
        Dim updateWriter As XmlWriter = Me.createWriter(updateMs)
        Dim deleteWriter As XmlWriter = Me.createWriter(deleteMs)

        Dim doAdd As Boolean = False
        Dim doUpdate As Boolean = False
        Dim doDelete As Boolean = False

        For Each dest As ComposerDestination In destList
            Dim mode As DestinationMode = dest.getWriteMode

            If (mode <> DestinationMode.DM_NONE) Then
                Dim phoneNumber As String = dest.getPhoneNumber
                ' The cast and sender check apply to every destination not in `DM_NONE`, including
                ' deletions.
                CType(mc, MessageComposer).validateDestinationSenderName(phoneNumber)
                Dim msgId As String = dest.getMessageId
                Dim data As Object = dest.getData

                Select Case mode
                    Case DestinationMode.DM_ADD
                        Me.writeDestinationItem(phoneNumber, msgId, data, addWriter)
                        doAdd = True

                    Case DestinationMode.DM_UPDATE
                        Me.writeDestinationItem(phoneNumber, msgId, data, updateWriter)
                        doUpdate = True

                    Case DestinationMode.DM_DELETE
                        ' Deletions send only the message identifier; any phone number or
                        ' personalised data is dropped.
                        Me.writeDestinationItem(Nothing, msgId, Nothing, deleteWriter)
                        doDelete = True
                End Select
            End If
        Next

        ' Each buffer writer must be flushed before its stream is read, or its items may still be
        ' held inside the writer.
        addWriter.Flush()
        updateWriter.Flush()
        deleteWriter.Flush()

        Dim aData As String = Encoding.UTF8.GetString(addMs.ToArray)
        Dim uData As String = Encoding.UTF8.GetString(updateMs.ToArray)
        Dim dData As String = Encoding.UTF8.GetString(deleteMs.ToArray)

        ' The outer block always appears, with groups in the fixed order `add`, `update`,
        ' `delete`; a group is written only if at least one item went to it. If every destination
        ' is `DM_NONE`, this produces an empty `<destinations/>`.
        writer.WriteStartElement("destinations")

        If (doAdd And (Not String.IsNullOrEmpty(aData))) Then
            writer.WriteStartElement("add")
            ' `WriteRaw` inserts the buffered text as-is, so escaping relies on the buffer writer
            ' having already encoded it.
            writer.WriteRaw(aData)
            writer.WriteEndElement()
        End If

        If (doUpdate And (Not String.IsNullOrEmpty(uData))) Then
            writer.WriteStartElement("update")
            writer.WriteRaw(uData)
            writer.WriteEndElement()
        End If

        If (doDelete And (Not String.IsNullOrEmpty(dData))) Then
            writer.WriteStartElement("delete")
            writer.WriteRaw(dData)
            writer.WriteEndElement()
        End If

        writer.WriteEndElement()

        addMs.Close()
        updateMs.Close()
        deleteMs.Close()
    End Sub


    '*** CANCEL MESSAGE SCHEDULE REQUEST DATA ***************************************************

    Private Function getMessageReferenceArgumentRequestData(ByVal reference As String) As String
        ' Common builder for requests whose payload is only `<reference>`: delivery report, cancel
        ' schedule and dispatch. It does no validation of its own.
        Dim ms As New MemoryStream
        Dim writer As XmlWriter = Me.createWriter(ms)

        Me.writeMessageReferenceId(reference, writer)
        writer.Flush()

        Dim d() As Byte = ms.ToArray
        ms.Close()

        Return _requestBody.Replace(__DATA_PLACEHOLDER__, Encoding.UTF8.GetString(d))
    End Function

    Private Sub writeTemplateIdArgumentRequest(ByVal templateId As String, _
                                                 ByVal os As Stream)
        ' Text is built, then written to the stream by the base writer.
        Dim reqData As String = Me.getMessageReferenceArgumentRequestData(templateId)
        MyBase.writeDataRequestData(reqData, os)
    End Sub

    Public Overrides Function getCancelScheduleRequestData(ByVal reference As String) As String
        If (String.IsNullOrEmpty(reference)) Then
            Throw New Exception("Invalid message template identifier for cancelling message scheduling.")
        End If

        Return Me.getMessageReferenceArgumentRequestData(reference)
    End Function

    Public Overrides Sub writeCancelScheduleRequest(ByVal templateId As String, _
                                                    ByVal os As Stream)
        ' The check is repeated here because the shared helper does not validate.
        If (String.IsNullOrEmpty(templateId)) Then
            Throw New Exception("Invalid message template identifier for cancelling message scheduling.")
        End If

        Me.writeTemplateIdArgumentRequest(templateId, os)
    End Sub


    '*** LOAD SCHEDULED MESSAGE DESTINATIONS REQUEST DATA ***************************************

    Public Overrides Function getScheduledMessageDestinationsLoadRequestData(ByVal reference As String) As String
        ' Builds the same `<reference>`-only payload as the shared helper, written inline.
        If (String.IsNullOrEmpty(reference)) Then
            Throw New Exception("Invalid message template identifier for loading scheduled message destinations.")
        End If

        Dim ms As New MemoryStream
        Dim writer As XmlWriter = Me.createWriter(ms)

        Me.writeMessageReferenceId(reference, writer)
        writer.Flush()

        Dim d() As Byte = ms.ToArray
        ms.Close()

        Return _requestBody.Replace(__DATA_PLACEHOLDER__, Encoding.UTF8.GetString(d))
    End Function

    ''' <summary>
    ''' Friend access limits this overload to callers in the same assembly.
    ''' </summary>
    Friend Overrides Sub writeScheduledMessageDestinationsLoadRequest(ByVal templateId As String, ByVal os As Stream)
        Dim reqData As String = Me.getScheduledMessageDestinationsLoadRequestData(templateId)
        MyBase.writeDataRequestData(reqData, os)
    End Sub


    '*** DISPATCH SCHEDULED MESSAGE REQUEST *****************************************************

    Public Overrides Function getDispatchScheduledMessageRequestData(ByVal reference As String) As String
        ' Rejects an empty reference, then reuses the shared reference-only builder.
        If (String.IsNullOrEmpty(reference)) Then
            Throw New Exception("Invalid message template identifier for dispatching scheduled message.")
        End If

        Return Me.getMessageReferenceArgumentRequestData(reference)
    End Function

    Public Overrides Sub writeDispatchScheduledMessageRequest(ByVal templateId As String, ByVal os As Stream)
        If (String.IsNullOrEmpty(templateId)) Then
            Throw New Exception("Invalid message template identifier for dispatching scheduled message.")
        End If

        Me.writeTemplateIdArgumentRequest(templateId, os)
    End Sub

End Class
End Namespace
