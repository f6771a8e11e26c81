Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Collections
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Utils
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Namespace Compose

    '
    'Base of all message composers. It holds the message text, the category, the notify URL and
    'the destinations, each kept per formatted phone number (with its country code) and per
    'message id. Phone numbers are formatted through the user data of the authentication profile.
    '
    <ComVisible(True)> _
    <Guid("C52FD218-DCC7-4E6D-988D-E372793E7805")> _
    Public MustInherit Class Composer
        Implements IComposer

#Region " Instance Members "

        '
        'Labels of the entry kept for each formatted number in _destinationsKeyMap
        '
        Protected Shared ReadOnly __DEST_COUNTRYCODE_LABEL__ As String = "countryCode"
        Protected Shared ReadOnly __DEST_LIST_LABEL__ As String = "destinations"

        '
        'Custom message ids may be as long as the GUIDs generated for scheduled messages
        '
        Protected Shared ReadOnly __MESSAGE_ID_MAX_LEN__ As Integer = 36

        ''' <summary>
        ''' Not assigned anywhere in this class; getCategory returns whatever value it holds.
        ''' </summary>
        Protected _category As MessageCategory
        ''' <summary>
        ''' The only source for number formatting and route queries. While it is Nothing, formatting
        ''' returns Nothing (or throws when asked to), the route getters return Nothing and
        ''' setDefaultNumberPrefix throws.
        ''' </summary>
        Protected _userData As UserData
        Protected _message As String

        ''' <summary>
        ''' All destination objects in the order they were added. The same objects are also indexed
        ''' by the two maps below, and every add and remove path updates all three together so they
        ''' stay in step.
        ''' </summary>
        Protected _destinations As List(Of ComposerDestination)
        ''' <summary>
        ''' An entry exists for a number only while its list holds at least one destination. The
        ''' country code is stored when the entry is first created. Later adds under the same number
        ''' do not change it.
        ''' </summary>
        Protected _destinationsKeyMap As Dictionary(Of String, Dictionary(Of String, Object))
        ''' <summary>
        ''' Only destinations that have a non-Nothing message id are indexed here, each id mapping
        ''' to one destination object.
        ''' </summary>
        Protected _messageIdsMap As Dictionary(Of String, ComposerDestination)

        ''' <summary>
        ''' notifyDeliveries treats Nothing and the empty string alike as "no delivery
        ''' notifications".
        ''' </summary>
        Protected _notifyURL As String
        Protected _notifyContentType As DataContentType

#End Region

#Region " Constructors "

        ''' <summary>
        ''' With no user data, every add that needs a route fails with NAI_REJTD_ROUTE until
        ''' setUserData supplies it.
        ''' </summary>
        Public Sub New()
            _userData = Nothing
            _message = Nothing
            _notifyURL = Nothing
            _destinations = New List(Of ComposerDestination)
            _destinationsKeyMap = New Dictionary(Of String, Dictionary(Of String, Object))
            _messageIdsMap = New Dictionary(Of String, ComposerDestination)
        End Sub

        '
        'A request built without a profile (Nothing) passes it on; the composer then has no user data
        '
        Public Sub New(ap As AuthProfile)
            ' Me.New() must run first so the three collections exist before the profile is read.
            Me.New()
            If ap IsNot Nothing Then
                _userData = ap.getUserData()
            End If
        End Sub

        ''' <summary>
        ''' Destinations already held keep the formatted numbers and country codes computed with the
        ''' earlier user data.
        ''' </summary>
        Friend Sub setUserData(ud As UserData)
            _userData = ud
        End Sub

#End Region

#Region " Message Methods "

        <ComVisible(True)> _
        Public Overridable Sub setMessage(message As String) Implements IComposer.setMessage
            _message = message
        End Sub

        <ComVisible(True)> _
        Public Function getMessage() As String Implements IComposer.getMessage
            Return _message
        End Function

        <ComVisible(True)> _
        Public Function getCategory() As MessageCategory Implements IComposer.getCategory
            Return _category
        End Function

        <ComVisible(True)> _
        Public Sub setNotifyURL(url As String, contentType As DataContentType) Implements IComposer.setNotifyURL
            _notifyURL = url
            _notifyContentType = contentType
        End Sub

        <ComVisible(True)> _
        Public Function notifyDeliveries() As Boolean Implements IComposer.notifyDeliveries
            Return Not String.IsNullOrEmpty(_notifyURL)
        End Function

        <ComVisible(True)> _
        Public Function getNotifyURLInfo() As Object() Implements IComposer.getNotifyURLInfo
            ' Returns a two-element array {url, contentType}; the content type is returned even
            ' when the URL is Nothing.
            Return New Object() {_notifyURL, _notifyContentType}
        End Function

#End Region

#Region " User Data Methods "

        '
        'Format a phone number through the user routes: {formatted number, country code}, or
        'Nothing when the number has no route or no user data has been loaded
        '
        Protected Function formatPhoneNumber(phoneNumber As String) As String()
            ' The non-throwing variant, so a missing route or missing user data comes back as
            ' Nothing.
            Return formatPhoneNumber(phoneNumber, False)
        End Function

        ''' <summary>
        ''' When throwEx is True, missing user data throws here; otherwise the flag is passed on to
        ''' UserData.formatPhoneNumber.
        ''' </summary>
        Protected Function formatPhoneNumber(phoneNumber As String, throwEx As Boolean) As String()
            If _userData Is Nothing Then
                If throwEx Then
                    Throw New Exception("User data has not been loaded for formatting phone numbers.")
                End If
                Return Nothing
            End If
            Return _userData.formatPhoneNumber(phoneNumber, throwEx)
        End Function

        <ComVisible(True)> _
        Public Function getDefaultNumberPrefix() As String Implements IComposer.getDefaultNumberPrefix
            ' Returns Nothing without user data rather than throwing, unlike
            ' setDefaultNumberPrefix below.
            If _userData Is Nothing Then Return Nothing
            Return _userData.getDefaultDialCode()
        End Function

        <ComVisible(True)> _
        Public Sub setDefaultNumberPrefix(dialCode As String) Implements IComposer.setDefaultNumberPrefix
            If _userData Is Nothing Then Throw New Exception("User data has not been loaded.")
            _userData.setDefaultDialCode(dialCode)
        End Sub

        <ComVisible(True)> _
        Public Function getDefaultDestinationCountry() As String() Implements IComposer.getDefaultDestinationCountry
            If _userData Is Nothing Then Return Nothing
            Dim defRoute As Dictionary(Of String, String) = _userData.getDefaultRouteInfo()
            ' Builds {country code, country name} from the "countryCode" and "countryName" entries
            ' of the default route.
            Return New String() {defRoute("countryCode"), defRoute("countryName")}
        End Function

        <ComVisible(False)> _
        Public Function getRouteCountries() As List(Of String()) Implements IComposer.getRouteCountries
            If _userData Is Nothing Then Return Nothing
            Return _userData.getRouteCountries()
        End Function

        <ComVisible(True)> _
        Public Function getRouteCountriesEx() As Object Implements IComposer.getRouteCountriesEx
            ' COM-visible wrapper: the generic List cannot be exposed to COM, so the same list is
            ' returned typed as Object.
            Return getRouteCountries()
        End Function

        <ComVisible(True)> _
        Public Function getDefaultTimeZone() As String() Implements IComposer.getDefaultTimeZone
            If _userData Is Nothing Then Return Nothing
            Return _userData.getDefaultTimeZone()
        End Function

#End Region

#Region " Destination Add Methods "

        <ComVisible(False)> _
        Public Overridable Function addDestination(phoneNumber As String) As NumberAddInfo Implements IComposer.addDestination
            ' .NET callers adding a single number get exceptions by default. The collection
            ' overloads instead default to False and count rejections.
            Return addDestination(phoneNumber, True)
        End Function

        <ComVisible(False)> _
        Public Overridable Function addDestination(phoneNumber As String, throwEx As Boolean) As NumberAddInfo Implements IComposer.addDestination
            Dim messageId As String = Nothing
            ' A Nothing id means the destination carries no custom message id and is left out of
            ' _messageIdsMap.
            Return addDestination(phoneNumber, throwEx, messageId)
        End Function

        <ComVisible(False)> _
        Public Overridable Function addDestination(phoneNumber As String, messageId As String) As NumberAddInfo Implements IComposer.addDestination
            Return addDestination(phoneNumber, True, messageId)
        End Function

        '
        'Add a non-personalised destination: the number must be valid, carry an acceptable custom
        'id, have a route and not be in the list yet. It is added for writing (DM_ADD).
        '
        <ComVisible(False)> _
        Public Overridable Function addDestination(phoneNumber As String, throwEx As Boolean, messageId As String) As NumberAddInfo Implements IComposer.addDestination
            ' The checks run in a fixed order: number validity, custom id, route, then duplicate.
            ' The first failure decides the code. For example, an invalid number with an id
            ' already in use returns NAI_REJTD_INVALID.
            If Not PhoneUtil.isValidPhoneNumber(phoneNumber) Then
                If throwEx Then Throw New Exception(String.Format("Invalid phone number '{0}' for adding message destination.", phoneNumber))
                Return NumberAddInfo.NAI_REJTD_INVALID
            End If

            Dim addInfo As NumberAddInfo = validateCustomMessageId(messageId, throwEx)
            If addInfo <> NumberAddInfo.NAI_OK Then Return addInfo

            ' The non-throwing formatter is used even when throwEx is True, so a route failure
            ' raises this method's own message instead.
            Dim cpfx As String() = formatPhoneNumber(phoneNumber)
            If cpfx Is Nothing Then
                If throwEx Then Throw New Exception(String.Format("Phone number '{0}' is invalid or not allowed on registered routes.", phoneNumber))
                Return NumberAddInfo.NAI_REJTD_ROUTE
            End If

            ' Duplicates are detected on the formatted number, so two spellings that format to the
            ' same number count as one destination.
            If formattedDestinationExists(cpfx(0)) Then
                If throwEx Then Throw New Exception(String.Format("Phone number '{0}' already exists in the destinations list.", cpfx(0)))
                Return NumberAddInfo.NAI_REJTD_EXISTS
            End If

            ' cpfx(1), the country code, is kept in the number's entry for getDestinationCountry.
            addDestination(createComposerDestination(cpfx(0), messageId, DestinationMode.DM_ADD, Nothing), cpfx(1))
            Return NumberAddInfo.NAI_OK
        End Function

        '
        'Add a destination whose number has already been validated and formatted; the same
        'number may be held more than once (personalised messages)
        '
        Protected Function addDestination(phoneNumber As String, countryCode As String, messageId As String, data As Object) As NumberAddInfo
            ' No validity, id or duplicate check happens here. The caller must pass an already
            ' formatted number and an id that validateCustomMessageId accepted. Each call for the
            ' same number appends one more destination under the same key.
            addDestination(createComposerDestination(phoneNumber, messageId, DestinationMode.DM_ADD, data), countryCode)
            Return NumberAddInfo.NAI_OK
        End Function

        '
        'Register a destination object in the list, under its number and under its message id
        '
        Protected Sub addDestination(cd As ComposerDestination, Optional countryCode As String = Nothing)
            Dim phoneNumber As String = cd.getPhoneNumber()
            ' The entry, and with it the country code, is created only on the first destination
            ' for this number. The countryCode argument of later calls for the same number is
            ' ignored.
            If Not _destinationsKeyMap.ContainsKey(phoneNumber) Then
                Dim entry As New Dictionary(Of String, Object)
                entry.Add(__DEST_COUNTRYCODE_LABEL__, countryCode)
                entry.Add(__DEST_LIST_LABEL__, New List(Of ComposerDestination))
                _destinationsKeyMap.Add(phoneNumber, entry)
            End If
            ' The entry is created above before this call, so getMappedDestinations returns the
            ' live list and not a detached empty one.
            getMappedDestinations(phoneNumber).Add(cd)
            _destinations.Add(cd)
            If cd.getMessageId() IsNot Nothing Then
                ' The indexer assignment replaces any destination already mapped to this id.
                ' Public add paths avoid this by rejecting ids that messageIdExists reports.
                _messageIdsMap(cd.getMessageId()) = cd
            End If
        End Sub

        <ComVisible(True)> _
        Public Function addDestinationEx(phoneNumber As String, Optional throwEx As Boolean = True) As NumberAddInfo Implements IComposer.addDestinationEx
            Return addDestination(phoneNumber, throwEx)
        End Function

        <ComVisible(True)> _
        Public Function addDestinationWithId(phoneNumber As String, messageId As String, Optional throwEx As Boolean = True) As NumberAddInfo Implements IComposer.addDestinationWithId
            Return addDestination(phoneNumber, throwEx, messageId)
        End Function

        '
        'Add the phone numbers found in a text; invalid ones are silently ignored
        '
        <ComVisible(True)> _
        Public Function addDestinationsFromTextStream(str As String) As Integer Implements IComposer.addDestinationsFromTextStream
            ' A Nothing result from extraction yields 0. Each number is added with throwEx False,
            ' so rejected numbers are simply not counted.
            Dim phoneNumbers As List(Of String) = PhoneUtil.extractPhoneNumbers(str)
            If phoneNumbers Is Nothing Then Return 0
            Return addDestinationsFromCollection(phoneNumbers, False)
        End Function

        <ComVisible(False)> _
        Public Function addDestinationsFromCollection(phoneNumbers As String()) As Integer Implements IComposer.addDestinationsFromCollection
            Return addDestinationsFromCollection(phoneNumbers, False)
        End Function

        <ComVisible(False)> _
        Public Function addDestinationsFromCollection(phoneNumbers As String(), throwEx As Boolean) As Integer Implements IComposer.addDestinationsFromCollection
            ' The array is copied into a List so that all overloads share the one loop below.
            Return addDestinationsFromCollection(New List(Of String)(phoneNumbers), throwEx)
        End Function

        <ComVisible(False)> _
        Public Function addDestinationsFromCollection(phoneNumbers As List(Of String)) As Integer Implements IComposer.addDestinationsFromCollection
            Return addDestinationsFromCollection(phoneNumbers, False)
        End Function

        '
        'Add each phone number and count those that were added
        '
        <ComVisible(False)> _
        Public Function addDestinationsFromCollection(phoneNumbers As List(Of String), throwEx As Boolean) As Integer Implements IComposer.addDestinationsFromCollection
            ' Example: three numbers with the second already held and throwEx False returns 2.
            ' With throwEx True, the first rejection throws and numbers added before it stay in
            ' the list.
            Dim added As Integer = 0
            For Each phoneNumber As String In phoneNumbers
                If addDestination(phoneNumber, throwEx) = NumberAddInfo.NAI_OK Then
                    added += 1
                End If
            Next
            Return added
        End Function

        <ComVisible(True)> _
        Public Function addDestinationsFromCollectionEx(phoneNumbers As String(), Optional throwEx As Boolean = False) As Integer Implements IComposer.addDestinationsFromCollectionEx
            Return addDestinationsFromCollection(phoneNumbers, throwEx)
        End Function

        '
        'Check a custom message id: Nothing means no custom id; otherwise it must be 1 to
        '__MESSAGE_ID_MAX_LEN__ letters, digits, '-' or '_' and not be in use yet
        '
        Protected Function validateCustomMessageId(messageId As String, throwEx As Boolean) As NumberAddInfo
            ' Nothing is accepted as "no custom id", while an empty string fails the length check
            ' below.
            If messageId Is Nothing Then Return NumberAddInfo.NAI_OK

            ' A 37-character id returns NAI_REJTD_MSGID_LENGTH; 36 characters is the longest
            ' accepted.
            If messageId.Length = 0 OrElse messageId.Length > __MESSAGE_ID_MAX_LEN__ Then
                If throwEx Then Throw New Exception(String.Format("Custom message identifier must have 1 to {0} characters.", __MESSAGE_ID_MAX_LEN__))
                Return NumberAddInfo.NAI_REJTD_MSGID_LENGTH
            End If

            ' Only ASCII letters, digits, '_' and '-' are allowed, so an id such as "order 7",
            ' containing a space, gives NAI_REJTD_MSGID_INVALID.
            If Not Regex.IsMatch(messageId, "^[a-zA-Z0-9_\-]+$") Then
                If throwEx Then Throw New Exception(String.Format("Invalid custom message identifier '{0}'.", messageId))
                Return NumberAddInfo.NAI_REJTD_MSGID_INVALID
            End If

            ' Uniqueness is checked only against ids currently held, so the id of a removed
            ' destination can be used again.
            If messageIdExists(messageId) Then
                If throwEx Then Throw New Exception(String.Format("Message identifier '{0}' already exists.", messageId))
                Return NumberAddInfo.NAI_REJTD_MSGID_EXISTS
            End If

            Return NumberAddInfo.NAI_OK
        End Function

        Protected Function createComposerDestination(phoneNumber As String, messageId As String, mode As DestinationMode, data As Object, Optional scheduled As Boolean = False) As ComposerDestination
            ' The destination is built from the key/value map produced by the overridable
            ' createDestinationMap.
            Return ComposerDestination.create(createDestinationMap(phoneNumber, messageId, mode, data, scheduled))
        End Function

        ''' <summary>
        ''' Overridable, so a derived composer can add entries. The keys used here are destMode,
        ''' phoneNumber, messageId, data and scheduled.
        ''' </summary>
        Protected Overridable Function createDestinationMap(phoneNumber As String, messageId As String, mode As DestinationMode, data As Object, scheduled As Boolean) As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)() From {
                {"destMode", mode}, {"phoneNumber", phoneNumber}, {"messageId", messageId}, {"data", data}, {"scheduled", scheduled}
            }
        End Function

#End Region

#Region " Destination Query Methods "

        <ComVisible(True)> _
        Public Function getDestinations() As ComposerDestinationsList Implements IComposer.getDestinations
            ' Each call builds a new ComposerDestinationsList from _destinations.
            Return New ComposerDestinationsList(_destinations)
        End Function

        <ComVisible(True)> _
        Public Function getDestinationsCount() As Integer Implements IComposer.getDestinationsCount
            ' Counts destination objects, not distinct numbers: a personalised number held twice
            ' counts 2.
            Return _destinations.Count
        End Function

        <ComVisible(True)> _
        Public Function destinationExists(phoneNumber As String) As Boolean Implements IComposer.destinationExists
            ' The input is formatted first so that the lookup matches however the caller spelled
            ' the number. An unroutable number, or no user data, gives False.
            Dim cpfx As String() = formatPhoneNumber(phoneNumber)
            Return cpfx IsNot Nothing AndAlso formattedDestinationExists(cpfx(0))
        End Function

        <ComVisible(True)> _
        Public Function messageIdExists(messageId As String) As Boolean Implements IComposer.messageIdExists
            ' Nothing and the empty string return False without a map lookup.
            Return Not String.IsNullOrEmpty(messageId) AndAlso _messageIdsMap.ContainsKey(messageId)
        End Function

        <ComVisible(True)> _
        Public Function getDestinationCountry(phoneNumber As String) As String Implements IComposer.getDestinationCountry
            Dim cpfx As String() = formatPhoneNumber(phoneNumber)
            If cpfx Is Nothing Then Return Nothing
            ' Returns the country code stored when the number was first added, not a freshly
            ' computed one.
            Return getDestinationCountryCode(cpfx(0))
        End Function

        <ComVisible(True)> _
        Public Function getMessageId(phoneNumber As String) As String Implements IComposer.getMessageId
            Dim cpfx As String() = formatPhoneNumber(phoneNumber)
            If cpfx Is Nothing OrElse Not formattedDestinationExists(cpfx(0)) Then Return Nothing
            ' When several destinations share the number, only the first one's id is returned. The
            ' result is Nothing when that destination has no custom id.
            Return getMappedDestinations(cpfx(0))(0).getMessageId()
        End Function

        <ComVisible(True)> _
        Public Function getDestinationWriteMode(phoneNumber As String) As DestinationMode Implements IComposer.getDestinationWriteMode
            ' Throws for an unknown number instead of returning a default mode.
            If Not destinationExists(phoneNumber) Then
                Throw New Exception(String.Format("Phone number '{0}' does not exist in the destinations list.", phoneNumber))
            End If
            ' Like getMessageId, reports the write mode of the first destination held under the
            ' number.
            Return getMappedDestinations(formatPhoneNumber(phoneNumber)(0))(0).getWriteMode()
        End Function

        <ComVisible(True)> _
        Public Function getDestinationWriteModeById(messageId As String) As DestinationMode Implements IComposer.getDestinationWriteModeById
            ' Nothing and the empty string also fail this check and throw.
            If Not messageIdExists(messageId) Then
                Throw New Exception(String.Format("Message identifier '{0}' does not exist.", messageId))
            End If
            Return _messageIdsMap(messageId).getWriteMode()
        End Function

        Protected Function formattedDestinationExists(formattedPhoneNumber As String) As Boolean
            ' Expects the already formatted key; raw input has to pass through formatPhoneNumber
            ' first.
            Return _destinationsKeyMap.ContainsKey(formattedPhoneNumber)
        End Function

        '
        'The destinations held for a formatted number (the live list; empty when there are none)
        '
        Protected Function getMappedDestinations(formattedPhoneNumber As String) As List(Of ComposerDestination)
            ' For an unknown number the result is a new empty list. Adding to it registers
            ' nothing, which is why addDestination creates the entry first.
            If Not formattedDestinationExists(formattedPhoneNumber) Then Return New List(Of ComposerDestination)
            Return DirectCast(_destinationsKeyMap(formattedPhoneNumber)(__DEST_LIST_LABEL__), List(Of ComposerDestination))
        End Function

        '
        'A copy of the destinations held for a formatted number, safe to remove from
        '
        Protected Function getComposerDestinations(formattedPhoneNumber As String) As List(Of ComposerDestination)
            ' The copy is needed because removeDestination edits the live list. Enumerating the
            ' live list while removing would make the For Each throw InvalidOperationException.
            Return New List(Of ComposerDestination)(getMappedDestinations(formattedPhoneNumber))
        End Function

        Protected Function getDestinationCountryCode(formattedPhoneNumber As String) As String
            If Not formattedDestinationExists(formattedPhoneNumber) Then Return Nothing
            Return CStr(_destinationsKeyMap(formattedPhoneNumber)(__DEST_COUNTRYCODE_LABEL__))
        End Function

        Protected Function getComposerDestinationById(messageId As String) As ComposerDestination
            If Not messageIdExists(messageId) Then Return Nothing
            Return _messageIdsMap(messageId)
        End Function

#End Region

#Region " Destination Remove/Update Methods "

        '
        'Remove every destination held for the phone number; one with a message id goes by its id,
        'so that a loaded scheduled destination is marked for deletion
        '
        <ComVisible(True)> _
        Public Function removeDestination(phoneNumber As String) As Boolean Implements IComposer.removeDestination
            ' Returns False for an unknown or unformattable number. Otherwise every destination
            ' under it is processed and True is returned.
            If Not destinationExists(phoneNumber) Then Return False
            For Each cd As ComposerDestination In getComposerDestinations(formatPhoneNumber(phoneNumber)(0))
                ' A destination with an id goes through the overridable removeDestinationById so
                ' that derived behaviour applies. If that returns False, the object is removed
                ' directly.
                If cd.getMessageId() Is Nothing OrElse Not removeDestinationById(cd.getMessageId()) Then removeDestination(cd)
            Next
            Return True
        End Function

        <ComVisible(True)> _
        Public Overridable Function removeDestinationById(messageId As String) As Boolean Implements IComposer.removeDestinationById
            ' An unknown id returns False rather than throwing.
            If Not messageIdExists(messageId) Then Return False
            Return removeDestination(_messageIdsMap(messageId))
        End Function

        '
        'Take a destination object out of the list and both maps
        '
        Protected Function removeDestination(cd As ComposerDestination) As Boolean
            ' If the object is not in _destinations, nothing else is touched and False is
            ' returned, so the maps are changed only for held destinations.
            If cd Is Nothing OrElse Not _destinations.Remove(cd) Then Return False

            Dim phoneNumber As String = cd.getPhoneNumber()
            Dim mapped As List(Of ComposerDestination) = getMappedDestinations(phoneNumber)
            mapped.Remove(cd)
            ' The key is dropped when its last destination leaves. This keeps
            ' formattedDestinationExists accurate, and a later add rebuilds the entry with a new
            ' country code.
            If mapped.Count = 0 Then _destinationsKeyMap.Remove(phoneNumber)

            Dim messageId As String = cd.getMessageId()
            ' The id mapping is removed only when it points at this exact object, so another
            ' destination that holds the same id keeps its mapping.
            If messageId IsNot Nothing AndAlso _messageIdsMap.ContainsKey(messageId) AndAlso _messageIdsMap(messageId) Is cd Then
                _messageIdsMap.Remove(messageId)
            End If
            Return True
        End Function

        ''' <summary>
        ''' The number argument is not used; each listed object is removed by itself and the results
        ''' are ignored.
        ''' </summary>
        Protected Sub removeDestinationsList(formattedPhoneNumber As String, destinations As List(Of ComposerDestination))
            For Each cd As ComposerDestination In destinations
                removeDestination(cd)
            Next
        End Sub

        <ComVisible(True)> _
        Public Function updateDestination(prePhoneNumber As String, newPhoneNumber As String) As Boolean Implements IComposer.updateDestination
            ' validateDestinationUpdate throws on any problem, so both formatted arrays are always
            ' present when it returns.
            Dim params As Dictionary(Of String, Object) = validateDestinationUpdate(prePhoneNumber, newPhoneNumber)
            Dim preNumber As String = DirectCast(params("pre"), String())(0)
            Dim newNumber As String = DirectCast(params("new"), String())(0)

            Dim updated As Boolean = False
            ' Iterates a copy, since each move removes the destination from the old number's live
            ' list. The result is True if at least one destination moved.
            For Each cd As ComposerDestination In getComposerDestinations(preNumber)
                If updateDestination(cd, newNumber) Then updated = True
            Next
            Return updated
        End Function

        <ComVisible(True)> _
        Public Overridable Function updateDestinationById(messageId As String, phoneNumber As String) As Boolean Implements IComposer.updateDestinationById
            ' An unknown id returns False, while an invalid, unroutable or already held new number
            ' throws.
            If Not messageIdExists(messageId) Then Return False
            If Not PhoneUtil.isValidPhoneNumber(phoneNumber) Then
                Throw New Exception("Invalid phone number for updating message destination.")
            End If

            ' cpfx is indexed without a Nothing check, so this path depends on the throwing
            ' variant raising an exception instead of returning Nothing.
            Dim cpfx As String() = formatPhoneNumber(phoneNumber, True)
            If formattedDestinationExists(cpfx(0)) Then
                Throw New Exception(String.Format("Phone number '{0}' already exists in the destinations list.", cpfx(0)))
            End If
            Return updateDestination(_messageIdsMap(messageId), cpfx(0))
        End Function

        '
        'Check both numbers of an update: {"pre": formatted previous, "new": formatted new}
        '
        Protected Overridable Function validateDestinationUpdate(prePhoneNumber As String, newPhoneNumber As String) As Dictionary(Of String, Object)
            ' Both numbers use the throwing formatter, so an unroutable number, or missing user
            ' data, raises an exception before the existence checks.
            Dim pcpfx As String() = formatPhoneNumber(prePhoneNumber, True)
            Dim ncpfx As String() = formatPhoneNumber(newPhoneNumber, True)

            If Not formattedDestinationExists(pcpfx(0)) Then
                Throw New Exception(String.Format("Phone number '{0}' does not exist in destinations list.", pcpfx(0)))
            End If
            ' The new number must not be held already, so an update never merges two numbers.
            ' Passing the same number as both previous and new throws here with "already exists".
            If formattedDestinationExists(ncpfx(0)) Then
                Throw New Exception(String.Format("Phone number '{0}' already exists in the destinations list.", ncpfx(0)))
            End If

            ' The full {formatted number, country code} arrays are returned; updateDestination
            ' reads element 0 of each.
            Return New Dictionary(Of String, Object)() From {{"pre", pcpfx}, {"new", ncpfx}}
        End Function

        '
        'Replace the number of a destination, keeping its id, data and scheduled flag; a
        'destination already scheduled is written back as an update
        '
        Protected Function updateDestination(cd As ComposerDestination, newFormattedPhone As String) As Boolean
            ' The write mode is kept, except that a scheduled destination is switched to DM_UPDATE
            ' so the change is written over the existing entry.
            Dim mode As DestinationMode = cd.getWriteMode()
            If cd.isScheduled() Then mode = DestinationMode.DM_UPDATE

            ' The already formatted number is formatted again only to obtain its country code. If
            ' that gives Nothing, the new entry stores Nothing as its country code.
            Dim cpfx As String() = formatPhoneNumber(newFormattedPhone)
            Dim countryCode As String = Nothing
            If cpfx IsNot Nothing Then countryCode = cpfx(1)

            ' The replacement keeps the id, data and scheduled flag. It is built before removal,
            ' and if removal fails it is discarded and nothing changes.
            Dim nc As ComposerDestination = createComposerDestination(newFormattedPhone, cd.getMessageId(), mode, cd.getData(), cd.isScheduled())
            If Not removeDestination(cd) Then Return False
            ' Removing first frees the old number's entry and id mapping, so adding afterwards
            ' leaves the id pointing at the replacement.
            addDestination(nc, countryCode)
            Return True
        End Function

        <ComVisible(True)> _
        Public Sub clearDestinations() Implements IComposer.clearDestinations
            ' All three collections are cleared together. User data, message text and notify URL
            ' are left as they are.
            _destinations.Clear()
            _destinationsKeyMap.Clear()
            _messageIdsMap.Clear()
        End Sub

#End Region

    End Class

End Namespace
