Namespace Tests

    ''' <summary>
    ''' An authenticated profile made as AuthRequest.submit makes it: AuthResponse.create reads the
    ''' settings an auth response carries (Data/auth.xml) into the profile's UserData and the
    ''' general message types, without a server.
    ''' </summary>
    Friend Module TestProfile

        Private Class AuthData
            Inherits Response.APIResponse

            Public Sub New(ByVal data As String)
                _dataFragment = data
                _requestHandShake = Enums.RequestHandshake.HSHK_OK
            End Sub
        End Class

        Public Function create() As Store.AuthProfile
            Dim data As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "auth.xml"))
            Return Response.AuthResponse.create(New Object() {New AuthData(data), New Store.AuthProfile()}).getAuthProfile()
        End Function

    End Module

End Namespace
