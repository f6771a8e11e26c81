' Turns a credit balance API reply into typed values. create parses the reply's XML data fragment
' and finds the data/balance element. It copies the status code and handshake from the raw reply,
' then reads four child values through MessageUtil.assertGetNode. The getters just return these
' fields; the constructor's zero, empty and False values remain only on instances not filled by
' create.
Imports System.Xml
Imports Fenvirel.Notify.Utils

Namespace Response

    <System.Runtime.InteropServices.ComVisible(True), _
     System.Runtime.InteropServices.Guid("F9DAADDC-EE59-47D1-839D-A09E7B865DD0"), _
     System.Runtime.InteropServices.ProgId("Notify.CreditBalanceResponse")> _
    Public Class CreditBalanceResponse
        Inherits APIResponse

        Private _balance As Single
        Private _currencyCode As String
        Private _currencyName As String
        Private _currencyPriced As Boolean

        Public Sub New()
            _balance = 0.0F
            _currencyCode = String.Empty
            _currencyName = String.Empty
            _currencyPriced = False
        End Sub

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function getBalance() As Single
            Return _balance
        End Function

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function getCurrencyName() As String
            Return _currencyName
        End Function

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function getCurrencyCode() As String
            Return _currencyCode
        End Function

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function isCurrencyPriced() As Boolean
            Return _currencyPriced
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function create(ByVal apiResp As APIResponse) As CreditBalanceResponse
            Dim dataFrag As String = apiResp.getDataFragment()
            ' A null or empty fragment throws here, before any XML parsing; malformed XML would
            ' instead throw from LoadXml.
            If String.IsNullOrEmpty(dataFrag) Then
                Throw New Exception("Invalid response data fragment.")
            End If
            Dim xmlDoc As New XmlDocument()
            xmlDoc.LoadXml(dataFrag)
            ' SelectSingleNode yields Nothing when no data/balance element exists, and that
            ' Nothing is what assertGetNode then receives.
            Dim creditNode As XmlNode = xmlDoc.SelectSingleNode("data/balance")
            Dim balanceResp As New CreditBalanceResponse()
            balanceResp._httpStatusCode = apiResp.getHTTPStatusCode()
            balanceResp._requestHandShake = apiResp.getRequestHandShake()
            ' The amount is read with the invariant culture, whose decimal separator is a dot.
            balanceResp._balance = Convert.ToSingle(DirectCast(MessageUtil.assertGetNode(creditNode, "amount", False), XmlNode).InnerText, Globalization.CultureInfo.InvariantCulture)
            balanceResp._currencyCode = DirectCast(MessageUtil.assertGetNode(creditNode, "currencyCode", False), XmlNode).InnerText
            balanceResp._currencyName = DirectCast(MessageUtil.assertGetNode(creditNode, "currencyName", False), XmlNode).InnerText
            ' The VB string-to-Boolean conversion accepts True or False in any case and numeric
            ' text, so "true" gives True and "0" gives False; other text throws.
            balanceResp._currencyPriced = CType(DirectCast(MessageUtil.assertGetNode(creditNode, "currencyPriced", False), XmlNode).InnerText, Boolean)
            Return balanceResp
        End Function

    End Class

End Namespace
