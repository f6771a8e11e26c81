' Lists, loads, updates, cancels and dispatches scheduled messages through a remote API, turning
' XML replies into SMS or voice composer objects. Each public operation stores its filters in
' instance fields, then runs the same sequence: set the resource under message/scheduled, set a
' response content type where needed, initialise the HTTP request, write the body from a
' DataWriter, and submit. Load replies go through createMessages, which reads each message node
' and fills a new composer. Because the filter fields persist between calls, loadMessage reuses
' whatever category and UTC offset the previous call left behind.
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Build
Imports Fenvirel.Notify.Response
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Utils
Imports Fenvirel.Notify.Collections
Imports System.Xml

Namespace Request


    ''' <summary>
    ''' Exposed to COM; the Date? overloads of loadMessages are hidden from COM, so COM clients use
    ''' loadMessagesEx instead.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("9EF94BBC-2BD6-4901-90BE-451172B510F6")>
    <System.Runtime.InteropServices.ProgId("Notify.ScheduledMessageRequest")>
Public NotInheritable Class ScheduledMessageRequest
    Inherits NotifyRequest

    ''' <summary>
    ''' Every endpoint is built from this prefix, for example message/scheduled/load or
    ''' message/scheduled/cancel.
    ''' </summary>
    Private Shared ReadOnly _baseResource As String = "message/scheduled"
    Private _category As MessageCategory
    Private _templateId As String
    ''' <summary>
    ''' The from and to bounds must both have values or both be empty; validateDates enforces this
    ''' before a list load.
    ''' </summary>
    Private _fromDateTime As Date?
    Private _toDateTime As Date?
    ''' <summary>
    ''' Holds Nothing unless the caller passed a non-empty offset that MessageUtil accepted.
    ''' </summary>
    Private _utcOffset As String = Nothing

    ''' <summary>
    ''' Both constructors call init, so a new request starts with the SMS category.
    ''' </summary>
    Private Sub New()
        MyBase.New()
        init()
    End Sub

    Public Sub New(ByVal ap As AuthProfile)
        MyBase.New(ap)
        init()
    End Sub

    Private Sub init()
        _category = MessageCategory.MC_SMS
    End Sub

    ''' <summary>
    ''' For example, a from date with no to date fails the first check, while two empty values pass
    ''' both checks.
    ''' </summary>
    Private Sub validateDates()

        If _fromDateTime.HasValue And Not _toDateTime.HasValue Then
            Throw New Exception("To Date' has not been set for scheduled messages request.")
        End If

        If Not _fromDateTime.HasValue And _toDateTime.HasValue Then
            Throw New Exception("'From Date' has not been set for scheduled message request.")
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty fragment, and also when no data/messages/message node matches,
    ''' because the list is only created inside the loop.
    ''' </summary>
    Private Function createMessages(ByVal dataFragment As String) As MessageComposerList

        If String.IsNullOrEmpty(dataFragment) Then Return Nothing

        If Not MessageResponse.isValidDataFragment(dataFragment) Then Throw New Exception("Invalid response data fragment.")

        Dim xmlDoc As New XmlDocument
        ' With no resolver, loading the XML does not fetch external resources such as DTDs.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(dataFragment)

        Dim msgNodes As XmlNodeList = xmlDoc.SelectNodes("data/messages/message")
        If msgNodes Is Nothing Then Return Nothing

        Dim mcl As MessageComposerList = Nothing
        For Each nd As XmlNode In msgNodes
            Dim msgComposer As Composer = Nothing

            Dim cnd As XmlNode = nd.SelectSingleNode("category")
            If cnd Is Nothing Then Throw New Exception("Message category node was not found.")

            ' The category text must parse as an integer and match a defined MessageCategory
            ' member; otherwise an exception is thrown before any composer is built.
            Dim ci As Integer = Convert.ToInt32(cnd.InnerText)
            If Not [Enum].IsDefined(GetType(MessageCategory), ci) Then Throw New Exception("Invalid message category identifier.")
            Dim category As MessageCategory = CType(ci, MessageCategory)

            ' The reference node supplies the template identifier that later calls to cancel,
            ' dispatch or load destinations send back to the API.
            Dim tid As String = nd.SelectSingleNode("reference").InnerText
            Dim p As New Dictionary(Of String, Object)
            p.Add("templateId", tid)
            p.Add("scheduled", True)

            ' The auth profile is passed on only if one was supplied, so composers from the
            ' private constructor path get none.
            If _authProfile IsNot Nothing Then p.Add("authProfile", _authProfile)

            ' Only SMS composers receive the category entry; every other defined category falls
            ' through to a VoiceComposer.
            If category = MessageCategory.MC_SMS Then
                p.Add("category", category)
                msgComposer = SMSComposer.create(p)
                setTextMessageProperties(CType(msgComposer, SMSComposer), nd)
            Else
                msgComposer = VoiceComposer.create(p)
                setVoiceMessageProperties(CType(msgComposer, VoiceComposer), nd)
            End If

            ' Schedule, notification and sender details are shared by both composer kinds, so they
            ' are applied after the type-specific properties.
            setCommonMessageProperties(msgComposer, nd)
            If mcl Is Nothing Then mcl = New MessageComposerList
            mcl.addItem(msgComposer)

        Next

        Return mcl

    End Function

    Private Sub setTextMessageProperties(ByVal tmc As SMSComposer, ByVal msgNode As XmlNode)

        Dim msgText As String = msgNode.SelectSingleNode("text").InnerText

        Dim tmtn As XmlNode = msgNode.SelectSingleNode("type")
        ' The type must be a defined TextMessageType, and it is set before the text so the
        ' composer knows the type when setMessage runs.
        Dim tmti As Integer = Convert.ToInt32(tmtn.InnerText)
        If Not [Enum].IsDefined(GetType(TextMessageType), tmti) Then _
            Throw New Exception("Invalid text message type identifier.")
        Dim tmt As TextMessageType = CType(tmti, TextMessageType)
        tmc.setMessageType(tmt)

        Dim isPsnd As Boolean = False

        tmtn = msgNode.SelectSingleNode("isPsnd")
        If tmtn IsNot Nothing Then
            ' The comparison ignores case: "True" or "TRUE" sets the flag, while "yes", "1" or a
            ' missing node leave it False.
            If tmtn.InnerText.ToLower = "true" Then
                isPsnd = True
            End If
        End If

        tmc.setMessage(msgText, isPsnd)

        tmtn = msgNode.SelectSingleNode("wapURL")
        If tmtn IsNot Nothing Then tmc.setWapURL(tmtn.InnerText)

    End Sub

    Private Sub setVoiceMessageProperties(ByVal vmc As VoiceComposer, ByVal msgNode As XmlNode)

    End Sub

    ''' <summary>
    ''' A message without schedule/dateTime is rejected, because every scheduled message has to
    ''' carry a send time.
    ''' </summary>
    Private Sub setCommonMessageProperties(ByVal mc As MessageComposer, ByVal msgNode As XmlNode)

        Dim xnd As XmlNode = msgNode.SelectSingleNode("schedule/dateTime")
        If xnd Is Nothing Then Throw New Exception("Message schedule node was not found.")
        Dim dt As Date = MessageUtil.dateTimeStrToObject(xnd.InnerText)

        ' The offset string is passed to setScheduleDateTime together with the parsed time.
        Dim utcOffset As String = msgNode.SelectSingleNode("schedule/utcOffset").InnerText

        mc.setScheduleDateTime(dt, utcOffset)

        ' The notify/accept label is read only when a notify URL exists, and it is converted to a
        ' DataContentType for the callback.
        xnd = msgNode.SelectSingleNode("notify/url")
        If xnd IsNot Nothing Then
            Dim notifyUrl As String = xnd.InnerText
            Dim contentType As String = msgNode.SelectSingleNode("notify/accept").InnerText
            Dim dct As DataContentType = RequestUtil.getDataContentTypeFromLabel(contentType)
            mc.setNotifyURL(notifyUrl, dct)
        End If

        xnd = msgNode.SelectSingleNode("sender")
        If xnd IsNot Nothing Then mc.setSender(xnd.InnerText)

    End Sub

    Private Function prepareLoadData() As Dictionary(Of String, Object)

        Dim p As New Dictionary(Of String, Object)
        Dim cat As Object = Nothing
        ' Any category other than SMS or voice is sent as Nothing rather than as its value.
        If _category = MessageCategory.MC_SMS OrElse _category = MessageCategory.MC_VOICE Then cat = _category
        p.Add("category", cat)
        p.Add("dateFrom", _fromDateTime)
        p.Add("dateTo", _toDateTime)
        p.Add("utcOffset", _utcOffset)
        p.Add("templateId", _templateId)

        Return p

    End Function

    Private Function loadScheduled() As MessageComposerList

        ' The reply is requested as gzipped binary XML, which createMessages then parses from the
        ' data fragment.
        setRequestResource(String.Format("{0}/load", _baseResource))
        setResponseContentType(DataContentType.DCT_GZBIN_XML)

        initHttpRequest()
        Dim dw As DataWriter = createDataWriter()
        writeRequestStreamData(dw.getScheduledMessagesLoadRequestData(prepareLoadData()))
        Dim r As APIResponse = submit()

        Return createMessages(r.getDataFragment())

    End Function

    ''' <summary>
    ''' Both bounds are Date.MinValue wrapped in Date?, so each one has a value and validateDates
    ''' accepts the pair.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function loadMessages(ByVal category As MessageCategory) As MessageComposerList

        Dim fromDate As Date = Date.MinValue
        Dim toDate As Date = Date.MinValue
        Return loadMessages(category, fromDate, toDate)

    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function loadMessages(ByVal category As MessageCategory, ByVal fromDate As Date?, ByVal toDate As Date?) As MessageComposerList

        Return loadMessages(category, fromDate, toDate, Nothing)

    End Function

    ''' <summary>
    ''' Sets every list filter and clears any template identifier left by loadMessage, so a list
    ''' load never narrows to one template.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function loadMessages(ByVal category As MessageCategory, ByVal fromDate As Date?, ByVal toDate As Date?, ByVal utcOffset As String) As MessageComposerList

        _category = category
        _templateId = Nothing
        _fromDateTime = fromDate
        _toDateTime = toDate

        ' An empty or Nothing offset clears the stored offset instead of being validated.
        If Not String.IsNullOrEmpty(utcOffset) Then
            If Not MessageUtil.isValidTimeZoneUTCOffset(utcOffset) Then Throw New Exception("Invalid UTC offset for loading scheduled messages.")
            _utcOffset = utcOffset
        Else
            _utcOffset = Nothing
        End If

        validateDates()
        Return loadScheduled()

    End Function

    ''' <summary>
    ''' COM callers pass dates as OLE Automation doubles; the default of 0 still converts to a real
    ''' Date, so both bounds always have values here.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function loadMessagesEx(ByVal category As MessageCategory,
                                   Optional ByVal fromDate As Double = 0,
                                   Optional ByVal toDate As Double = 0,
                                   Optional ByVal utcOffset As String = Nothing) As MessageComposerList

        Return loadMessages(category, Date.FromOADate(fromDate), Date.FromOADate(toDate), utcOffset)

    End Function

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function loadMessage(ByVal templateId As String) As Composer

        If String.IsNullOrEmpty(templateId) Then Throw New Exception("Invalid identifier for loading scheduled message.")

        ' Clears both date bounds so the load filters only by template; the category and offset
        ' from the previous call stay as they were.
        _templateId = templateId
        _fromDateTime = New Date?
        _toDateTime = New Date?
        Dim mcl As MessageComposerList = loadScheduled()
        ' Returns only the first composer; any further matches in the reply are ignored.
        If mcl Is Nothing Then Return Nothing
        If mcl.getCount() = 0 Then Return Nothing
        Return mcl.getItem(0)

    End Function

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function loadDestinations(ByVal mc As MessageComposer) As Integer

        If mc Is Nothing Then Throw New Exception("Invalid message object reference for loading destinations.")

        ' For an SMS composer, the message text must already be loaded, for example through
        ' loadMessage, before its destinations are fetched.
        If TypeOf mc Is SMSComposer AndAlso String.IsNullOrEmpty(CType(mc, SMSComposer).getMessage()) Then _
            Throw New Exception("Message text must be loaded before loading destinations for text messages.")

        Dim templateId As String = mc.getTemplateId()

        If String.IsNullOrEmpty(templateId) Then Throw New Exception("Invalid template identifier for loading scheduled message destinations.")
        setRequestResource(String.Format("{0}/destinations/load", _baseResource))
        setResponseContentType(DataContentType.DCT_GZBIN_XML)

        initHttpRequest()
        Dim dw As DataWriter = createDataWriter()
        writeRequestStreamData(dw.getScheduledMessageDestinationsLoadRequestData(templateId))
        Dim r As APIResponse = MyBase.submit()

        ' The reply fragment fills the given composer's destinations, and the integer returned by
        ' populateScheduledDestinations is passed back unchanged.
        Return MessageComposer.populateScheduledDestinations(mc, r.getDataFragment())

    End Function

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function updateMessage(ByVal mc As MessageComposer) As MessageResponse

        If mc Is Nothing Then Throw New Exception("Invalid reference to message object for updating scheduled message.")

        setRequestResource(String.Format("{0}/update", _baseResource))
        setResponseContentType(DataContentType.DCT_GZBIN_XML)

        initHttpRequest()
        Dim dw As DataWriter = createDataWriter()
        writeRequestStreamData(dw.getScheduledMessageUpdateRequestData(mc))
        Dim r As MessageResponse = MessageResponse.create(submit())
        ' Only the first report's destinations are read, and the composer is refreshed only when
        ' that list is not empty.
        Dim mdl As MessageDestinationsList = r.getReports().getItem(0).getDestinations()
        If mdl.getCount() > 0 Then mc.refreshScheduledDestinationsUpdate(mdl)
        Return r

    End Function

    ''' <summary>
    ''' Cancel and dispatch set no response content type and send just the template identifier of a
    ''' composer that reports itself as scheduled.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function cancelSchedule(ByVal mc As MessageComposer) As APIResponse

        If mc Is Nothing Then Throw New Exception("Invalid object reference for cancelling scheduled message.")
        If Not mc.isScheduled() Then Throw New Exception("The message has not been scheduled for cancelling.")

        setRequestResource(String.Format("{0}/cancel", _baseResource))
        initHttpRequest()
        Dim dw As DataWriter = createDataWriter()
        writeRequestStreamData(dw.getCancelScheduleRequestData(mc.getTemplateId()))
        Return submit()

    End Function

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function dispatchMessage(ByVal mc As MessageComposer) As APIResponse

        If mc Is Nothing Then Throw New Exception("Invalid object reference for dispatching scheduled message.")
        ' A composer that is not scheduled is rejected before any request is built.
        If Not mc.isScheduled Then Throw New Exception("Message has not been scheduled for dispatch.")

        setRequestResource(String.Format("{0}/dispatch", _baseResource))
        initHttpRequest()
        Dim dw As DataWriter = createDataWriter()
        writeRequestStreamData(dw.getDispatchScheduledMessageRequestData(mc.getTemplateId()))
        Return submit()

    End Function

End Class
End Namespace
