' Requests delivery reports for chosen destinations of one message template. The caller sets the
' template identifier (setReference is the COM-visible alias) and collects message identifiers.
' submit validates both, serialises them with the DataWriter and wraps the reply in a
' MessageResponse. Lists of more than 1000 identifiers switch the response content type to
' DCT_GZBIN_XML.
Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Response
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Build
Imports Fenvirel.Notify.Enums

Namespace Request

    <ComVisible(True)> _
    <Guid("4E00E46D-DA3F-41c7-A04E-6CD371810BB0")> _
    <ProgId("Notify.DestinationDeliveryRequest")> _
    Public Class DestinationsDeliveryRequest
        Inherits NotifyRequest

        Private _templateId As String = Nothing
        Private _messageIds As List(Of String) = Nothing


        Public Sub New()
            _messageIds = New List(Of String)()
        End Sub

        Public Sub New(ByVal p As AuthProfile)
            MyBase.New(p)
            _messageIds = New List(Of String)()
        End Sub

        Public Sub setTemplateId(ByVal tplId As String)
            If String.IsNullOrEmpty(tplId) Then
                Throw New Exception("Invalid message template identifier for destinations delivery request.")
            End If
            _templateId = tplId
        End Sub

        <ComVisible(True)> _
        Public Sub setReference(ByVal reference As String)
            setTemplateId(reference)
        End Sub

        ''' <summary>
        ''' Each call appends, and a repeated identifier is added again rather than merged.
        ''' </summary>
        Public Sub addMessageId(ByVal messageId As String)
            If String.IsNullOrEmpty(messageId) Then
                Throw New Exception("Invalid message destination identifier.")
            End If
            If _messageIds Is Nothing Then
                _messageIds = New List(Of String)()
            End If
            _messageIds.Add(messageId)
        End Sub

        ''' <summary>
        ''' Replaces any identifiers collected so far and keeps the caller's list object itself.
        ''' Later changes to that list, including addMessageId calls, act on the same object.
        ''' </summary>
        Public Sub setDestinations(ByVal destIdsArr As List(Of String))
            If destIdsArr Is Nothing OrElse destIdsArr.Count = 0 Then
                Throw New Exception("Invalid reference to identifiers for destination delivery report.")
            End If
            _messageIds = destIdsArr
        End Sub

        Private Sub validate()
            If String.IsNullOrEmpty(_templateId) Then
                Throw New Exception("Message template identifier has not been set for destinations delivery request.")
            End If
            If _messageIds Is Nothing OrElse _messageIds.Count = 0 Then
                Throw New Exception("There are no destination identifiers for delivery status request.")
            End If
        End Sub

        Public Overrides Function submit() As APIResponse
            validate()
            setRequestResource("report/message/delivery/destinations")
            ' Example: 1000 identifiers keep the default response type, while 1001 switch to
            ' DCT_GZBIN_XML.
            If _messageIds.Count > 1000 Then
                setResponseContentType(DataContentType.DCT_GZBIN_XML)
            End If
            ' Resource and response type are set before initHttpRequest; the body is written after
            ' it and before MyBase.submit sends the request.
            initHttpRequest()
            Dim w As DataWriter = createDataWriter()
            writeRequestStreamData(w.getDestinationsDeliveryRequestData(_templateId, _messageIds))
            Return MessageResponse.create(MyBase.submit())
        End Function
    End Class
End Namespace
