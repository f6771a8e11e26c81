Imports System.Xml
Imports Fenvirel.Notify.Utils

Imports Fenvirel.Notify.Store

Namespace Response

    ''' <summary>
    ''' Authentication reply. It copies the status and handshake from a base APIResponse and, when
    ''' given a profile, fills that profile from the reply's data fragment.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True), _
     System.Runtime.InteropServices.Guid("EAD7A2C0-F7F2-4C8F-9161-B80EF763E0DD"), _
     System.Runtime.InteropServices.ProgId("Notify.AuthResponse")> _
    Public Class AuthResponse
        Inherits APIResponse

        ''' <summary>
        ''' The same AuthProfile object the caller passed in, not a copy, so filling it here also
        ''' updates the caller's reference. It is Nothing when no profile was passed.
        ''' </summary>
        Private _authProfile As AuthProfile

        ''' <summary>
        ''' Private, so instances only come from create.
        ''' </summary>
        Private Sub New()
            _authProfile = Nothing
        End Sub

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function create(ByVal data() As Object) As AuthResponse
            ' data(0) must be the base APIResponse and data(1) the profile, which may be Nothing.
            ' Any other length throws here, and wrong element types make DirectCast throw
            ' InvalidCastException.
            If data Is Nothing OrElse data.Length <> 2 Then
                Throw New Exception("Invalid data for creating authentication response data.")
            End If
            Dim auth As New AuthResponse()
            auth._authProfile = DirectCast(data(1), AuthProfile)
            auth._httpStatusCode = DirectCast(data(0), APIResponse).getHTTPStatusCode()
            auth._requestHandShake = DirectCast(data(0), APIResponse).getRequestHandShake()
            ' The profile is filled only when one is given and the fragment is non-empty.
            ' Otherwise it stays unauthenticated.
            If Not auth._authProfile Is Nothing Then
                Dim dataFragment As String = DirectCast(data(0), APIResponse).getDataFragment()
                If Not String.IsNullOrEmpty(dataFragment) Then
                    Dim xmlDoc As New XmlDocument()
                    xmlDoc.LoadXml(dataFragment)
                    Dim node As XmlNode = xmlDoc.SelectSingleNode("data")
                    ' This is the call that marks the profile authenticated, which submitComposer
                    ' requires.
                    auth._authProfile.extractUserData(node)
                    ' MessageUtil.extractGeneralData receives the same data node after the profile
                    ' has read it.
                    MessageUtil.extractGeneralData(node)
                End If
            End If
            Return auth
        End Function

        ''' <summary>
        ''' Nothing when create received no profile.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function getAuthProfile() As AuthProfile
            Return _authProfile
        End Function

    End Class

End Namespace
