Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Response
Imports Fenvirel.Notify.Store

Namespace Request

    ''' <summary>
    ''' <tt>CreditBalanceRequest</tt> represents a request object
    ''' used to submit a request for existing messaging credits
    ''' within a user account. 
    ''' </summary>
    <ComVisible(True)> _
    <Guid("30AD4D32-4D3F-434a-AE98-21CFB221DF29")> _
    <ProgId("Notify.CreditBalanceRequest")> _
    Public Class CreditBalanceRequest
        Inherits NotifyRequest

        ''' <summary>
        ''' Class constructor. 
        ''' </summary>
        Public Sub New()
            init()
        End Sub

        ''' <summary>
        ''' Class constructor. 
        ''' </summary>
        ''' <param name="p">Instance of <tt>AuthProfile</tt> class
        ''' containing user authentication details.</param>
        Public Sub New(ByVal p As AuthProfile)
            MyBase.New(p)
            init()
        End Sub

        ''' <summary>
        ''' The resource is set here and again in submit, so it is correct at submit even if it was
        ''' changed in between.
        ''' </summary>
        Private Sub init()
            setRequestResource("report/balance")
        End Sub

        ''' <summary>
        ''' Submits a credit balance request to the Notify API
        ''' service and returns the response data.
        ''' </summary>
        ''' <returns><tt>APIResponse</tt> instance containing response
        ''' data.</returns>
        Public Overrides Function submit() As APIResponse
            _progressPercentage = 0
            setRequestResource("report/balance")
            ' Reports 0 first and then 100 once the request is initialised, before any response
            ' arrives.
            updateRequestSubmitProgress()
            initHttpRequest()
            _progressPercentage = 100
            updateRequestSubmitProgress()
            Return CreditBalanceResponse.create(MyBase.submit())
        End Function
    End Class
End Namespace
