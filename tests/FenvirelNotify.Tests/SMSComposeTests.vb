Namespace Tests

    ''' <summary>
    ''' Composing an SMS through SMSRequest, as the add-in's send dialog does: the text, its parts
    ''' and variables, and the personalised preview.
    ''' </summary>
    Public Class SMSComposeTests

        <Fact>
        Public Sub ComposesPlainSMSFromSheetCells()
            Dim req As New Request.SMSRequest(TestProfile.create())
            req.setMessage("Meeting moved to 10:00")
            req.setSender("ACME")

            ' One cell may hold several numbers; invalid ones are skipped.
            Assert.Equal(2, req.addDestinationsFromTextStream("76123456; +265881234567, 12345"))
            Assert.Equal({"26876123456", "265881234567"},
                         req.getDestinations().Cast(Of Store.ComposerDestination)().Select(Function(d) d.getPhoneNumber()))
            ' A number is matched to its country by dial code, with or without the plus: 268 gives
            ' sz and 265 gives mw.
            Assert.Equal("sz", req.getDestinationCountry("+26876123456"))
            Assert.Equal("mw", req.getDestinationCountry("265881234567"))
            ' The 22-character text fits in one part.
            Assert.Equal(1, req.getMessageCount())
        End Sub

        <Fact>
        Public Sub ComposesPersonalisedSMSWithPreview()
            Dim req As New Request.SMSRequest(TestProfile.create())
            req.setMessage("Hello {$name}, you owe {$amount}")

            Assert.True(req.isPersonalised())
            ' The same number may take several sets of values.
            Assert.Equal(Enums.NumberAddInfo.NAI_OK, req.addDestination("76123456", False, {"Ann", "10"}))
            Assert.Equal(Enums.NumberAddInfo.NAI_OK, req.addDestination("+26876123456", False, {"Bob", "5"}))
            ' The preview for the national form returns both texts in the order they were added.
            Assert.Equal({"Hello Ann, you owe 10", "Hello Bob, you owe 5"}, req.getPersonalisedMessagePreview("76123456"))
        End Sub

        <Theory>
        <InlineData(0, Enums.TextMessageType.TEXT, 0)>
        <InlineData(160, Enums.TextMessageType.TEXT, 1)>
        <InlineData(161, Enums.TextMessageType.TEXT, 2)>
        <InlineData(70, Enums.TextMessageType.UNICODE, 1)>
        <InlineData(71, Enums.TextMessageType.UNICODE, 2)>
        Public Sub CountsPartsByTypeLengths(ByVal length As Integer, ByVal type As Enums.TextMessageType, ByVal parts As Integer)
            TestProfile.create()
            ' A text part holds 160 characters and a Unicode part 70, so one character more makes
            ' two parts; an empty text has no parts.
            Assert.Equal(parts, Request.SMSRequest.getMessageCount(New String("a"c, length), type))
        End Sub

        <Fact>
        Public Sub SetsMessageTypeByLabelOrValue()
            Dim req As New Request.SMSRequest(TestProfile.create())
            ' The Ex setter takes a type label, an Integer or a Short; the values 0 and 2 give
            ' TEXT and FLASH_TEXT.
            req.setMessageTypeEx("UNICODE")
            Assert.Equal(Enums.TextMessageType.UNICODE, req.getMessageType())
            req.setMessageTypeEx(0)
            Assert.Equal(Enums.TextMessageType.TEXT, req.getMessageType())
            req.setMessageTypeEx(CShort(2))
            Assert.Equal(Enums.TextMessageType.FLASH_TEXT, req.getMessageType())
        End Sub

        <Fact>
        Public Sub FindsVariablesInText()
            ' A name has at least two characters; "{$a}", "{name}" and "{0}" are plain text.
            Assert.Equal({"name", "amount", "name"}, Request.SMSRequest.getMessageVariables("Hi {$name}, {$amount} for {$name}; {$a} {name} {0}"))
            ' With no variables the result is Nothing, not an empty array.
            Assert.Null(Request.SMSRequest.getMessageVariables("Hi {0}"))
        End Sub

        <Fact>
        Public Sub SwitchingPersonalisationClearsDestinations()
            Dim req As New Request.SMSRequest(TestProfile.create())
            req.setMessage("Hi all")
            req.addDestination("76123456", False)

            ' Turning a plain text into a personalised one drops every destination, since none of
            ' them has values for the variables.
            req.setMessage("Hi {$name}")
            Assert.Equal(0, req.getDestinationsCount())

            ' Numbers added before any text have no values for a first personalised text.
            req = New Request.SMSRequest(TestProfile.create())
            req.addDestination("76123456", False)
            req.setMessage("Hi {$name}")
            Assert.Equal(0, req.getDestinationsCount())
        End Sub

        <Fact>
        Public Sub RejectsValuesThatDoNotFitTheMessage()
            Dim req As New Request.SMSRequest(TestProfile.create())
            ' With no text set, the message is not personalised, so values are refused.
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_NON_PSND, req.addDestination("76123456", False, {"Ann", "10"}))

            req.setMessage("Hello {$name}, you owe {$amount}")
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_VALUES_EMPTY, req.addDestination("76123456", False))
            ' Values must match the two variables in count, and none may be empty.
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_VALUES_COUNT, req.addDestination("76123456", False, {"Ann"}))
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_VALUES_MISVAL, req.addDestination("76123456", False, {"Ann", ""}))
            Assert.Equal(Enums.NumberAddInfo.NAI_OK, req.addDestination("76123456", False, {"Ann", "10"}))
            ' An exact repeat of number and values is refused, while the same number with
            ' different values is accepted.
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_VALUES_EXIST, req.addDestination("76123456", False, {"Ann", "10"}))
        End Sub

    End Class

End Namespace
