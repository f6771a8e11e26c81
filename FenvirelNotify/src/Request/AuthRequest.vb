' Sends a request to the "auth" resource and wraps the base response, together with a locally
' built AuthProfile, in an AuthResponse. The profile copies the model and its matching credentials
' from this request's own getters. A PORTAL_PASS model gets only the login and password, an
' API_KEY model gets only the key, and any other model gets only the model.
Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Response
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Build
Imports Fenvirel.Notify.Store

Namespace Request

    <ComVisible(True)> _
    <Guid("A8C34770-E0E4-4566-B3AA-05E945FEE031")> _
    <ProgId("Notify.AuthRequest")> _
    Public Class AuthRequest
        Inherits NotifyRequest

        Public Sub New()
            _loadaps = True
        End Sub

        Private Function initAuthProfile() As AuthProfile
            Dim ap As AuthProfile = Nothing
            ' The constructor sets _loadaps to True; when it is False the AuthResponse carries
            ' Nothing as its profile.
            If _loadaps Then
                Dim model As AuthModel = getAuthModel()
                ap = New AuthProfile()
                ap.setAuthModel(model)
                If model = AuthModel.PORTAL_PASS Then
                    ap.setAuthLogin(getAuthLogin())
                    ap.setAuthPassword(getAuthPassword())
                ElseIf model = AuthModel.API_KEY Then
                    ap.setAuthApiKey(getAuthApiKey())
                End If
            End If
            Return ap
        End Function

        <ComVisible(True)> _
        Public Function authenticate() As AuthProfile
            Return DirectCast(submit(), AuthResponse).getAuthProfile()
        End Function

        <ComVisible(True)> _
        Public Overrides Function submit() As APIResponse
            _progressPercentage = 0
            setRequestResource("auth")
            ' Progress goes to 60 and then 100 before initHttpRequest and the base submit run, so
            ' handlers see 100 before any HTTP work starts.
            _progressPercentage += 60
            updateRequestSubmitProgress()
            _progressPercentage += 40
            updateRequestSubmitProgress()
            initHttpRequest()
            Dim result As APIResponse = MyBase.submit()
            Dim ap As AuthProfile = initAuthProfile()
            Return AuthResponse.create(New Object() {result, ap})
        End Function
    End Class
End Namespace
