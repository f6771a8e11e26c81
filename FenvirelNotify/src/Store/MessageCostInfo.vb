Namespace Store

    ''' <summary>
    ''' Read-only pair of a message cost and its currency, exposed only through getter functions.
    ''' </summary>
    Public Class MessageCostInfo
        Private _messageCost As Single = 0
        Private _currency As String = String.Empty

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Only same-assembly code can set values; the public constructor leaves cost at zero and
        ''' currency empty.
        ''' </summary>
        Friend Sub New(ByVal cost As Single, ByVal currency As String)
            _messageCost = cost
            _currency = currency
        End Sub
        Public Function getMessageCost() As Single
            Return _messageCost
        End Function
        Public Function getCurrency() As String
            Return _currency
        End Function

    End Class

End Namespace
