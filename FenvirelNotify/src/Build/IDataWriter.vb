' Declares the contract for turning composers, references and lookup data into request payloads.
' Most operations come as a pair: a get function that returns the payload as a string, and a write
' sub that takes the same inputs plus a Stream to write into. SMS and voice requests take a list
' of composers, so several messages go out in one request. USSD takes a single composer.
Imports Fenvirel.Notify.Compose
Imports System.IO

Namespace Build

    ''' <summary>
    ''' ComVisible(False) keeps this interface out of the COM type library, unlike the composer
    ''' interfaces, which are marked visible.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IDataWriter

        ' *** SCHEDULED MESSAGES ***
        Function getScheduledMessagesLoadRequestData(ByVal data As Dictionary(Of String, Object)) _
            As String
        Function getScheduledMessageUpdateRequestData(ByVal mc As Composer) As String
        Function getScheduledMessageDestinationsLoadRequestData(ByVal reference As String) As String

        ' *** MESSAGE DISPATCH ***
        Function getSMSRequestData(ByVal msgsList As List(Of SMSComposer)) As String
        Function getVoiceRequestData(ByVal msgsList As List(Of VoiceComposer)) As String
        Function getUSSDRequestData(ByVal uc As USSDComposer) As String

        ' *** DELIVERY STATUS ***
        Function getMessageDeliveryRequestData(ByVal reference As String) As String
        ''' <summary>
        ''' Takes the reference plus the message ids of the destinations whose delivery status is
        ''' wanted.
        ''' </summary>
        Function getDestinationsDeliveryRequestData(ByVal reference As String, _
                                                    ByVal messageIds As List(Of String)) As String
        Function getDestinationsData(ByVal mc As Composer) As String

        ' *** DISPATCH SCHEDULED ***
        Function getDispatchScheduledMessageRequestData(ByVal reference As String) As String
        Function getCancelScheduleRequestData(ByVal reference As String) As String

        ' *** SCHEDULED MESSAGES ***
        Sub writeScheduledMessagesLoadRequest(ByVal data As Dictionary(Of String, Object), _
                                              ByVal os As Stream)
        Sub writeScheduledMessageUpdateRequest(ByVal mc As Composer, ByVal os As Stream)

        ' *** MESSAGE DISPATCH ***
        Sub writeSMSRequest(ByVal msgsList As List(Of SMSComposer), ByVal os As Stream)
        Sub writeVoiceRequest(ByVal msgsList As List(Of VoiceComposer), ByVal os As Stream)
        Sub writeUSSDRequest(ByVal uc As USSDComposer, ByVal os As Stream)

        ' *** DELIVERY STATUS ***
        Sub writeMessageDeliveryRequest(ByVal templateId As String, ByVal os As Stream)
        ''' <summary>
        ''' The Stream counterparts call this identifier templateId, while the string functions call
        ''' it reference.
        ''' </summary>
        Sub writeDestinationsDeliveryRequest(ByVal templateId As String, _
                                             ByVal messageIds As List(Of String), _
                                             ByVal os As Stream)
        ''' <summary>
        ''' Stream counterpart of getDestinationsData; it takes the whole composer rather than a
        ''' reference.
        ''' </summary>
        Sub writeDestinations(ByVal mc As Composer, ByVal os As Stream)

        ' *** DISPATCH SCHEDULED ***
        Sub writeDispatchScheduledMessageRequest(ByVal templateId As String, ByVal os As Stream)
        Sub writeCancelScheduleRequest(ByVal templateId As String, ByVal os As Stream)

    End Interface

End Namespace
