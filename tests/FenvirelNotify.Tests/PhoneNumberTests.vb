Namespace Tests

    Public Class PhoneNumberTests

        <Fact>
        Public Sub ExtractsNumbersFromText()
            ' Numbers come back as written, with their + or 00 prefix, and the seven-digit run is
            ' skipped. Text with no number gives Nothing rather than an empty array.
            Assert.Equal({"+26876123456", "0026878111222"}, Utils.PhoneUtil.extractPhoneNumbers("Call +26876123456 or 0026878111222, not 1234567."))
            Assert.Null(Utils.PhoneUtil.extractPhoneNumbers("no numbers here"))
        End Sub

        <Theory>
        <InlineData("76123456", True)>
        <InlineData("7612345", False)>
        <InlineData("", False)>
        Public Sub ValidatesNumbers(ByVal number As String, ByVal valid As Boolean)
            ' Eight digits pass, seven do not, and an empty string is invalid.
            Assert.Equal(valid, Utils.PhoneUtil.isValidPhoneNumber(number))
        End Sub

    End Class

End Namespace
