' Serializes message composers into flat key/value request bodies and leaves the pair syntax to
' subclasses through appendKeyValueData. Each public get...Data method fills a fresh StringBuilder
' by calling private writers in a fixed order, then returns its text. The matching write...Request
' method passes that text to writeDataRequestData to put it on a stream. SMS bodies carry text
' properties, then schedule and notification settings, then destinations. Scheduled-message
' updates carry a reference plus add, update and delete destination lists, and several short
' requests consist of a single "reference" pair.
Imports System.IO
Imports System.Text
Imports Fenvirel.Notify.Collections
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Utils

Namespace Build

    ''' <summary>
    ''' Base of the multipart and URL-encoded writers; ComVisible(False) keeps the class out of COM
    ''' type libraries.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public MustInherit Class KeyValueDataWriter
        Inherits DataWriter

        ''' <summary>
        ''' Joins one destination's exported personalised values, e.g. values {Ann, 5} become
        ''' "Ann__@5".
        ''' </summary>
        Private Shared ReadOnly PSND_VALUES_UNIT_SEP As String = "__@"
        ''' <summary>
        ''' Joins per-destination value groups only in scheduled-message updates; plain sends join
        ''' groups with DESTINATIONS_SEPARATOR instead.
        ''' </summary>
        Private Shared ReadOnly PSND_VALUES_GRP_SEP As String = "__#"
        ''' <summary>
        ''' Separates phone numbers and message ids, and value groups in plain sends.
        ''' </summary>
        Private Shared ReadOnly DESTINATIONS_SEPARATOR As String = ","

        ''' <summary>
        ''' Appends one pair to sb in the subclass's wire format; every field passes through here,
        ''' so the order in which the writers run is the order of fields in the body.
        ''' </summary>
        Protected MustOverride Sub appendKeyValueData(ByVal sb As StringBuilder, ByVal key As String, ByVal value As String)

        Public Overrides Function getUSSDRequestData(ByVal uc As USSDComposer) As String
            Return String.Empty
        End Function

        Public Overrides Sub writeUSSDRequest(ByVal uc As Compose.USSDComposer, ByVal os As IO.Stream)
        End Sub

        Private Sub writeUSSDData(ByVal tmc As SMSComposer, ByVal sb As StringBuilder)
        End Sub

        Public Overrides Function getSMSRequestData(ByVal msgsList As List(Of SMSComposer)) As String
            ' A null or empty list is refused before element zero is read; a key/value body
            ' describes exactly one message, so any count other than one is also refused.
            If msgsList Is Nothing OrElse msgsList.Count = 0 Then Throw New Exception("Invalid reference to messages list for writing text message data.")
            If msgsList.Count = 0 Then Throw New Exception("Invalid reference to messages list for writing text message data.")
            If msgsList.Count <> 1 Then Throw New Exception("There must be only one message object for writing key/value message data.")

            Dim tmc As SMSComposer = msgsList(0)
            Dim sb As StringBuilder = New StringBuilder()
            ' Field order is category/text/type/sender, then schedule and notify settings, then
            ' "to" and "values". Because sb is passed as an Object rather than a Stream,
            ' writeDestinations here resolves to the StringBuilder-filling overload.
            writeTextProperties(tmc, sb)
            writeCommonPropertiesData(tmc, sb)
            writeDestinations(tmc, sb)
            Return sb.ToString()
        End Function

        Public Overrides Sub writeSMSRequest(ByVal msgsList As List(Of SMSComposer), ByVal os As IO.Stream)
            ' The whole body is built first, so any validation exception is thrown before anything
            ' reaches the stream.
            Dim data As String = getSMSRequestData(msgsList)
            writeDataRequestData(data, os)
        End Sub

        Private Sub writeTextProperties(ByVal tmc As SMSComposer, ByVal sb As StringBuilder)
            ' Any category other than MC_SMS is labelled "ussd".
            Dim cat As MessageCategory = tmc.getCategory()
            Dim catStr As String = String.Empty

            If cat = MessageCategory.MC_SMS Then
                catStr = "sms"
            Else
                catStr = "ussd"
            End If

            appendKeyValueData(sb, "category", catStr)
            appendKeyValueData(sb, "text", tmc.getMessage())
            ' The message type goes out as the numeric value of its enum member, not its name.
            appendKeyValueData(sb, "type", Convert.ToInt32(tmc.getMessageType()).ToString())
            appendKeyValueData(sb, "sender", tmc.getSender())
            ' wapURL is sent only for WAP_PUSH messages.
            If tmc.getMessageType() = TextMessageType.WAP_PUSH Then appendKeyValueData(sb, "wapURL", tmc.getWapURL())
            ' isPsnd=false is sent only when the text has variables but the message is not flagged
            ' personalised; personalised messages send no isPsnd pair at all.
            If tmc.getMessageVariablesCount() > 0 AndAlso Not tmc.isPersonalised Then appendKeyValueData(sb, "isPsnd", "false")
        End Sub

        ''' <summary>
        ''' Uses the same order as SMS bodies: voice properties, common settings, destinations.
        ''' </summary>
        Protected Sub writeVoiceMessageData(ByVal vmc As VoiceComposer, ByVal sb As StringBuilder)
            writeVoiceProperties(vmc, sb)
            writeCommonPropertiesData(vmc, sb)
            writeDestinations(vmc, sb)
        End Sub

        Private Sub writeVoiceProperties(ByVal vmc As VoiceComposer, ByVal sb As StringBuilder)
            Dim sender As String = vmc.getSender()
            Dim templateRef As String = vmc.getTemplateReference()

            ' A null or empty sender or template reference is left out rather than sent as an
            ' empty pair.
            If Not String.IsNullOrEmpty(sender) Then appendKeyValueData(sb, "sender", sender)
            If Not String.IsNullOrEmpty(templateRef) Then appendKeyValueData(sb, "template", templateRef)
        End Sub

        Public Overrides Function getDestinationsData(ByVal mc As Compose.Composer) As String
            ' Returns only the "to" pair and the optional "values" pair for mc.
            If mc Is Nothing Then Throw New Exception("Invalid reference to message object for writing destinations data.")

            Dim sb As StringBuilder = New StringBuilder()
            writeDestinations(mc, sb)
            Return sb.ToString()
        End Function

        Public Overrides Sub writeDestinations(ByVal mc As Compose.Composer, ByVal os As IO.Stream)
            Dim data As String = getDestinationsData(mc)
            writeDataRequestData(data, os)
        End Sub

        ''' <summary>
        ''' store must be a StringBuilder, or the CType at the end throws InvalidCastException.
        ''' mc.getDestinations must return a list, and an empty list throws before anything is
        ''' written.
        ''' </summary>
        Protected Overrides Sub writeDestinations(ByVal mc As Compose.Composer, ByVal store As Object)
            If mc Is Nothing Then Throw New Exception("Invalid reference to message object for writing destinations data.")

            Dim destList As ComposerDestinationsList = mc.getDestinations()
            If destList.getCount() = 0 Then Throw New Exception("There are no message destinations for writing.")

            Dim destStr As String = String.Empty
            Dim valuesStr As String = String.Empty

            ' Example: number 111 with id m1 and values {a, b}, plus number 222 with no id or
            ' data, give to=111@m1,222 and values=a__@b. Destinations without personalised data
            ' add nothing to values, so values can hold fewer groups than to holds numbers.
            For Each msgDest As ComposerDestination In destList
                Dim destNumber As String = msgDest.getPhoneNumber()
                ' Only MessageComposer instances have each number checked through
                ' validateDestinationSenderName; other composers skip the check.
                If TypeOf mc Is MessageComposer Then CType(mc, MessageComposer).validateDestinationSenderName(destNumber)

                Dim msgId As String = msgDest.getMessageId
                Dim data As Object = msgDest.getData()

                Dim addedDest As String = destNumber
                If Not String.IsNullOrEmpty(msgId) Then addedDest = String.Format("{0}@{1}", destNumber, msgId)

                If Not data Is Nothing And TypeOf data Is PersonalisedValues Then
                    Dim addedValues As String = getPersonalisedValuesStr(CType(data, PersonalisedValues))
                    ' A separator goes before every group except the first.
                    If valuesStr <> String.Empty Then valuesStr += DESTINATIONS_SEPARATOR
                    valuesStr += addedValues
                End If

                If destStr <> String.Empty Then destStr += DESTINATIONS_SEPARATOR
                destStr += addedDest
            Next

            appendKeyValueData(CType(store, StringBuilder), "to", destStr)
            If Not String.IsNullOrEmpty(valuesStr) Then appendKeyValueData(CType(store, StringBuilder), "values", valuesStr)
        End Sub

        ''' <summary>
        ''' Concatenates pv.export() in array order with PSND_VALUES_UNIT_SEP; an empty array yields
        ''' an empty string.
        ''' </summary>
        Private Function getPersonalisedValuesStr(ByVal pv As PersonalisedValues) As String
            Dim retStr As String = String.Empty
            Dim pvValues() As String = pv.export()
            For Each value As String In pvValues
                If retStr <> String.Empty Then retStr += PSND_VALUES_UNIT_SEP
                retStr += value
            Next

            Return retStr
        End Function

        ''' <summary>
        ''' store is checked up front because the writers below cast it to StringBuilder. Schedule
        ''' pairs are written only for a MessageComposer whose schedule flag is set; notify pairs
        ''' are written for any composer with notifyDeliveries set.
        ''' </summary>
        Protected Overrides Sub writeCommonPropertiesData(ByVal mc As Compose.Composer, ByVal store As Object)
            If mc Is Nothing Then Throw New Exception("Invalid reference to message object for writing common message properties data.")
            If store Is Nothing Then Throw New Exception("Invalid reference to storage object for writing common message properties data.")
            If Not TypeOf store Is StringBuilder Then Throw New Exception("Invalid reference to storage object for writing common message properties data.")

            If TypeOf mc Is Compose.MessageComposer Then
                If CType(mc, MessageComposer).schedule Then
                    ' getScheduleInfo is read as a two-element array: index 0 a DateTime and index
                    ' 1 the UTC-offset string. Other element types make CType throw.
                    Dim schedInfo As Object() = CType(mc, MessageComposer).getScheduleInfo()
                    writeScheduleInfoData(CType(schedInfo(0), DateTime), CType(schedInfo(1), String), CType(store, StringBuilder))
                End If
            End If

            If mc.notifyDeliveries Then
                ' getNotifyURLInfo is read the same way: index 0 the URL and index 1 a
                ' DataContentType.
                Dim notifyURLInfo As Object() = mc.getNotifyURLInfo()
                writeNotifyInfoData(CType(notifyURLInfo(0), String), CType(notifyURLInfo(1), DataContentType), CType(store, StringBuilder))
            End If

        End Sub

        Protected Overrides Sub writeScheduleInfoData(ByVal dateAndTime As Date, ByVal utcOffset As String, ByVal store As Object)
            ' Validation runs before anything is appended, so a rejected schedule adds nothing to
            ' sb.
            validateScheduleInfo(dateAndTime, utcOffset)
            Dim sb As StringBuilder = CType(store, StringBuilder)

            ' dateTimeToStr sets the text of the date; an empty offset leaves out the utcOffset
            ' pair.
            appendKeyValueData(sb, "schedule", dateTimeToStr(dateAndTime))
            If Not String.IsNullOrEmpty(utcOffset) Then appendKeyValueData(sb, "utcOffset", utcOffset)
        End Sub

        Protected Overrides Sub writeNotifyInfoData(ByVal url As String, ByVal contentType As DataContentType, ByVal store As Object)
            ' Validated first; the content type is sent as the label from getDataContentTypeLabel,
            ' not as its enum value.
            validateDeliveryNotificationInfo(url, contentType)

            Dim sb As StringBuilder = CType(store, StringBuilder)
            appendKeyValueData(sb, "notifyUrl", url)
            appendKeyValueData(sb, "notifyAccept", Fenvirel.Notify.Utils.RequestUtil.getDataContentTypeLabel(contentType))
        End Sub

        ''' <summary>
        ''' The body is reference=... followed by to= the ids joined with commas, e.g. ids m1 and m2
        ''' give to=m1,m2. An empty reference or id list throws before any text is built.
        ''' </summary>
        Public Overrides Function getDestinationsDeliveryRequestData(ByVal reference As String, ByVal messageIds As System.Collections.Generic.List(Of System.String)) As String
            If String.IsNullOrEmpty(reference) Then Throw New Exception("Invalid message template identifier for writing destinations delivery request data.")
            If messageIds Is Nothing OrElse messageIds.Count = 0 Then Throw New Exception("Invalid or no message identifiers for writing destinations delivery request data.")

            Dim sb As StringBuilder = New StringBuilder()
            writeMessageReferenceId(reference, sb)

            Dim idsStr As String = String.Empty
            For Each Id As String In messageIds
                If Not String.IsNullOrEmpty(idsStr) Then idsStr += ","
                idsStr += Id
            Next

            appendKeyValueData(sb, "to", idsStr)
            Return sb.ToString()
        End Function

        Public Overrides Sub writeDestinationsDeliveryRequest(ByVal templateId As System.String,
                                                              ByVal messageIds As System.Collections.Generic.List(Of System.String),
                                                              ByVal os As System.IO.Stream)
            Dim data As String = getDestinationsDeliveryRequestData(templateId, messageIds)
            writeDataRequestData(data, os)
        End Sub

        ''' <summary>
        ''' category is guarded by ContainsKey and written as its integer value, and a null category
        ''' value writes nothing. dateFrom, dateTo and utcOffset are read through the indexer, which
        ''' throws KeyNotFoundException for a missing key.
        ''' </summary>
        Public Overrides Function getScheduledMessagesLoadRequestData(ByVal data As Dictionary(Of System.String, Object)) As System.String
            validateScheduledMessagesLoadData(data)

            Dim sb As StringBuilder = New StringBuilder()

            If data.ContainsKey("category") Then
                Dim catData As Object = data("category")

                If Not catData Is Nothing Then
                    Dim cat As MessageCategory = DirectCast(catData, MessageCategory)
                    Dim catInt As Integer = Convert.ToInt32(cat)
                    appendKeyValueData(sb, "category", catInt.ToString())
                End If
            End If

            ' from and to are written only when both dates are non-null; utcOffset is read only
            ' inside this branch, so an offset without dates is dropped.
            If Not data("dateFrom") Is Nothing And Not data("dateTo") Is Nothing Then
                Dim dtFrom As DateTime = DirectCast(data("dateFrom"), Date)
                Dim dtTo As DateTime = DirectCast(data("dateTo"), Date)

                appendKeyValueData(sb, "from", dateTimeToStr(dtFrom))
                appendKeyValueData(sb, "to", dateTimeToStr(dtTo))

                Dim utcOffset As String = Nothing
                If Not data("utcOffset") Is Nothing Then
                    utcOffset = DirectCast(data("utcOffset"), String)
                    appendKeyValueData(sb, "utcoffset", utcOffset)
                End If
            End If

            Return sb.ToString()
        End Function

        Public Overrides Sub writeScheduledMessagesLoadRequest(ByVal data As System.Collections.Generic.Dictionary(Of System.String, Object), ByVal os As System.IO.Stream)
            Dim strData As String = getScheduledMessagesLoadRequestData(data)
            writeDataRequestData(strData, os)
        End Sub

        ''' <summary>
        ''' mc is cast to MessageComposer for its template id, so other Composer types throw
        ''' InvalidCastException. Schedule and notify settings are not written here, and
        ''' destinations are added only when mc has some.
        ''' </summary>
        Public Overrides Function getScheduledMessageUpdateRequestData(ByVal mc As Compose.Composer) As System.String
            If mc Is Nothing Then Throw New Exception("Invalid object reference for writing scheduled message update data.")

            Dim sb As StringBuilder = New StringBuilder()

            Dim cat As MessageCategory = mc.getCategory()
            writeMessageReferenceId(CType(mc, MessageComposer).getTemplateId(), sb)
            ' SMS and USSD use the text writer, and every other category uses the voice writer.
            If cat = Enums.MessageCategory.MC_SMS Or cat = Enums.MessageCategory.MC_USSD Then writeTextProperties(CType(mc, SMSComposer), sb) Else writeVoiceProperties(CType(mc, VoiceComposer), sb)
            If mc.getDestinationsCount() > 0 Then writeScheduledMessageDestinations(mc, sb)

            Return sb.ToString()
        End Function

        Public Overrides Sub writeScheduledMessageUpdateRequest(ByVal mc As Compose.Composer, ByVal os As System.IO.Stream)
            Dim data As String = getScheduledMessageUpdateRequestData(mc)
            writeDataRequestData(data, os)
        End Sub

        ''' <summary>
        ''' Sorts destinations by write mode into add, update and delete lists; DM_NONE entries
        ''' contribute nothing.
        ''' </summary>
        Private Sub writeScheduledMessageDestinations(ByVal mc As Composer, ByVal sb As StringBuilder)
            Dim destList As ComposerDestinationsList = mc.getDestinations()
            If destList Is Nothing Or destList.getCount() = 0 Then Exit Sub

            Dim toDeleteStr As String = String.Empty
            Dim toAddStr As String = String.Empty
            Dim toUpdateStr As String = String.Empty
            Dim valueAddStr As String = String.Empty
            Dim valueUpdateStr As String = String.Empty

            For Each msgDest As ComposerDestination In destList
                Dim destMode As DestinationMode = msgDest.getWriteMode()
                If destMode = DestinationMode.DM_NONE Then Continue For

                Dim destNumber As String = msgDest.getPhoneNumber()
                ' Unlike writeDestinations, this checks every destination that is not DM_NONE and
                ' casts mc to MessageComposer without a type test.
                CType(mc, MessageComposer).validateDestinationSenderName(destNumber)

                Dim msgId As String = msgDest.getMessageId
                Dim msgData As Object = msgDest.getData()

                Select Case destMode
                    ' Added entries are number@id, or the bare number when there is no id, e.g.
                    ' 111 with id m1 gives 111@m1.
                    Case DestinationMode.DM_ADD
                        Dim destStr As String = destNumber
                        If Not String.IsNullOrEmpty(msgId) Then destStr = destStr + "@" + msgId
                        If Not String.IsNullOrEmpty(toAddStr) Then toAddStr += DESTINATIONS_SEPARATOR
                        toAddStr += destStr

                        If Not msgData Is Nothing AndAlso TypeOf msgData Is PersonalisedValues Then
                            Dim valStr As String = getPersonalisedValuesStr(CType(msgData, PersonalisedValues))
                            ' Groups are joined with PSND_VALUES_GRP_SEP, e.g. {a, b} and {c} give
                            ' a__@b__#c.
                            If Not String.IsNullOrEmpty(valueAddStr) Then valueAddStr += PSND_VALUES_GRP_SEP
                            valueAddStr += valStr
                        End If
                    Case DestinationMode.DM_UPDATE
                        If Not String.IsNullOrEmpty(toUpdateStr) Then toUpdateStr += DESTINATIONS_SEPARATOR
                        ' Updates put the id first: id m2 on number 222 gives m2@222, and a
                        ' missing id still leaves "@222".
                        toUpdateStr += String.Format("{0}@{1}", msgId, destNumber)

                        If Not msgData Is Nothing AndAlso TypeOf msgData Is PersonalisedValues Then
                            Dim valStr As String = getPersonalisedValuesStr(CType(msgData, PersonalisedValues))
                            If Not String.IsNullOrEmpty(valueUpdateStr) Then valueUpdateStr += PSND_VALUES_GRP_SEP
                            valueUpdateStr += valStr
                        End If
                    Case DestinationMode.DM_DELETE
                        ' Deletions need only the message id, so a destination without one is
                        ' skipped.
                        If String.IsNullOrEmpty(msgId) Then Continue For
                        If Not String.IsNullOrEmpty(toDeleteStr) Then toDeleteStr += DESTINATIONS_SEPARATOR
                        toDeleteStr += msgId
                End Select

            Next

            ' Each values pair follows its destination pair, and an empty list produces no pair,
            ' so a body may hold none of these keys.
            If Not String.IsNullOrEmpty(toAddStr) Then
                appendKeyValueData(sb, "to-add", toAddStr)
                If Not String.IsNullOrEmpty(valueAddStr) Then appendKeyValueData(sb, "values-add", valueAddStr)
            End If

            If Not String.IsNullOrEmpty(toUpdateStr) Then
                appendKeyValueData(sb, "to-update", toUpdateStr)
                If Not String.IsNullOrEmpty(valueUpdateStr) Then appendKeyValueData(sb, "values-update", valueUpdateStr)
            End If

            If Not String.IsNullOrEmpty(toDeleteStr) Then appendKeyValueData(sb, "to-delete", toDeleteStr)
        End Sub

        ''' <summary>
        ''' Builds a body holding the single reference pair; delivery, destinations-load, cancel and
        ''' dispatch requests all use it.
        ''' </summary>
        Private Function getMessageReferenceArgumentRequestData(ByVal reference As String) As String
            Dim sb As StringBuilder = New StringBuilder()
            writeMessageReferenceId(reference, sb)
            Return sb.ToString()
        End Function

        Private Sub writeTemplateIdArgumentRequest(ByVal templateId As String, ByVal os As System.IO.Stream)
            Dim data As String = getMessageReferenceArgumentRequestData(templateId)
            writeDataRequestData(data, os)
        End Sub

        ''' <summary>
        ''' Every reference-based request names its identifier under the key "reference".
        ''' </summary>
        Private Sub writeMessageReferenceId(ByVal reference As String, ByVal sb As StringBuilder)
            appendKeyValueData(sb, "reference", reference)
        End Sub

        Public Overrides Function getMessageDeliveryRequestData(ByVal reference As String) As String
            If String.IsNullOrEmpty(reference) Then Throw New Exception("Invalid message identifier for writing message delivery request data.")
            Return getMessageReferenceArgumentRequestData(reference)
        End Function

        Public Overrides Sub writeMessageDeliveryRequest(ByVal templateId As System.String, ByVal os As System.IO.Stream)
            writeTemplateIdArgumentRequest(templateId, os)
        End Sub

        Public Overrides Function getScheduledMessageDestinationsLoadRequestData(ByVal reference As System.String) As System.String
            Return getMessageReferenceArgumentRequestData(reference)
        End Function

        Friend Overrides Sub writeScheduledMessageDestinationsLoadRequest(ByVal templateId As System.String, ByVal os As System.IO.Stream)
            If String.IsNullOrEmpty(templateId) Then Throw New Exception("Invalid message template identifier for loading scheduled message destinations.")
            writeTemplateIdArgumentRequest(templateId, os)
        End Sub

        Public Overrides Function getCancelScheduleRequestData(ByVal reference As String) As String
            If String.IsNullOrEmpty(reference) Then Throw New Exception("Invalid message template identifier for cancelling message scheduling.")
            Return getMessageReferenceArgumentRequestData(reference)
        End Function

        Public Overrides Sub writeCancelScheduleRequest(ByVal templateId As String, ByVal os As System.IO.Stream)
            ' The check is repeated on the write path because writeTemplateIdArgumentRequest does
            ' no validation itself.
            If String.IsNullOrEmpty(templateId) Then Throw New Exception("Invalid message template identifier for cancelling message scheduling.")
            writeTemplateIdArgumentRequest(templateId, os)
        End Sub

        Public Overrides Function getDispatchScheduledMessageRequestData(ByVal reference As String) As String
            If String.IsNullOrEmpty(reference) Then Throw New Exception("Invalid message template identifier for dispatching scheduled message.")
            Return getMessageReferenceArgumentRequestData(reference)
        End Function

        Public Overrides Sub writeDispatchScheduledMessageRequest(ByVal templateId As String, ByVal os As System.IO.Stream)
            If String.IsNullOrEmpty(templateId) Then Throw New Exception("Invalid message template identifier for dispatching scheduled message.")
            writeTemplateIdArgumentRequest(templateId, os)
        End Sub

    End Class

End Namespace
