' Produces multipart/form-data bodies in which every key/value pair becomes its own form-data
' part. A voice request can add the local audio file as a binary part and ends with the closing
' delimiter. The boundary is fixed once per instance, so all parts and the closing delimiter from
' one writer share it.
Imports System.IO
Imports System.Text
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Enums

Namespace Build

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public NotInheritable Class MultiPartDataWriter
        Inherits KeyValueDataWriter

        Private _boundary As String

        Friend Sub New()
            ' The boundary is 24 dashes plus the GUID's 32 hex digits with hyphens removed, which
            ' makes a clash with field text unlikely; each delimiter line adds a further "--"
            ' prefix.
            Dim strGuid As String = Guid.NewGuid().ToString().Replace("-", "")
            _boundary = String.Format("{0}{1}", "------------------------", strGuid)
        End Sub

        Friend Function getDataBoundary() As String
            Return _boundary
        End Function

        Public Overrides Function getVoiceRequestData(ByVal msgsList As List(Of Compose.VoiceComposer)) As String
            If msgsList Is Nothing Then Throw New Exception("Invalid reference to messages list for writing key/value data.")
            If msgsList.Count <> 1 Then Throw New Exception("There must be only one message object for writing key/value message data.")

            Dim vmc As VoiceComposer = msgsList(0)
            Dim sb As StringBuilder = New StringBuilder()
            writeVoiceMessageData(vmc, sb)
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The whole body: the fields of getVoiceRequestData, the local audio file as one file
        ''' part named "audio", and the closing boundary.
        ''' </summary>
        Public Overrides Sub writeVoiceRequest(ByVal msgsList As List(Of Compose.VoiceComposer), ByVal os As IO.Stream)
            ' msgsList(0) is read only after getVoiceRequestData has accepted a one-element list.
            writeDataRequestData(getVoiceRequestData(msgsList), os)
            Dim vmc As VoiceComposer = msgsList(0)
            If vmc.isLocalAudio() Then
                Dim file As String = vmc.getOfflineVoice()
                writeDataRequestData(String.Format("--{0}{1}Content-Disposition: form-data; name=""audio""; filename=""{2}""{1}Content-Type: application/octet-stream{1}{1}", _boundary, vbCrLf, Path.GetFileName(file)), os)
                ' The whole file is read into memory, and the CRLF written after it ends the part
                ' before the next delimiter.
                Dim bytes() As Byte = IO.File.ReadAllBytes(file)
                os.Write(bytes, 0, bytes.Length)
                writeDataRequestData(vbCrLf, os)
            End If
            writeDataRequestData(String.Format("--{0}--{1}", _boundary, vbCrLf), os)
        End Sub

        ''' <summary>
        ''' Each part is a delimiter line, a Content-Disposition header naming the key, a blank
        ''' line, then the value followed by CRLF.
        ''' </summary>
        Protected Overrides Sub appendKeyValueData(ByVal sb As StringBuilder, ByVal key As String, ByVal value As String)
            sb.Append(String.Format("--{0}{1}", _boundary, vbCrLf))
            sb.Append(String.Format("Content-Disposition: form-data; name=""{0}""{1}{1}", key, vbCrLf))
            sb.Append(String.Format("{0}{1}", value, vbCrLf))
        End Sub

    End Class

End Namespace
