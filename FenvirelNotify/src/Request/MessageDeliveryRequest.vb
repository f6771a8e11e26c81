' Requests delivery reports for all destinations of one message template, always asking for a
' DCT_GZBIN_XML response and returning the reply as a MessageResponse.
Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Build
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Response

Namespace Request

    <ComVisible(True)> _
    <Guid("A11B4601-0EB3-4cdc-AF88-6CDEE0418BB3")> _
    <ProgId("Notify.MessageDeliveryRequest")> _
    Public Class MessageDeliveryRequest
        Inherits NotifyRequest

        Private _templateId As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal p As AuthProfile)
            MyBase.New(p)
        End Sub

        ''' <summary>
        ''' Rejects null or empty identifiers, so a value set through this method is never empty.
        ''' </summary>
        Public Sub setTemplateId(ByVal templateId As String)
            If String.IsNullOrEmpty(templateId) Then
                Throw New Exception("Invalid message identifier for message delivery reports.")
            End If
            Me._templateId = templateId
        End Sub

        Public Overrides Function submit() As APIResponse
            setRequestResource("report/message/delivery")
            ' DCT_GZBIN_XML is requested whatever the report size, unlike the 1000-identifier
            ' threshold in DestinationsDeliveryRequest.
            setResponseContentType(DataContentType.DCT_GZBIN_XML)
            initHttpRequest()
            Dim w As DataWriter = createDataWriter()
            writeRequestStreamData(w.getMessageDeliveryRequestData(_templateId))
            Return MessageResponse.create(MyBase.submit())
        End Function
    End Class
End Namespace
