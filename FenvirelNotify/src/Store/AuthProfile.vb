' Holds one account's credentials and authentication state. The Friend setters store a login,
' password, API key or auth model, throwing on empty values or an unknown model; the getters
' return what was stored, so unset strings come back as Nothing. The authenticated flag starts
' False and turns True only when extractUserData builds UserData from an XML node.
' VoiceRequest.submitComposer refuses profiles still in that unauthenticated state.
Imports System.Xml
Imports Fenvirel.Notify.Enums

Namespace Store

    ''' <summary>
    ''' Class for capturing or holding user authentication information.   
    ''' It contains data such as account number, full name and email,
    ''' login name, API authentication key and other related data.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Class AuthProfile

        Private _authLogin As String
        Private _authPassword As String
        Private _authApiKey As String
        ''' <summary>
        ''' Holds the enum's default value until setAuthModel is called.
        ''' </summary>
        Private _authModel As AuthModel

        Private _authed As Boolean
        Private _userData As UserData

        ''' <summary>
        ''' Friend constructor: instances are created only inside this assembly, starting
        ''' unauthenticated with no user data.
        ''' </summary>
        Friend Sub New()
            _authed = False
            _userData = Nothing
        End Sub

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function authenticated() As Boolean
            Return _authed
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Sub setAuthModel(ByVal model As AuthModel)
            ' Only PORTAL_PASS and API_KEY are accepted; any other value throws and leaves the
            ' previous model in place.
            Select Case model
                Case AuthModel.PORTAL_PASS, AuthModel.API_KEY
                    _authModel = model
                Case Else
                    Throw New Exception("Invalid authentication model specifier.")
            End Select
        End Sub

        Friend Function getAuthModel() As AuthModel
            Return _authModel
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Sub setAuthLogin(ByVal login As String)
            If String.IsNullOrEmpty(login) Then
                Throw New Exception("Missing or invalid authentication login.")
            End If
            _authLogin = login
        End Sub

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Function getAuthLogin() As String
            Return _authLogin
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Sub setAuthPassword(ByVal psswd As String)
            If String.IsNullOrEmpty(psswd) Then
                Throw New Exception("Missing or invalid authentication password.")
            End If
            _authPassword = psswd
        End Sub

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Function getAuthPassword() As String
            Return _authPassword
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Sub setAuthApiKey(ByVal key As String)
            If String.IsNullOrEmpty(key) Then
                Throw New Exception("Missing or invalid authentication API Key.")
            End If
            _authApiKey = key
        End Sub

        Friend Function getAuthApiKey() As String
            Return _authApiKey
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Sub extractUserData(ByVal node As XmlNode)
            ' The flag is set only after UserData.create returns, so if that call throws, the
            ' profile keeps its earlier authenticated state.
            _userData = UserData.create(node)
            _authed = True
        End Sub

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Function getUserData() As UserData
            Return _userData
        End Function

    End Class

End Namespace
