' Batches several SMS composers into one request. Composers are collected with addMessage, and
' createMessage can build them with this request's profile. submit sends them all to the SMS base
' resource as one DCT_GZBIN_XML request body and returns a MessageResponse.
Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Response

Namespace Request

    <ComVisible(True)> _
    <Guid("D7BA3B40-FA6C-4aa5-B15B-F288C4BF7712")> _
    <ProgId("Notify.MultiTextMessageRequest")> _
    Public NotInheritable Class MultiSMSRequest
        Inherits NotifyRequest

        Private _messages As List(Of SMSComposer) = Nothing


        Public Sub New()
            init()
        End Sub

        Public Sub New(ByVal ap As Store.AuthProfile)
            MyBase.New(ap)
            init()
        End Sub

        Private Sub init()
            _messages = New List(Of SMSComposer)()
        End Sub

        Public Sub addMessage(ByVal tm As SMSComposer)
            If tm Is Nothing Then Throw New Exception("Invalid reference to text message object.")
            ' The category is checked on each instance, since getCategory is read from the
            ' composer object and is not assumed from its type.
            assertMessageCategory(tm)
            _messages.Add(tm)
        End Sub

        Private Sub assertMessageCategory(ByVal tmc As SMSComposer)
            If tmc.getCategory() <> MessageCategory.MC_SMS Then
                Throw New Exception("Multi-messages are allowed only for SMS message category.")
            End If
        End Sub

        ''' <summary>
        ''' The new composer is not added to the batch, so the caller must pass it to addMessage. It
        ''' receives the profile only when one is set.
        ''' </summary>
        Public Function createMessage() As SMSComposer
            Return If(_authProfile Is Nothing, New SMSComposer(), New SMSComposer(_authProfile))
        End Function

        Public Overrides Function submit() As APIResponse
            setRequestResource(SMSRequest.getBaseResource())
            setRequestContentType(DataContentType.DCT_GZBIN_XML)
            initHttpRequest()
            writeRequestStreamData(createDataWriter().getSMSRequestData(_messages))
            Return MessageResponse.create(MyBase.submit())
        End Function
    End Class
End Namespace
