' Abstract base for writers that turn composed messages and request parameters into request bodies
' in one wire format. The shared create method maps a request content type to an XML, URL-encoded
' or multipart subclass. Each operation comes as a pair: a get...RequestData function that returns
' the body as a string, and a write...Request routine that sends it to a Stream. Subclasses fill
' their format's store through protected hooks. Shared validation helpers throw before anything is
' written, and writeDataRequestData puts a finished string onto the stream as UTF-8.
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Utils

Namespace Build

    ''' <summary>
    ''' Base for the request-body writers. It holds the shared validation and leaves each format
    ''' to a subclass; create picks the subclass for a request content type.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public MustInherit Class DataWriter
        Implements IDataWriter

        ''' <summary>
        ''' The writer is chosen by body format alone, so a compressed type and its plain form get
        ''' the same writer; for example, DCT_GZBIN_XML yields an XmlDataWriter. Any type not listed
        ''' here, including DCT_JSON, reaches the final branch and throws.
        ''' </summary>
        Friend Shared Function create(ByVal contentType As DataContentType) As DataWriter
            If contentType = DataContentType.DCT_XML OrElse contentType = DataContentType.DCT_GZBIN_XML Then
                Return New XmlDataWriter
            ElseIf contentType = DataContentType.DCT_WWW_URL_ENCODED OrElse contentType = DataContentType.DCT_GZBIN_WWW_URL_ENCODED Then
                Return New UrlEncodedDataWriter
            ElseIf contentType = DataContentType.DCT_MULTIPART_FORM_DATA Then
                Return New MultiPartDataWriter
            Else
                Throw New Exception("Invalid or unsupported content type for initialising request data writer.")
            End If
        End Function

        ''' <summary>
        ''' Being protected, the constructor can only run for subclasses; callers outside the class
        ''' hierarchy get a writer through create.
        ''' </summary>
        Protected Sub New()
        End Sub

        ' *** SCHEDULED MESSAGES ***
        Public MustOverride Function getScheduledMessagesLoadRequestData(ByVal data As Dictionary(Of String, Object)) As String Implements IDataWriter.getScheduledMessagesLoadRequestData
        Public MustOverride Function getScheduledMessageUpdateRequestData(ByVal mc As Composer) As String Implements IDataWriter.getScheduledMessageUpdateRequestData
        Public MustOverride Function getScheduledMessageDestinationsLoadRequestData(ByVal reference As String) As String Implements IDataWriter.getScheduledMessageDestinationsLoadRequestData
        Public MustOverride Sub writeScheduledMessagesLoadRequest(ByVal data As Dictionary(Of String, Object), ByVal os As Stream) Implements IDataWriter.writeScheduledMessagesLoadRequest
        Public MustOverride Sub writeScheduledMessageUpdateRequest(ByVal mc As Composer, ByVal os As Stream) Implements IDataWriter.writeScheduledMessageUpdateRequest
        ''' <summary>
        ''' Unlike the other operations, this one is Friend and does not implement IDataWriter, so
        ''' it can only be called from within the assembly, never through the interface.
        ''' </summary>
        Friend MustOverride Sub writeScheduledMessageDestinationsLoadRequest(ByVal templateId As String, ByVal os As Stream)

        ' *** MESSAGE DISPATCH ***
        Public MustOverride Function getSMSRequestData(ByVal msgsList As List(Of SMSComposer)) As String Implements IDataWriter.getSMSRequestData
        Public MustOverride Function getVoiceRequestData(ByVal msgsList As List(Of VoiceComposer)) As String Implements IDataWriter.getVoiceRequestData
        Public MustOverride Function getUSSDRequestData(ByVal uc As USSDComposer) As String Implements IDataWriter.getUSSDRequestData
        Public MustOverride Sub writeSMSRequest(ByVal msgsList As List(Of SMSComposer), ByVal os As Stream) Implements IDataWriter.writeSMSRequest
        Public MustOverride Sub writeVoiceRequest(ByVal msgsList As List(Of VoiceComposer), ByVal os As Stream) Implements IDataWriter.writeVoiceRequest
        Public MustOverride Sub writeUSSDRequest(ByVal uc As USSDComposer, ByVal os As Stream) Implements IDataWriter.writeUSSDRequest

        ' *** DELIVERY STATUS ***
        Public MustOverride Function getMessageDeliveryRequestData(ByVal reference As String) As String Implements IDataWriter.getMessageDeliveryRequestData
        Public MustOverride Function getDestinationsDeliveryRequestData(ByVal reference As String, ByVal messageIds As List(Of String)) As String Implements IDataWriter.getDestinationsDeliveryRequestData
        Public MustOverride Function getDestinationsData(ByVal mc As Composer) As String Implements IDataWriter.getDestinationsData
        Public MustOverride Sub writeMessageDeliveryRequest(ByVal templateId As String, ByVal os As Stream) Implements IDataWriter.writeMessageDeliveryRequest
        Public MustOverride Sub writeDestinationsDeliveryRequest(ByVal templateId As String, ByVal messageIds As List(Of String), ByVal os As Stream) Implements IDataWriter.writeDestinationsDeliveryRequest
        Public MustOverride Sub writeDestinations(ByVal mc As Composer, ByVal os As Stream) Implements IDataWriter.writeDestinations

        ' *** DISPATCH SCHEDULED ***
        Public MustOverride Function getDispatchScheduledMessageRequestData(ByVal reference As String) As String Implements IDataWriter.getDispatchScheduledMessageRequestData
        Public MustOverride Function getCancelScheduleRequestData(ByVal reference As String) As String Implements IDataWriter.getCancelScheduleRequestData
        Public MustOverride Sub writeDispatchScheduledMessageRequest(ByVal templateId As String, ByVal os As Stream) Implements IDataWriter.writeDispatchScheduledMessageRequest
        Public MustOverride Sub writeCancelScheduleRequest(ByVal templateId As String, ByVal os As Stream) Implements IDataWriter.writeCancelScheduleRequest

        ''' <summary>
        ''' The store is the format-specific sink: an XmlWriter or a StringBuilder.
        ''' </summary>
        Protected MustOverride Sub writeCommonPropertiesData(ByVal mc As Composer, ByVal store As Object)

        ''' <summary>
        ''' This overload differs from the public writeDestinations only in taking an Object store.
        ''' The compiler picks the overload from the static type of the argument, so a Stream held
        ''' in an Object variable would reach this hook and not the public one.
        ''' </summary>
        Protected MustOverride Sub writeDestinations(ByVal mc As Composer, ByVal store As Object)

        Protected MustOverride Sub writeScheduleInfoData(ByVal scheduleDateTime As Date, ByVal utcOffset As String, ByVal store As Object)

        Protected MustOverride Sub writeNotifyInfoData(ByVal url As String, ByVal accept As DataContentType, ByVal store As Object)

        ''' <summary>
        ''' The offset is optional; when given it must pass the format check in MessageUtil. The
        ''' date itself is not checked here.
        ''' </summary>
        Protected Sub validateScheduleInfo(ByVal scheduleDateTime As Date, ByVal utcOffset As String)
            ' A null or empty offset skips the check entirely, so the offset is optional. The
            ' scheduleDateTime argument plays no part in validation.
            If Not String.IsNullOrEmpty(utcOffset) Then
                If MessageUtil.isValidTimeZoneUTCOffset(utcOffset) = False Then
                    Throw New Exception("Invalid time zone UTC offset specifier.")
                End If
            End If
        End Sub

        Protected Sub validateDeliveryNotificationInfo(ByVal url As String, ByVal accept As DataContentType)
            If String.IsNullOrEmpty(url) Then
                Throw New Exception("Invalid URL for message delivery notifications.")
            End If
            ' Only DCT_XML and DCT_JSON pass, so types the factory accepts for request bodies,
            ' such as DCT_WWW_URL_ENCODED, are rejected here. Both comparisons are always
            ' evaluated, which is harmless because neither has side effects.
            If accept <> DataContentType.DCT_XML And accept <> DataContentType.DCT_JSON Then
                Throw New Exception("Unsupported content type for message delivery notifications.")
            End If
        End Sub

        Protected Sub validateScheduledMessagesLoadData(ByVal data As Dictionary(Of String, Object))
            ' The checks run in a fixed order and the first failure throws. For example, a
            ' dictionary holding only "category" passes the null and empty test, then fails at
            ' "dateFrom". Only the presence of each key is checked, so a key mapped to Nothing
            ' still passes.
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
            If data.ContainsKey("utcOffset") = False Then
                Throw New Exception("Time zone UTC offset parameter has not been set for writing scheduled messages request data.")
            End If
            If data.ContainsKey("templateId") = False Then
                Throw New Exception("Message template identifier has not been set.")
            End If
        End Sub

        Protected Function dateTimeToStr(ByVal dt As Date) As String
            ' Using the invariant culture keeps the digits, separators and calendar the same
            ' whatever the current thread culture is, so the server always gets one layout.
            Return dt.ToString(MessageUtil.getDateTimeFormatString(), CultureInfo.InvariantCulture)
        End Function

        Protected Sub writeDataRequestData(ByVal strData As String, ByVal os As Stream)
            'Write the request parameters to the output stream...
            Dim buffer As Byte() = Encoding.UTF8.GetBytes(strData)
            ' GetBytes returns no byte-order mark, so the stream receives only the encoded text.
            ' The stream is flushed but not closed; the caller still owns it and can go on writing
            ' or read the response.
            os.Write(buffer, 0, buffer.Length)
            os.Flush()
        End Sub

    End Class

End Namespace
