' Holds the audio source of a voice message on top of MessageComposer, with the category fixed to
' voice. The source is either a local file name, optionally paired with a saved reference, or a
' template reference alone. The setters keep the two fields consistent: choosing a template clears
' the file name, and choosing a file without a reference clears the reference, so isLocalAudio
' reports whichever choice was made last. COM clients use setOfflineVoiceEx, which picks an
' overload depending on whether the reference is empty.
Imports System.Runtime.InteropServices

Namespace Compose

    <ComVisible(True)> _
    <Guid("F717A30B-980C-4671-9754-BEBD78F08707")> _
    <ProgId("Notify.VoiceComposer")> _
    Public NotInheritable Class VoiceComposer
        Inherits MessageComposer
        Implements IVoiceComposer


        Private _offlineVoiceFileName As String = String.Empty
        Private _voiceReference As String = String.Empty


        Public Sub New()
            _category = Fenvirel.Notify.Enums.MessageCategory.MC_VOICE
        End Sub

        Public Sub New(ap As Store.AuthProfile)
            MyBase.New(ap)
            _category = Fenvirel.Notify.Enums.MessageCategory.MC_VOICE
        End Sub

        <ComVisible(True)> _
        Public Function createFromData(obj As Object) As VoiceComposer
            Return create(obj)
        End Function

        <ComVisible(False)> _
        Public Shared Function create(obj As Object) As VoiceComposer
            Return New VoiceComposer()
        End Function

        ''' <summary>
        ''' Rejects only null or empty names; whether the file exists is not checked here.
        ''' </summary>
        Private Sub validateLocalFile(ByVal fileName As String)
            If String.IsNullOrEmpty(fileName) Then
                Throw New Exception("Invalid local file name for voice message.")
            End If
        End Sub

        <ComVisible(False)> _
        Public Sub setOfflineVoice(ByVal file As String) Implements IVoiceComposer.setOfflineVoice
            validateLocalFile(file)
            _offlineVoiceFileName = file
            _voiceReference = Nothing
        End Sub

        <ComVisible(False)> _
        Public Sub setOfflineVoice(ByVal file As String, ByVal saveRef As String) Implements IVoiceComposer.setOfflineVoice
            ' The reference is checked before the file name, so a call where both are empty
            ' reports the reference error.
            If String.IsNullOrEmpty(saveRef) Then
                Throw New Exception("Invalid reference to local file for voice message.")
            End If
            validateLocalFile(file)
            _offlineVoiceFileName = file
            _voiceReference = saveRef
        End Sub

        <ComVisible(True)> _
        Public Sub setOfflineVoiceEx(ByVal file As String, ByVal Optional ref As String = Nothing) Implements IVoiceComposer.setOfflineVoiceEx
            ' An empty reference counts as omitted, so setOfflineVoiceEx(f, "") goes through the
            ' single-argument overload and clears any stored reference.
            If (Not String.IsNullOrEmpty(ref)) Then
                setOfflineVoice(file, ref)
            Else
                setOfflineVoice(file)
            End If
        End Sub

        <ComVisible(True)> _
        Public Sub setTemplateReference(ByVal ref As String) Implements IVoiceComposer.setTemplateReference
            If String.IsNullOrEmpty(ref) Then
                Throw New Exception("Invalid template reference for voice message.")
            End If
            _voiceReference = ref
            ' Clearing the file name makes isLocalAudio return False once a template has been
            ' chosen.
            _offlineVoiceFileName = Nothing
        End Sub

        <ComVisible(True)> _
        Public Function getTemplateReference() As String Implements IVoiceComposer.getTemplateReference
            Return _voiceReference
        End Function

        <ComVisible(True)> _
        Public Function getOfflineVoice() As String Implements IVoiceComposer.getOfflineVoice
            Return _offlineVoiceFileName
        End Function

        <ComVisible(True)> _
        Public Function isLocalAudio() As Boolean Implements IVoiceComposer.isLocalAudio
            Return (Not String.IsNullOrEmpty(_offlineVoiceFileName))
        End Function

    End Class
End Namespace
