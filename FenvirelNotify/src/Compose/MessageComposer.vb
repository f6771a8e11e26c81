Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Collections
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Build
Imports Fenvirel.Notify.Utils
Imports System.Xml
Imports System.Runtime.InteropServices

Namespace Compose

    '
    'This class represents the core component for composing and building a message before
    'being validated and sent through the notification gateway.
    '
    <ComVisible(True)> _
    <Guid("7D019B3A-1CFA-4CAD-A8D4-BF6B59433626")> _
    <ProgId("Notify.MessageComposer")> _
    Public MustInherit Class MessageComposer
        Inherits Composer
        Implements IMessageComposer, ISchedule


#Region " Instance Members "

        '
        'A reference to a schedule object that will hold the date and time information
        'so that messages can be queued on the server for execution at the specified time
        '
        Protected _scheduler As Schedule

        '
        'Sender name or number responsible for originating the message and in most
        'cases represented as a mobile handset entity
        '
        Protected _sender As String

        '
        'Indicates whether the current message has been scheduled for sending
        '
        Protected Friend _isScheduled As Boolean

        '
        'The corresponding template identifier for the current message after it has been parsed
        '
        Protected Friend _templateId As String

#End Region

#Region " Constructors "

        '
        'Default constructor.
        '
        Public Sub New()
            _sender = Nothing
            ' A new Schedule holds no date, so schedule() returns False until a date is set.
            _scheduler = New Schedule()
            _isScheduled = False
            _templateId = Nothing
        End Sub

        '
        'Constructor used to initialize the authentication profile object.
        '
        Public Sub New(ap As AuthProfile)
            MyBase.New(ap)
            _sender = Nothing
            _scheduler = New Schedule()
            _isScheduled = False
            _templateId = Nothing
        End Sub

#End Region

#Region " Sender Info Methods "

        '
        'Set the sender name value
        '
        <ComVisible(True)> _
        Public Overridable Sub setSender(sender As String) Implements IMessageComposer.setSender
            ' Only Nothing or empty text is rejected here. The numeric sender rule is applied per
            ' country in validateDestinationSenderName.
            If String.IsNullOrEmpty(sender) Then
                Throw New Exception("Invalid message sender identifier.")
            End If
            _sender = sender
        End Sub

        '
        'Get the sender name value
        '
        <ComVisible(True)> _
        Public Function getSender() As String Implements IMessageComposer.getSender
            Return _sender
        End Function

#End Region

#Region " Template/Reference Methods "

        '
        'Get the template id value
        '
        <ComVisible(True)> _
        Public Function getTemplateId() As String Implements ISchedule.getTemplateId
            Return _templateId
        End Function

        '
        'Get the template reference id value
        '
        <ComVisible(True)> _
        Public Function getReferenceId() As String Implements ISchedule.getReferenceId
            ' Both interface members return the same template id.
            Return getTemplateId()
        End Function

#End Region

#Region " Scheduling Methods "

        '
        'Check if the message has been scheduled for sending
        '
        <ComVisible(True)> _
        Public Function schedule() As Boolean Implements ISchedule.schedule
            ' This reports whether the scheduler holds a date. isScheduled reports the
            ' _isScheduled flag, which this class only ever sets to False, so the two can differ.
            Return _scheduler.getDateTime().HasValue
        End Function

        '
        'Indicates whether the message has been scheduled for sending
        '
        <ComVisible(True)> _
        Public Function isScheduled() As Boolean Implements ISchedule.isScheduled
            Return _isScheduled
        End Function

        '
        'Get the message schedule date and time information
        '
        <ComVisible(False)> _
        Public Function getScheduleInfo() As Object() Implements ISchedule.getScheduleInfo
            ' Requires a schedule date, because .Value on an empty Nullable throws
            ' InvalidOperationException. The offset element is Nothing when the date was set
            ' without a time zone.
            Dim scheduleDateTime As DateTime = _scheduler.getDateTime().Value
            Dim utcOffset As String = _scheduler.getUTCOffset()
            Return {scheduleDateTime, utcOffset}
        End Function

#End Region

#Region " Data Validation/Formatting Methods "

        '
        'Validate the sender name with respect of its acceptance and/or permission
        'for the destination phone number
        '
        <ComVisible(True)> _
        Public Sub validateDestinationSenderName(phoneNumber As String) Implements IMessageComposer.validateDestinationSenderName
            Dim phfx As String() = formatPhoneNumber(phoneNumber)

            If phfx Is Nothing Then
                Return
            End If

            Dim cf As String = phfx(0)
            ' This only checks destinations already added, because cf is looked up in
            ' _destinationsKeyMap. It returns silently when the number cannot be formatted, no
            ' user data is loaded, or the country has no route filter. Only a filtered country can
            ' make this throw.
            If _userData Is Nothing OrElse Not formattedDestinationExists(cf) Then
                Return
            End If

            Dim countryCode As String = CStr(_destinationsKeyMap(cf)(__DEST_COUNTRYCODE_LABEL__))
            Dim routeFilters As Dictionary(Of String, Dictionary(Of String, String)) = _userData.getRouteFilters()
            If Not routeFilters.ContainsKey(countryCode) Then
                Return
            End If

            Dim filterItem As Dictionary(Of String, String) = routeFilters(countryCode)
            Dim countryName As String = filterItem("countryName").ToString()
            ' Convert.ToBoolean accepts "True" or "False" in any case and gives False for Nothing.
            ' Any other text throws FormatException.
            If Convert.ToBoolean(filterItem("registerSender")) Then
                checkSenderRegistration(countryCode, countryName)
            End If

            ' Registration is checked before the numeric rule, so an unregistered sender gets the
            ' registration error even when the numeric rule would also fail.
            If MessageUtil.isNumericSender(_sender) AndAlso Not Convert.ToBoolean(filterItem("numericSenderAllowed")) Then
                Throw New Exception(String.Format("Numeric message sender are not allowed in sending messages to {0}.", countryName))
            End If
        End Sub

#End Region

#Region " Sender Registration Check Methods "

        '
        'Check whether the sender name has been registered and permitted to send
        'messages on the given destination based on its country code
        '
        <ComVisible(False)> _
        Private Sub checkSenderRegistration(countryCode As String, countryName As String)
            '
            'Sender names are logically grouped by their respective message
            'categories, hence the initial starting point is the message
            'category object
            '
            Dim senderCategories As Dictionary(Of String, Object) = _userData.getMessageSenders()
            Dim categoryLabel As String = CStr(MessageUtil.getMessageCategoryLabel(Me._category))
            Dim regdSenderFound As Boolean = False

            ' A missing category gets the message that asks the user to request the sender. A
            ' category present without a matching entry gets the shorter message below.
            If (senderCategories Is Nothing OrElse Not senderCategories.ContainsKey(categoryLabel)) Then
                Throw New Exception(String.Format("Message sender name '{0}' is not permitted for sending messages to {1}. Please make a request from your account.", _sender, countryName))
            End If

            '
            'Proceed to check the sender list for the given message category and
            'see if the sender name 
            '
            Dim senderList As Dictionary(Of String, Dictionary(Of String, Object)) = DirectCast(senderCategories(categoryLabel), Dictionary(Of String, Dictionary(Of String, Object)))
            For Each sender As String In senderList.Keys
                Dim senderInfo As Dictionary(Of String, Object) = senderList(sender)

                ' Case sensitivity is set per registered entry, so the same sender text can match
                ' one entry and miss another.
                Dim senderCaseSensitive As Boolean = CBool(senderInfo("sensitive"))
                Dim senderCountryCodes As String() = DirectCast(senderInfo("countryCodes"), String())

                '
                'If sender name match is true then proceed to check the country code
                'associated with the sender name
                '
                If isMessageSenderMatch(sender, senderCaseSensitive) AndAlso senderCountryCodeExists(senderCountryCodes, countryCode) Then
                    regdSenderFound = True
                    Exit For
                End If
            Next

            '
            'Check if sender name was found in the list of registered senders
            'for sending message for the specified message category and destination
            'country code
            '
            If Not regdSenderFound Then
                Throw New Exception(String.Format("Message sender '{0}' is not permitted for sending messages to {1}.", _sender, countryName))
            End If
        End Sub

        '
        'Check whether the test country code exists in the list of country codes,
        'ignoring case
        '
        Private Function senderCountryCodeExists(countryCodes As String(), testCode As String) As Boolean
            ' countryCodes must not be Nothing, since For Each over Nothing throws
            ' NullReferenceException.
            For Each cc As String In countryCodes
                If cc.ToLower().Equals(testCode.ToLower()) Then
                    Return True
                End If
            Next

            Return False
        End Function

        '
        'Check whether the sender name match is affected by its case setting,
        'hence the default is case sensitive
        '
        Private Function isMessageSenderMatch(testSender As String, caseSensitive As Boolean) As Boolean
            If caseSensitive Then
                ' _sender must already be set, otherwise this throws NullReferenceException.
                Return _sender.Equals(testSender)
            Else
                Return _sender.ToLower().Equals(testSender.ToLower())
            End If
        End Function

#End Region

#Region " Scheduling Methods "

        '
        'Reset which destinations have been recently updated for execution
        'and that are determined from the values within the collection
        '
        Friend Sub refreshScheduledDestinationsUpdate(destsList As MessageDestinationsList) Implements ISchedule.refreshScheduledDestinationsUpdate
            Dim status As DestinationStatus

            '
            'Guard against invalid or null object references
            '
            If destsList Is Nothing Then
                Throw New Exception("Invalid object reference to message destinations collection.")
            End If

            '
            'Check first if the message has been scheduled for sending
            '
            If Not isScheduled() Then
                Throw New Exception("The message has not been scheduled for refreshing updated destinations.")
            End If

            '
            'Loop through each item of the collection and reset each destinations
            'based on their status property value
            '
            For Each md As MessageDestination In destsList
                status = md.getStatus()
                If status = DestinationStatus.DS_SCHEDULE_DELETED Then
                    removeMessageDestination(md)
                Else
                    resetScheduledDestination(md.getMessageId())
                End If
            Next
        End Sub

        '
        'Reset the destination being managed for redelivery or change in action menu
        '
        <ComVisible(False)> _
        Private Sub resetScheduledDestination(messageId As String)
            '
            'Validate the message identifier
            '
            If String.IsNullOrEmpty(messageId) Then
                Throw New Exception("Invalid message identifier for resetting destination mode.")
            ElseIf Not _messageIdsMap.ContainsKey(messageId) Then
                Throw New Exception(String.Format("Message identifier '{0} does not exist.", messageId))
            End If

            '
            'Extract the relevant information and perform logic for setting back
            'destination mode
            '
            Dim cs As ComposerDestination = getComposerDestinationById(messageId)
            Dim phoneNum As String = cs.getPhoneNumber()
            Dim data As Object = cs.getData()
            Dim mode As DestinationMode = DestinationMode.DM_NONE

            '
            'Create a new composer destination object and replace the previous
            'one associated after its cleared
            '
            Dim nc As ComposerDestination = createComposerDestination(phoneNum, messageId, mode, data, True)

            Dim cpfx As String() = formatPhoneNumber(phoneNum)
            Dim countryCode As String = Nothing
            ' When the number cannot be formatted the destination is added with a Nothing country
            ' code.
            If cpfx IsNot Nothing Then
                countryCode = cpfx(1)
            End If

            '
            'Remove the old composer destination object and add the new one
            '
            removeDestination(cs)
            addDestination(nc, countryCode)
        End Sub

        '
        'Set the schedule date and time without passing any region and city values
        '
        <ComVisible(False)> _
        Public Sub setScheduleDateTime(dateTime As System.Nullable(Of DateTime)) Implements ISchedule.setScheduleDateTime
            _scheduler.setScheduleDateTime(dateTime)
        End Sub

        '
        'Set the schedule date and time by passing in the corresponding time zone Utc offset
        '
        <ComVisible(False)> _
        Public Sub setScheduleDateTime(dateTime As DateTime, utcOffset As String) Implements ISchedule.setScheduleDateTime
            _scheduler.setScheduleDateTime(dateTime, utcOffset)
        End Sub

        '
        'Set the schedule date and time by passing in the corresponding time zone information
        'including the region and city
        '
        <ComVisible(False)> _
        Public Sub setScheduleDateTime(dateTime As DateTime, region As String, city As String) Implements ISchedule.setScheduleDateTime
            _scheduler.setScheduleDateTime(dateTime, region, city)
        End Sub

        '
        'Set the schedule date and time
        '
        <ComVisible(True)> _
        Public Sub setScheduleDateTimeEx(dateTime As Double, Optional p1 As String = Nothing, Optional p2 As String = Nothing) Implements ISchedule.setScheduleDateTimeEx
            _scheduler.setScheduleDateTimeEx(dateTime, p1, p2)
        End Sub

        '
        'Read a collection of message destination objects and populate the
        'composer target list with each destination object reconstructed from
        'the collection
        '
        <ComVisible(False)> _
        Friend Overloads Shared Function populateScheduledDestinations(mc As MessageComposer, data As Object) As Integer
            If mc Is Nothing Then
                Throw New Exception("Invalid object reference for populating scheduled message destinations.")
            ElseIf Not mc.isScheduled() Then
                Throw New Exception("Message has not been scheduled for populating scheduled destinations.")
            ElseIf data Is Nothing OrElse Not (TypeOf data Is String) Then
                Throw New Exception("Invalid data for populating message destinations.")
            End If

            ' Existing destinations are cleared first, so the list afterwards holds only what was
            ' read from data.
            mc.clearDestinations()
            Return readScheduledDestinations(mc, data)
        End Function

        '
        'Read a collection of message destination objects and populate the
        'composer target list with each destination object reconstructed from
        'the collection
        '
        Private Overloads Shared Function readScheduledDestinations(mc As MessageComposer, data As Object) As Integer
            '
            'Pass in the raw data from which we will be reading the
            'list of destination objects in the collection
            '
            Dim reader As New Build.Reader.MessageDestinationsReader()
            reader.setData(data)
            Dim destCount As Integer = 0

            '
            'Start reading until we have retrieved all message destinations
            '
            Dim destination As MessageDestination = reader.getNextItem()
            Do While destination IsNot Nothing
                Dim messageId As String = destination.getMessageId()
                Dim phoneNumber As String = destination.getPhoneNumber()
                Dim dData As Object = destination.getData()
                ' Every restored destination starts in DM_NONE with the scheduled flag set. An
                ' empty id from data receives a generated one, because createDestinationMap
                ' generates ids for scheduled messages.
                Dim mode As DestinationMode = DestinationMode.DM_NONE

                Dim cs As ComposerDestination = mc.createComposerDestination(phoneNumber, messageId, mode, dData, True)

                Dim cpfx As String() = mc.formatPhoneNumber(phoneNumber)
                Dim countryCode As String = Nothing
                If cpfx IsNot Nothing Then
                    countryCode = cpfx(1)
                End If

                mc.addDestination(cs, countryCode)
                ' Counts every item read, so three items in data return 3.
                destCount += 1
                destination = reader.getNextItem()
            Loop

            Return destCount
        End Function

#End Region

#Region " Destination Methods "

        '
        'Overloaded.
        'Create a destination map object that will hold the properties comprising
        'an individual destination target
        '
        Protected Overrides Function createDestinationMap(phoneNumber As String, messageId As String, mode As DestinationMode, data As Object, scheduled As Boolean) As Dictionary(Of String, Object)
            '
            'Should we bother generating a message identifier and embed it in the
            'destination object if the current message is not scheduled
            '
            If String.IsNullOrEmpty(messageId) AndAlso isScheduled() Then
                messageId = generateMessageId()
            End If

            Return MyBase.createDestinationMap(phoneNumber, messageId, mode, data, scheduled)
        End Function

        '
        'Generate a random GUID and check if it already exists it within the
        'messages IDs collection
        '
        Private Function generateMessageId() As String
            Dim messageId As String = String.Empty
            Dim found As Boolean = False

            ' Retries until the GUID is absent from _messageIdsMap. Uniqueness is checked only
            ' against this composer's ids.
            Do
                messageId = Guid.NewGuid().ToString()
                found = _messageIdsMap.ContainsKey(messageId)
            Loop While found

            Return messageId
        End Function

        '
        'Remove an individual message destination from the list as it was updated
        'through the gateway
        '
        Private Overloads Function removeMessageDestination(md As MessageDestination) As Boolean
            If Not isScheduled() Then
                Throw New Exception("Message destination objects can only be removed from loaded scheduled messages.")
            End If

            ' Unlike removeDestinationById, no DM_DELETE entry is added here. Returns False when
            ' the id is unknown or has no destination object.
            Dim messageId As String = md.getMessageId()
            If _messageIdsMap.ContainsKey(messageId) Then
                Dim cs As ComposerDestination = getComposerDestinationById(messageId)
                If cs IsNot Nothing Then
                    Return removeDestination(cs)
                End If
            End If

            Return False
        End Function

        '
        'Remove an individual destination from the message based on the destination
        'message id
        '
        Public Overrides Function removeDestinationById(messageId As String) As Boolean
            ' For an unscheduled message the base class handles removal, and the DM_DELETE
            ' handling below does not apply.
            If Not isScheduled() Then
                Return MyBase.removeDestinationById(messageId)
            End If

            If Not messageIdExists(messageId) Then
                Return False
            End If

            Dim cs As ComposerDestination = getComposerDestinationById(messageId)
            Dim ncs As ComposerDestination = Nothing
            '
            'Special handling of pending sending scheduled deliveries by adding a new
            'destination object with Delete (DM_DELETE) mode 
            '
            If cs.isScheduled() Then
                Dim mode As DestinationMode = DestinationMode.DM_DELETE
                ncs = createComposerDestination(cs.getPhoneNumber(), messageId, mode, Nothing, True)
            End If

            Dim countryCode As String = getDestinationCountryCode(cs.getPhoneNumber())
            removeDestination(cs)
            If ncs IsNot Nothing Then
                addDestination(ncs, countryCode)
            End If

            Return True
        End Function

        '
        'Update an individual destination contact from the message destinations list
        '
        Public Overrides Function updateDestinationById(messageId As String, phoneNumber As String) As Boolean
            If Not isScheduled() Then
                Return MyBase.updateDestinationById(messageId, phoneNumber)
            End If

            ' The phone number is validated here only for scheduled messages. The unscheduled path
            ' leaves validation to the base class.
            If String.IsNullOrEmpty(phoneNumber) OrElse Not PhoneUtil.isValidPhoneNumber(phoneNumber) Then
                Throw New Exception("Invalid phone number for updating message destination.")
            End If

            Dim cpfx As String() = formatPhoneNumber(phoneNumber, True)
            Dim fmtPhn As String = cpfx(0)
            ' Index 0 is the formatted key used for lookups, and index 1 is the country code passed
            ' to addDestination.
            Dim countryCode As String = cpfx(1)

            If messageIdExists(messageId) Then
                '
                'Make a record of the replaced phone number that we are
                'updating in the list
                '
                Dim cs As ComposerDestination = getComposerDestinationById(messageId)
                Return updateDestination(cs, fmtPhn)
            Else
                '
                'Add a new composer destination object with an update type
                '
                Dim mode As DestinationMode = DestinationMode.DM_UPDATE
                Dim nc As ComposerDestination = createComposerDestination(fmtPhn, messageId, mode, Nothing, True)
                addDestination(nc, countryCode)
                Return True
            End If
        End Function

        '
        'Validate the previous and new phone numbers for updating a destination
        '
        Protected Overrides Function validateDestinationUpdate(prePhoneNumber As String, newPhoneNumber As String) As Dictionary(Of String, Object)
            If String.IsNullOrEmpty(prePhoneNumber) Then
                Throw New Exception("Invalid reference to previous phone number for updating destination.")
            ElseIf String.IsNullOrEmpty(newPhoneNumber) Then
                Throw New Exception("Invalid reference to new phone number for updating destination.")
            End If

            Dim pcpfx As String() = formatPhoneNumber(prePhoneNumber)
            Dim ncpfx As String() = formatPhoneNumber(newPhoneNumber)

            If pcpfx Is Nothing Then
                Throw New Exception("Invalid or unsupported previous phone number for updating destination.")
            ElseIf ncpfx Is Nothing Then
                Throw New Exception("Invalid or unsupported new phone number for updating destination.")
            End If

            ' The existence and duplicate checks run only for unscheduled messages. For a
            ' scheduled message the previous number need not be in the list, and the new one may
            ' already be present.
            If Not isScheduled() Then
                If Not formattedDestinationExists(pcpfx(0)) Then
                    Throw New Exception(String.Format("Phone number '{0}' does not exist in destinations list.", pcpfx(0)))
                End If

                If formattedDestinationExists(ncpfx(0)) Then
                    Throw New Exception(String.Format("Phone number '{0}' already exists in the destinations list.", ncpfx(0)))
                End If
            End If

            ' Each key holds the whole formatted array for its number, not just the formatted
            ' string.
            Return New Dictionary(Of String, Object)() From {
                        {"pre", pcpfx}, {"new", ncpfx}
                    }

        End Function

#End Region

    End Class

End Namespace
