Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Collections

Namespace Compose

    <System.Runtime.InteropServices.Guid("615901A6-E6F2-4b08-8D9A-908B943AC30A")> _
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Interface IComposer

        ''' <summary>
        ''' Adds a new message destination.
        ''' </summary>
        ''' <param name="phoneNumber">New destination.</param>
        ''' <returns>NumberAddInfo.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestination(ByVal phoneNumber As String) As NumberAddInfo

        ''' <summary>
        ''' Adds a new message destination.
        ''' </summary>
        ''' <param name="phoneNumber">New destination's phone number.</param>
        ''' <param name="messageId">Destination's message id.</param>
        ''' <returns>NumberAddInfo</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestination(ByVal phoneNumber As String, ByVal messageId As String) As NumberAddInfo

        ''' <summary>
        ''' Adds a new message destination.
        ''' </summary>
        ''' <param name="phoneNumber">New destination.</param>
        ''' <param name="throwEx">Flags whether an exception should be thrown when
        ''' an invalid 'phoneNumber' parameter is passed to the method; otherwise, 
        ''' the method returns an error code based on what went wrong.</param>
        ''' <returns>NumberAddInfo.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestination(ByVal phoneNumber As String, ByVal throwEx As Boolean) _
            As NumberAddInfo

        ''' <summary>
        ''' Add a new message  destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number to add.</param>
        ''' <param name="throwEx">Flags whether an exception should be thrown 
        ''' when an error occurs.</param>
        ''' <param name="messageId">Destination's message id.</param>
        ''' <returns>NumberAddInfo.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestination(ByVal phoneNumber As String, ByVal throwEx As Boolean, _
                                ByVal messageId As String) As NumberAddInfo

        ''' <summary>
        ''' Adds a new message destination.
        ''' </summary>
        ''' <param name="phoneNumber">New destination's phone number.</param>
        ''' <param name="throwEx">Flags whether an exception should be thrown on
        ''' invalid operation or destination; otherwise, an error code is returned if the 
        ''' method's operation could not be completed.</param>
        ''' <returns>NumberAddInfo.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function addDestinationEx(ByVal phoneNumber As String, Optional ByVal throwEx As Boolean = True) As _
            NumberAddInfo

        ''' <summary>
        ''' Adds a new message destination.
        ''' </summary>
        ''' <param name="phoneNumber">New destination's phone number.</param>
        ''' <param name="messageId">Destination's message id.</param>
        ''' <param name="throwEx">Flags whether an exception would be thrown when
        ''' the method fails to add the destination.</param>
        ''' <returns>NumberAddInfo.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function addDestinationWithId(ByVal phoneNumber As String, ByVal messageId As String, _
                                      Optional ByVal throwEx As Boolean = True) As NumberAddInfo

        ''' <summary>
        ''' Adds destination numbers to the composer from text streams.
        ''' 
        ''' When adding destination numbers this way, invalid destinations
        ''' are silently ignored.
        ''' </summary>
        ''' <param name="str">Destination numbers text stream.</param>
        ''' <returns>Number of valid destination numbers added.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function addDestinationsFromTextStream(ByVal str As String) As Integer

        ''' <summary>
        ''' Adds destination numbers to the composer from a string array of 
        ''' phone numbers.
        ''' </summary>
        ''' <param name="phoneNumbers">Destination numbers string array.</param>
        ''' <returns>Number of valid destination numbers added.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestinationsFromCollection(ByVal phoneNumbers As String()) _
            As Integer

        ''' <summary>
        ''' Adds destination numbers to the composer from a string array of 
        ''' phone numbers.
        ''' </summary>
        ''' <param name="phoneNumbers">Destination numbers string array.</param>
        ''' <param name="throwEx">Flags whether an exception should be thrown when
        ''' an error occurs while adding the destinations.</param>
        ''' <returns>Number of valid destination numbers added.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestinationsFromCollection(ByVal phoneNumbers As String(), _
                                               ByVal throwEx As Boolean) As Integer

        ''' <summary>
        ''' Adds destination numbers to the composer from a list of 
        ''' phone numbers.
        ''' </summary>
        ''' <param name="phoneNumbers">Destination numbers string list.</param>
        ''' <returns>Number of valid destination numbers added.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestinationsFromCollection(ByVal phoneNumbers As List(Of String)) _
            As Integer

        ''' <summary>
        ''' Adds destination numbers to the composer from a list of 
        ''' phone numbers.
        ''' </summary>
        ''' <param name="phoneNumbers">Destination numbers string list.</param>
        ''' <param name="throwEx">Flags whether an exception should be thrown when
        ''' an error occurs while adding the destinations.</param>
        ''' <returns>Number of valid destination numbers added.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestinationsFromCollection(ByVal phoneNumbers As List(Of String), _
                                               ByVal throwEx As Boolean) As Integer

        ''' <summary>
        ''' Adds destination numbers to the composer from a string array of 
        ''' phone numbers.
        ''' </summary>
        ''' <param name="phoneNumbers">Destination numbers string array.</param>
        ''' <param name="throwEx">Flags whether an exception should be thrown when
        ''' an error occurs while adding the destinations.</param>
        ''' <returns>Number of valid destination numbers added.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function addDestinationsFromCollectionEx(ByVal phoneNumbers As String(), _
                                                 Optional ByVal throwEx As Boolean = False) _
            As Integer

        ''' <summary>
        ''' Gets the iso country code of a regiestered destination number
        ''' entry.
        ''' </summary>
        ''' <param name="phoneNumber">Destination number.</param>
        ''' <returns>String or null if the destination does not exist.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getDestinationCountry(ByVal phoneNumber As String) As String

        ''' <summary>
        ''' Gets the message id of a registered destination number entry.
        ''' </summary>
        ''' <param name="phoneNumber">Destination number.</param>
        ''' <returns>Message id string or null if the destination
        ''' does not exist or has no id.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getMessageId(ByVal phoneNumber As String) As String

        ''' <summary>
        ''' Checks whether a message id has already been assigned to a 
        ''' destination. Message ids are unique.
        ''' </summary>
        ''' <param name="messageId">Message id string.</param>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function messageIdExists(ByVal messageId As String) As Boolean

        ''' <summary>
        ''' Gets a list of message destinations.
        ''' </summary>
        ''' <returns>ComposerDestinationsList.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getDestinations() As ComposerDestinationsList

        ''' <summary>
        ''' Gets the number of message destinations added to the message
        ''' template.
        ''' </summary>
        ''' <returns>Integer.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getDestinationsCount() As Integer

        ''' <summary>
        ''' Gets the destination write mode of a destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <returns>DestinationMode</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getDestinationWriteMode(ByVal phoneNumber As String) _
            As DestinationMode

        ''' <summary>
        ''' Gets the destination write mode of a destination using
        ''' its message id.
        ''' </summary>
        ''' <param name="messageId">Message id.</param>
        ''' <returns>DestinationMode.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getDestinationWriteModeById(ByVal messageId As String) _
            As DestinationMode

        ''' <summary>
        ''' Checks whether a destination exists.
        ''' </summary>
        ''' <param name="phoneNumber">Destination number.</param>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function destinationExists(ByVal phoneNumber As String) _
            As Boolean

        ''' <summary>
        ''' Gets the composer message category.
        ''' </summary>
        ''' <returns>MessageCategory</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getCategory() As MessageCategory

        ''' <summary>
        ''' Gets the default number prefix. The default number prefix
        ''' is the dial code or code area of the default destination 
        ''' country/network.
        ''' 
        ''' For example, the default number prefix of '+256' is '256',
        ''' which is the international dial code of '+256' (Uganda)
        ''' 
        ''' This value is used when validating destination phone numbers.
        ''' </summary>
        ''' <returns>String.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getDefaultNumberPrefix() As String

        ''' <summary>
        ''' Gets the default destination region. The default region is used
        ''' when making date-time calculations based on the destination's
        ''' location.
        ''' </summary>
        ''' <returns>String[2]{Region Code, Country}.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getDefaultDestinationCountry() As String()

        ''' <summary>
        ''' Gets the route countries that were considered while compiling the 
        ''' destination collection. It consists of the default destination 
        ''' country (or number prefix) and the supported destination network.
        ''' 
        ''' The returned supported destination network may differ from the one 
        ''' returned by the notification status namespace.
        ''' </summary>
        ''' <returns>List(Of String[2]){Region Code, Country}.</returns>
        ''' <remarks>This property is already deprecated. It is more advisable
        ''' not to use it.</remarks>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function getRouteCountries() As List(Of String())

        ''' <summary>
        ''' Gets the route countries that were considered while compiling the 
        ''' destination collection. It consists of the default destination 
        ''' country (or number prefix) and the supported destination network.
        ''' 
        ''' The returned supported destination network may differ from the one 
        ''' returned by the notification status namespace.
        ''' </summary>
        ''' <returns>List(Of String[2]){Region Code, Country}.</returns>
        ''' <remarks>This property is already deprecated. It is more advisable
        ''' not to use it.</remarks>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getRouteCountriesEx() As Object

        ''' <summary>
        ''' Gets the notification URL and main folder information of the default
        ''' data content type of the composer.
        ''' </summary>
        ''' <returns>Object(){String, DataContentType}</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getNotifyURLInfo() As Object()

        ''' <summary>
        ''' Gets the time zone information of the default destination region.
        ''' </summary>
        ''' <returns>String(1){DST Name, Time Zone Ref}.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getDefaultTimeZone() As String()

        ''' <summary>
        ''' Flags whether status updates will be delivered to the specified
        ''' notify URL in the 'setNotifyURL' method.
        ''' </summary>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function notifyDeliveries() As Boolean

        ''' <summary>
        ''' Removes a destination from the destination list.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <returns>True if the destination was found and removed; 
        ''' otherwise, false.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function removeDestination(ByVal phoneNumber As String) As Boolean

        ''' <summary>
        ''' Removes a destination from the destinations list.
        ''' </summary>
        ''' <param name="messageId">Destination's message id.</param>
        ''' <returns>True if destination was found and removed; otherwise,
        ''' false.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function removeDestinationById(ByVal messageId As String) As Boolean

        ''' <summary>
        ''' Updates a message destination address.
        ''' </summary>
        ''' <param name="prePhoneNumber">Previous destination to replace.</param>
        ''' <param name="newPhoneNumber">New destination.</param>
        ''' <returns>Boolean</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function updateDestination(ByVal prePhoneNumber As String, ByVal newPhoneNumber As _
                                       String) As Boolean

        ''' <summary>
        ''' Updates a message destination.
        ''' </summary>
        ''' <param name="messageId">Message id of destination to update.</param>
        ''' <param name="newPhoneNumber">New destination's phone number.</param>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function updateDestinationById(ByVal messageId As String, ByVal newPhoneNumber As _
                                       String) As Boolean

        ''' <summary>
        ''' Clears the destinations list.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub clearDestinations()

        ''' <summary>
        ''' Sets the message to be delivered. In case a template layout message is
        ''' set, all default template layout variable tags are displayed.
        ''' </summary>
        ''' <param name="message">Message</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setMessage(ByVal message As String)

        ''' <summary>
        ''' Gets the message to be delivered. In case a personalised template layout
        ''' message is set, all default template layout variable tags are displayed.
        ''' </summary>
        ''' <returns>String.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getMessage() As String

        ''' <summary>
        ''' Sets the default number prefix. The default number prefix is 
        ''' the international dial code of the default destination country.
        ''' 
        ''' Default number prefix is sorted to allow better destination 
        ''' numbers validation when adding message destinations.
        ''' </summary>
        ''' <param name="dialCode">Default dial code related to the default
        ''' destination country.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setDefaultNumberPrefix(ByVal dialCode As String)

        ''' <summary>
        ''' Sets the notification URL that status notifications will be posted to.
        ''' 
        ''' This method should be called to set a notify URL that will be used for
        ''' receiving status notifications before scheduling or dispatching the message.
        ''' </summary>
        ''' <param name="url">Notification URL.</param>
        ''' <param name="contentType">Data content type to use to send notifications to
        ''' the notify URL.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setNotifyURL(ByVal url As String, ByVal contentType As DataContentType)

    End Interface

End Namespace
