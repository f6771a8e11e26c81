' Produces application/x-www-form-urlencoded bodies by joining key=value pairs with "&". The field
' layout of every request comes from KeyValueDataWriter, and only the pair format is defined here.
Imports System.Text
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Utils

Namespace Build

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public NotInheritable Class UrlEncodedDataWriter
        Inherits KeyValueDataWriter

        Friend Sub New()
        End Sub

        Public Overrides Function getVoiceRequestData(ByVal msgsList As System.Collections.Generic.List(Of Fenvirel.Notify.Compose.VoiceComposer)) As String
            Return String.Empty
        End Function

        Public Overrides Sub writeVoiceRequest(ByVal msgsList As System.Collections.Generic.List(Of Fenvirel.Notify.Compose.VoiceComposer), ByVal os As System.IO.Stream)
            If msgsList Is Nothing Then Throw New Exception("Invalid reference to messages list for writing voice message data.")
            If msgsList.Count <> 1 Then Throw New Exception("There must be only one message object for writing key/value message data.")

            Dim sb As StringBuilder = New StringBuilder()
            writeDataRequestData(sb.ToString(), os)
        End Sub

        ''' <summary>
        ''' "&amp;" is added only once sb holds text, so each body must start from an empty builder.
        ''' Only values go through HttpUtility.UrlEncode and keys are written as given, e.g. text
        ''' "hi there" gives text=hi+there.
        ''' </summary>
        Protected Overrides Sub appendKeyValueData(ByVal sb As System.Text.StringBuilder, ByVal key As String, ByVal value As String)
            If sb.Length <> 0 Then sb.Append("&")
            sb.Append(String.Format("{0}={1}", key, System.Web.HttpUtility.UrlEncode(value)))
        End Sub

    End Class

End Namespace
