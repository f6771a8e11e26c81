Namespace Tests

    ''' <summary>
    ''' Starts the stand-in API server (stubs/NotifyServer) in-process on a free port for each test,
    ''' and points every request at 127.0.0.1 over HTTP. Host and port are Shared in NotifyRequest,
    ''' so the classes built on this share one collection and never run at the same time.
    ''' </summary>
    <Collection("NotifyServer")>
    Public MustInherit Class ServerTest
        Implements IDisposable

        Private ReadOnly _server As New Global.NotifyServer.Server()

        Public Sub New()
            ' The test runner shadow-copies assemblies, so the data file is named from the output folder.
            _server.Start(0, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "accounts.xml"))
            Request.NotifyRequest.setHost("127.0.0.1")
            Request.NotifyRequest.useSecureConnection(False, _server.Port)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _server.Stop()
        End Sub

        Protected Shared Function login(ByVal user As String, ByVal password As String) As Store.AuthProfile
            Dim req As New Request.AuthRequest()
            req.setAuthModel(Enums.AuthModel.PORTAL_PASS)
            req.setAuthLogin(user)
            req.setAuthPassword(password)
            Return req.authenticate()
        End Function

        Protected Shared Function balance(ByVal ap As Store.AuthProfile) As Single
            Return DirectCast(New Request.CreditBalanceRequest(ap).submit(), Response.CreditBalanceResponse).getBalance()
        End Function

        ''' <summary>The one report of a send, with its destinations.</summary>
        Protected Shared Function report(ByVal r As Response.APIResponse) As Store.MessageReport
            Dim reports As Collections.MessageReportList = DirectCast(r, Response.MessageResponse).getReports()
            Assert.Equal(1, reports.getCount())
            Return reports.getItem(0)
        End Function

        Protected Shared Function destinations(ByVal mr As Store.MessageReport) As List(Of Store.MessageDestination)
            Return mr.getDestinations().Cast(Of Store.MessageDestination)().ToList()
        End Function

    End Class

End Namespace
