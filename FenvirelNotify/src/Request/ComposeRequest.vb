' Forms the base for requests that send a composed message: every message and destination member
' forwards unchanged to the Composer held in _composer, so one object both builds and sends the
' message. Subclasses must assign _composer before any forwarding call, because each call first
' runs assertComposer and throws while the field is Nothing. setAuthProfile pushes the profile's
' user data into that composer before storing the profile. The two-delegate submit attaches caller
' handlers to the progress and completion events only for one call to the parameterless submit.
Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Collections
Imports Fenvirel.Notify.Events
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Response

Namespace Request

    <ComVisible(True)> _
    <Guid("E42456A0-86B4-463d-99D1-135280B8920E")> _
    <ProgId("Notify.MessageRequest")> _
    Public MustInherit Class ComposeRequest
        Inherits NotifyRequest
        Implements IComposer


        ''' <summary>
        ''' Subclasses assign this field. It is the only store for message text, destinations and
        ''' notification settings, because this class keeps no fields of its own for them.
        ''' </summary>
        Protected _composer As Composer = Nothing


        Public Sub New()
        End Sub

        Public Sub New(ByVal ap As AuthProfile)
            MyBase.New(ap)
        End Sub

        <ComVisible(False)> _
        Protected Sub assertComposer()
            If _composer Is Nothing Then
                Throw New Exception("Invalid reference to message composer object.")
            End If
        End Sub

        ''' <summary>
        ''' The profile goes through validateAuthProfile before the composer check. The base class
        ''' stores it only after the composer has taken its user data, so a missing composer leaves
        ''' the stored profile unchanged.
        ''' </summary>
        Public Overrides Sub setAuthProfile(ap As AuthProfile)
            validateAuthProfile(ap)
            If _composer Is Nothing Then
                Throw New Exception("Composr object has not been initialised.")
            End If
            _composer.setUserData(ap.getUserData())
            MyBase.setAuthProfile(ap)
        End Sub

        <ComVisible(True)> _
        Public Function getComposer() As Composer
            ' Unlike the other accessors this one does not assert, so it returns Nothing when no
            ' composer has been set.
            Return _composer
        End Function

        <ComVisible(True)> _
        Public Overridable Sub setMessage(ByVal message As String) Implements IComposer.setMessage
            assertComposer()
            _composer.setMessage(message)
        End Sub

        <ComVisible(True)> _
        Public Function getMessage() As String Implements IComposer.getMessage
            assertComposer()
            Return _composer.getMessage
        End Function

        <ComVisible(True)> _
        Public Function getDefaultNumberPrefix() As String Implements IComposer.getDefaultNumberPrefix
            assertComposer()
            Return _composer.getDefaultNumberPrefix()
        End Function

        ''' <summary>
        ''' The typed list form is hidden from COM; COM clients call getRouteCountriesEx, which
        ''' returns the composer's data as a plain Object.
        ''' </summary>
        <ComVisible(False)> _
        Public Function getRouteCountries() As List(Of String()) Implements IComposer.getRouteCountries
            assertComposer()
            Return _composer.getRouteCountries()
        End Function

        <ComVisible(True)> _
        Public Function getRouteCountriesEx() As Object Implements IComposer.getRouteCountriesEx
            assertComposer()
            Return _composer.getRouteCountriesEx()
        End Function

        <ComVisible(True)> _
        Public Sub setDefaultNumberPrefix(ByVal dialCode As String) Implements IComposer.setDefaultNumberPrefix
            assertComposer()
            _composer.setDefaultNumberPrefix(dialCode)
        End Sub

        <ComVisible(True)> _
        Public Sub setNotifyURL(ByVal url As String, ByVal contentType As DataContentType) Implements IComposer.setNotifyURL
            assertComposer()
            _composer.setNotifyURL(url, contentType)
        End Sub

        <ComVisible(True)> _
        Public Function notifyDeliveries() As Boolean Implements IComposer.notifyDeliveries
            assertComposer()
            Return _composer.notifyDeliveries()
        End Function

        <ComVisible(True)> _
        Public Function getNotifyURLInfo() As Object() Implements IComposer.getNotifyURLInfo
            assertComposer()
            Return _composer.getNotifyURLInfo()
        End Function

        <ComVisible(True)> _
        Public Function getCategory() As MessageCategory Implements IComposer.getCategory
            assertComposer()
            Return _composer.getCategory()
        End Function

        <ComVisible(True)> _
        Public Function getDefaultTimeZone() As String() Implements IComposer.getDefaultTimeZone
            assertComposer()
            Return _composer.getDefaultTimeZone()
        End Function

        <ComVisible(True)> _
        Public Function getDefaultDestinationCountry() As String() Implements IComposer.getDefaultDestinationCountry
            assertComposer()
            Return _composer.getDefaultDestinationCountry()
        End Function

        <ComVisible(True)> _
        Public Function getDestinationCountry(ByVal phoneNumber As String) As String Implements IComposer.getDestinationCountry
            assertComposer()
            Return _composer.getDestinationCountry(phoneNumber)
        End Function

        <ComVisible(True)> _
        Public Function getDestinations() As ComposerDestinationsList Implements IComposer.getDestinations
            assertComposer()
            Return _composer.getDestinations()
        End Function

        <ComVisible(True)> _
        Public Function getDestinationWriteMode(ByVal phoneNumber As String) As DestinationMode Implements IComposer.getDestinationWriteMode
            assertComposer()
            Return _composer.getDestinationWriteMode(phoneNumber)
        End Function

        <ComVisible(True)> _
        Public Function getDestinationWriteModeById(ByVal phoneNumber As String) As DestinationMode Implements IComposer.getDestinationWriteModeById
            assertComposer()
            Return _composer.getDestinationWriteModeById(phoneNumber)
        End Function

        <ComVisible(True)> _
        Public Function getDestinationsCount() As Integer Implements IComposer.getDestinationsCount
            assertComposer()
            Return _composer.getDestinationsCount()
        End Function

        ''' <summary>
        ''' Looks up an identifier by phone number; messageIdExists does the reverse and checks
        ''' whether an identifier is present.
        ''' </summary>
        <ComVisible(True)> _
        Public Function getMessageId(ByVal phoneNumber As String) As String Implements IComposer.getMessageId
            assertComposer()
            Return _composer.getMessageId(phoneNumber)
        End Function

        <ComVisible(True)> _
        Public Function messageIdExists(ByVal messageId As String) As Boolean Implements IComposer.messageIdExists
            assertComposer()
            Return _composer.messageIdExists(messageId)
        End Function

        <ComVisible(True)> _
        Public Sub clearDestinations() Implements IComposer.clearDestinations
            assertComposer()
            _composer.clearDestinations()
        End Sub

        <ComVisible(True)> _
        Public Function addDestinationsFromTextStream(ByVal str As String) As Integer Implements IComposer.addDestinationsFromTextStream
            assertComposer()
            Return _composer.addDestinationsFromTextStream(str)
        End Function

        ''' <summary>
        ''' The typed overloads are hidden from COM because COM does not resolve overloads by
        ''' signature; COM callers use addDestinationsFromCollectionEx instead.
        ''' </summary>
        <ComVisible(False)> _
        Public Function addDestinationsFromCollection(ByVal phoneNumbers As String()) As Integer Implements IComposer.addDestinationsFromCollection
            assertComposer()
            Return _composer.addDestinationsFromCollection(phoneNumbers)
        End Function

        <ComVisible(False)> _
        Public Function addDestinationsFromCollection(ByVal phoneNumbers As String(), ByVal throwEx As Boolean) As Integer Implements IComposer.addDestinationsFromCollection
            assertComposer()
            Return _composer.addDestinationsFromCollection(phoneNumbers, throwEx)
        End Function

        <ComVisible(False)> _
        Public Function addDestinationsFromCollection(ByVal phoneNumbers As List(Of String)) As Integer Implements IComposer.addDestinationsFromCollection
            assertComposer()
            Return _composer.addDestinationsFromCollection(phoneNumbers)
        End Function

        <ComVisible(False)> _
        Public Function addDestinationsFromCollection(phoneNumbers As List(Of String), throwEx As Boolean) As Integer Implements IComposer.addDestinationsFromCollection
            assertComposer()
            Return _composer.addDestinationsFromCollection(phoneNumbers, throwEx)
        End Function

        ''' <summary>
        ''' throwEx defaults to False here but to True in addDestinationEx and addDestinationWithId,
        ''' so leaving it out gives different behaviour for bulk adds and single adds.
        ''' </summary>
        <ComVisible(True)> _
        Public Function addDestinationsFromCollectionEx(ByVal phoneNumbers As String(), ByVal Optional throwEx As Boolean = False) As Integer Implements IComposer.addDestinationsFromCollectionEx
            assertComposer()
            Return _composer.addDestinationsFromCollection(phoneNumbers, throwEx)
        End Function

        <ComVisible(True)> _
        Public Function addDestinationEx(ByVal phoneNumber As String, ByVal Optional throwEx As Boolean = True) As NumberAddInfo Implements IComposer.addDestinationEx
            assertComposer()
            Return _composer.addDestinationEx(phoneNumber, throwEx)
        End Function

        <ComVisible(True)> _
        Public Function addDestinationWithId(ByVal phoneNumber As String, ByVal messageId As String, ByVal Optional throwEx As Boolean = True) As NumberAddInfo Implements IComposer.addDestinationWithId
            assertComposer()
            Return _composer.addDestinationWithId(phoneNumber, messageId, throwEx)
        End Function

        ''' <summary>
        ''' The addDestination overloads are Overridable, so subclasses can intercept single adds.
        ''' The COM-visible addDestinationEx and addDestinationWithId call the composer directly and
        ''' bypass any such override.
        ''' </summary>
        <ComVisible(False)> _
        Public Overridable Function addDestination(ByVal phoneNumber As String) As NumberAddInfo Implements IComposer.addDestination
            assertComposer()
            Return _composer.addDestination(phoneNumber)
        End Function

        <ComVisible(False)> _
        Public Overridable Function addDestination(ByVal phoneNumber As String, ByVal messageId As String) As NumberAddInfo Implements IComposer.addDestination
            assertComposer()
            Return _composer.addDestination(phoneNumber, messageId)
        End Function

        <ComVisible(False)> _
        Public Overridable Function addDestination(ByVal phoneNumber As String, ByVal throwEx As Boolean) As NumberAddInfo Implements IComposer.addDestination
            assertComposer()
            Return _composer.addDestination(phoneNumber, throwEx)
        End Function

        <ComVisible(False)> _
        Public Overridable Function addDestination(ByVal phoneNumber As String, ByVal throwEx As Boolean, ByVal messageId As String) As NumberAddInfo Implements IComposer.addDestination
            assertComposer()
            Return _composer.addDestination(phoneNumber, throwEx, messageId)
        End Function

        <ComVisible(True)> _
        Public Function removeDestination(ByVal phoneNumber As String) As Boolean Implements IComposer.removeDestination
            assertComposer()
            Return _composer.removeDestination(phoneNumber)
        End Function

        ''' <summary>
        ''' Overridable like updateDestinationById, whereas the phone-number forms removeDestination
        ''' and updateDestination are not.
        ''' </summary>
        <ComVisible(True)> _
        Public Overridable Function removeDestinationById(ByVal messageId As String) As Boolean Implements IComposer.removeDestinationById
            assertComposer()
            Return _composer.removeDestinationById(messageId)
        End Function

        <ComVisible(True)> _
        Public Function updateDestination(ByVal prePhoneNumber As String, ByVal newPhoneNumber As String) As Boolean Implements IComposer.updateDestination
            assertComposer()
            Return _composer.updateDestination(prePhoneNumber, newPhoneNumber)
        End Function

        <ComVisible(True)> _
        Public Overridable Function updateDestinationById(ByVal messageId As String, ByVal newPhoneNumber As String) As Boolean Implements IComposer.updateDestinationById
            assertComposer()
            Return _composer.updateDestinationById(messageId, newPhoneNumber)
        End Function

        <ComVisible(True)> _
        Public Function destinationExists(ByVal phoneNumber As String) As Boolean Implements IComposer.destinationExists
            assertComposer()
            Return _composer.destinationExists(phoneNumber)
        End Function

        ''' <summary>
        ''' Fails when no composer has been set or the composer holds zero destinations; the message
        ''' text is not checked.
        ''' </summary>
        Protected Friend Sub validate()
            assertComposer()
            If _composer.getDestinationsCount() = 0 Then
                Throw New Exception("There are no destinations for submitting message.")
            End If
        End Sub

        ''' <summary>
        ''' Handlers are attached only when both delegates are supplied; passing just one runs the
        ''' submit with no caller handlers. The untyped delegates are cast to
        ''' SubmitProgressEventHandler and SubmitCompletedEventHandler, so a delegate of another
        ''' type throws InvalidCastException at AddHandler, before anything is submitted.
        ''' </summary>
        Protected Overloads Function submit(ByVal spea As [Delegate], ByVal scea As [Delegate]) As Object
            If spea IsNot Nothing AndAlso scea IsNot Nothing Then
                AddHandler onSubmitProgressChanged, CType(spea, SubmitProgressEventHandler)
                AddHandler onSubmitCompleted, CType(scea, SubmitCompletedEventHandler)
            End If

            Dim result As APIResponse
            Try
                ' Dispatches to the most derived override of the parameterless submit, so the
                ' attached handlers see whatever progress and completion events that override
                ' raises.
                result = Me.submit()
            Finally
                ' Handlers are detached after the call, even a failed one, so that repeated
                ' submits do not stack duplicate handlers.
                If spea IsNot Nothing AndAlso scea IsNot Nothing Then
                    RemoveHandler onSubmitProgressChanged, CType(spea, SubmitProgressEventHandler)
                    RemoveHandler onSubmitCompleted, CType(scea, SubmitCompletedEventHandler)
                End If
            End Try

            ' Returned as Object, though it holds the APIResponse from submit, so callers must
            ' cast it back.
            Return result
        End Function
    End Class
End Namespace
