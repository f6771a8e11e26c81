Imports System.IO
Imports System.Text
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Enums

Namespace Build

    ''' <summary>
    ''' Emits each field as a form-data part introduced by a boundary line that is unique to this
    ''' writer instance.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public NotInheritable Class MultiPartDataWriter
        Inherits KeyValueDataWriter

        Private _boundary As String

        Friend Sub New()
            ' The boundary is 24 dashes followed by the 32 hex digits of a fresh GUID. Read it
            ' through getDataBoundary when building the content type.
            Dim strGuid As String = Guid.NewGuid().ToString().Replace("-", "")
            _boundary = String.Format("{0}{1}", "------------------------", strGuid)
        End Sub

        Friend Function getDataBoundary() As String
            Return _boundary
        End Function

        ''' <summary>
        ''' Exactly one voice message is accepted.
        ''' </summary>
        Public Overrides Function getVoiceRequestData(ByVal msgsList As List(Of Compose.VoiceComposer)) As String
            If msgsList Is Nothing Then Throw New Exception("Invalid reference to messages list for writing key/value data.")
            If msgsList.Count <> 1 Then Throw New Exception("There must be only one message object for writing key/value message data.")

            Dim vmc As VoiceComposer = msgsList(0)
            Dim sb As StringBuilder = New StringBuilder()
            writeVoiceMessageData(vmc, sb)
            Return sb.ToString()
        End Function

        Public Overrides Sub writeVoiceRequest(ByVal msgsList As List(Of Compose.VoiceComposer), ByVal os As IO.Stream)
        End Sub

        ''' <summary>
        ''' Values are appended as-is, without escaping.
        ''' </summary>
        Protected Overrides Sub appendKeyValueData(ByVal sb As StringBuilder, ByVal key As String, ByVal value As String)
            sb.Append(String.Format("{0}\n", _boundary))
            sb.Append(String.Format("Content-Disposition: form-data; name={0}\n\n", key))
            sb.Append(String.Format("{0}", value))
        End Sub

    End Class

End Namespace
