' Builds and sends text-to-speech message requests. Each instance keeps a voice composer in the
' inherited _composer field, which its constructors create, and the audio and template calls hand
' their work to that composer. submit sets the fixed resource path and switches to a multipart
' body when the composer reports local audio. It then writes the body through a DataWriter and
' parses the reply as a MessageResponse. The shared submitComposer overloads check the credentials
' they are given, build a fresh request with the caller's composer in place of the constructor's
' one, and send it; submitComposerEx picks among those overloads using this instance's own auth
' state.
Imports Fenvirel.Notify.Build
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Store

Namespace Request
    ''' <summary>
    ''' Class used for building API requests for submitting text to speech messages.   
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True), _
         System.Runtime.InteropServices.Guid("85C4B7C8-7FE7-4d7d-83DA-B88E32F0D5F3"), _
         System.Runtime.InteropServices.ProgId("Notify.VoiceRequest")> _
    Public NotInheritable Class VoiceRequest
        Inherits MessageRequest
        Implements IVoiceComposer

        ''' <summary>
        ''' Resource path shared by every instance, assigned once by the shared constructor before
        ''' any instance uses it.
        ''' </summary>
        Private Shared ReadOnly _baseResource As String = Nothing

        Public Sub New()
            _composer = New VoiceComposer()
        End Sub

        ''' <summary>
        ''' The profile goes both to the base request and to the new composer, so both start from
        ''' the same account.
        ''' </summary>
        Public Sub New(ByVal ap As AuthProfile)
            MyBase.New(ap)
            _composer = New VoiceComposer(ap)
        End Sub

        Shared Sub New()
            _baseResource = "message/voice/send"
        End Sub

        ''' <summary>
        ''' Returns a new composer built from _userSettings; it does not replace or touch this
        ''' request's own _composer.
        ''' </summary>
        Public Function createMessage() As Compose.Composer
            Return VoiceComposer.create(_userSettings)
        End Function

        ''' <summary>
        ''' COM-hidden overloads; COM callers use setOfflineVoiceEx instead, where an omitted
        ''' saveRef arrives as Nothing.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Sub setOfflineVoice(ByVal file As String) Implements Compose.IVoiceComposer.setOfflineVoice
            assertComposer()
            DirectCast(_composer, VoiceComposer).setOfflineVoice(file)
        End Sub

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Sub setOfflineVoice(ByVal file As String, ByVal saveRef As String) Implements Compose.IVoiceComposer.setOfflineVoice
            assertComposer()
            DirectCast(_composer, VoiceComposer).setOfflineVoice(file, saveRef)
        End Sub

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Sub setOfflineVoiceEx(ByVal file As String, Optional ByVal saveRef As String = Nothing) Implements Compose.IVoiceComposer.setOfflineVoiceEx
            assertComposer()
            DirectCast(_composer, VoiceComposer).setOfflineVoiceEx(file, saveRef)
        End Sub

        Public Sub setTemplateReference(ByVal ref As String) Implements Compose.IVoiceComposer.setTemplateReference
            DirectCast(_composer, VoiceComposer).setTemplateReference(ref)
        End Sub

        Public Function getOfflineVoice() As String Implements Compose.IVoiceComposer.getOfflineVoice
            assertComposer()
            Return DirectCast(_composer, VoiceComposer).getOfflineVoice()
        End Function

        Public Function getTemplateReference() As String Implements Compose.IVoiceComposer.getTemplateReference
            assertComposer()
            Return DirectCast(_composer, VoiceComposer).getTemplateReference()
        End Function

        Public Function isLocalAudio() As Boolean Implements Compose.IVoiceComposer.isLocalAudio
            assertComposer()
            Return DirectCast(_composer, VoiceComposer).isLocalAudio()
        End Function

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Overrides Function submit() As Response.APIResponse
            validate()
            setRequestResource(_baseResource)
            ' The content type is changed only for local audio; otherwise the request keeps the
            ' type it already has.
            If DirectCast(_composer, VoiceComposer).isLocalAudio() Then
                setRequestContentType(DataContentType.DCT_MULTIPART_FORM_DATA)
            End If
            initHttpRequest()
            ' The DataWriter methods take a list of composers, so the single composer is wrapped
            ' in a one-element list.
            Dim lst As New List(Of VoiceComposer)
            lst.Add(DirectCast(_composer, VoiceComposer))
            Dim dw As DataWriter = createDataWriter()
            ' A multipart writer streams into a buffer whose bytes become the body. Other writers
            ' return the body data directly.
            If TypeOf dw Is MultiPartDataWriter Then
                ' The header names the body's boundary, and the body carries the audio file bytes.
                _httpRequest.ContentType = String.Format("{0}; boundary={1}", _httpRequest.ContentType, CType(dw, MultiPartDataWriter).getDataBoundary())
                Dim ms As New IO.MemoryStream
                dw.writeVoiceRequest(lst, ms)
                writeRequestStreamData(ms.ToArray())
            Else
                writeRequestStreamData(dw.getVoiceRequestData(lst))
            End If
            ' MyBase.submit returns the raw response; MessageResponse.create throws if its data
            ' fragment is not in the expected message format.
            Return Response.MessageResponse.create(MyBase.submit())
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function submitComposer(ByVal vc As VoiceComposer, ByVal ap As AuthProfile) As Response.APIResponse
            Return submitComposer(vc, ap, Nothing, Nothing)
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function submitComposer(ByVal vc As VoiceComposer, _
                                              ByVal ap As AuthProfile, _
                                              ByVal spea As System.Delegate, _
                                              ByVal scea As System.Delegate) As Response.APIResponse
            ' Only a profile that has been through extractUserData reports authenticated, so a
            ' new, unfilled profile is refused here.
            If ap Is Nothing OrElse Not ap.authenticated Then
                Throw New Exception("Invalid authentication profile.")
            End If
            ' API_KEY sends the key; any other model falls through to the login and password
            ' overload.
            If ap.getAuthModel = AuthModel.API_KEY Then
                Return submitComposer(vc, ap.getAuthApiKey, spea, scea)
            Else
                Return submitComposer(vc, ap.getAuthLogin, ap.getAuthPassword, spea, scea)
            End If
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function submitComposer(ByVal vc As VoiceComposer, ByVal apiKey As String) As Response.APIResponse
            Return submitComposer(vc, apiKey, Nothing, Nothing)
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function submitComposer(ByVal vc As VoiceComposer, _
                                              ByVal apiKey As String, _
                                              ByVal spea As System.Delegate, _
                                              ByVal scea As System.Delegate) As Response.APIResponse
            If vc Is Nothing Then
                Throw New Exception("Invalid object reference voice message composer.")
            End If
            If String.IsNullOrEmpty(apiKey) Then
                Throw New Exception("Invalid API key for submitting voice message.")
            End If
            ' The request's own composer from the default constructor is overwritten by vc before
            ' sending, and the two delegates pass through unchanged.
            Dim req As New VoiceRequest()
            req.setAuthModel(AuthModel.API_KEY)
            req.setAuthApiKey(apiKey)
            req._composer = vc
            Return req.submit(spea, scea)
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function submitComposer(ByVal vc As VoiceComposer, ByVal login As String, ByVal pswd As String) As Response.APIResponse
            Return submitComposer(vc, login, pswd, Nothing, Nothing)
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function submitComposer(ByVal vc As VoiceComposer, _
                                              ByVal login As String, _
                                              ByVal pswd As String, _
                                              ByVal spea As System.Delegate, _
                                              ByVal scea As System.Delegate) As Response.APIResponse
            If vc Is Nothing Then
                Throw New Exception("Invalid object reference to voice message composer.")
            End If
            If String.IsNullOrEmpty(login) Then
                Throw New Exception("Invalid account login for submitting message.")
            End If
            If String.IsNullOrEmpty(pswd) Then
                Throw New Exception("Invalid account password for submitting message.")
            End If
            ' Same flow as the API key overload, but with the PORTAL_PASS model and both login and
            ' password checked non-empty first.
            Dim req As New VoiceRequest()
            req.setAuthModel(AuthModel.PORTAL_PASS)
            req.setAuthLogin(login)
            req.setAuthPassword(pswd)
            req._composer = vc
            Return req.submit(spea, scea)
        End Function

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function submitComposerEx(ByVal vc As VoiceComposer, _
                                            Optional ByVal spea As System.Delegate = Nothing, _
                                            Optional ByVal scea As System.Delegate = Nothing) As Response.APIResponse
            ' Runs before the auth model and fields are read below, so the branch choice uses
            ' whatever state this call leaves.
            pullAuthInfoFromProfile()
            ' Branches are checked in order: API_KEY with the key, then a stored profile,
            ' then login and password.
            If getAuthModel = AuthModel.API_KEY Then
                Return submitComposer(vc, getAuthApiKey, spea, scea)
            ElseIf Not _authProfile Is Nothing Then
                Return submitComposer(vc, _authProfile, spea, scea)
            Else
                Return submitComposer(vc, getAuthLogin, getAuthPassword, spea, scea)
            End If
        End Function

    End Class

End Namespace
