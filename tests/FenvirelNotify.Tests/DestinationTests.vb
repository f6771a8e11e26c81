Namespace Tests

    ''' <summary>
    ''' Adding, updating and removing destinations: route formatting, duplicates, custom message
    ''' ids, and scheduled destinations.
    ''' </summary>
    Public Class DestinationTests

        <Fact>
        Public Sub AddsNumbersByRouteRules()
            Dim req As New Request.SMSRequest(TestProfile.create())

            ' A national number takes the default dial code.
            Assert.Equal(Enums.NumberAddInfo.NAI_OK, req.addDestination("0076123456", False))
            ' The zero-prefixed national form ends up stored as 26876123456, in international form
            ' without a plus. The composer then finds it by its short national form.
            Assert.Equal("26876123456", req.getDestinations().getItem(0).getPhoneNumber())
            Assert.Equal(Enums.DestinationMode.DM_ADD, req.getComposer().getDestinationWriteMode("76123456"))

            ' The plus form of the stored number counts as a duplicate, and a hyphenated number is
            ' invalid. A foreign dial code is refused for route even when the local number follows
            ' it. The overload without the Boolean throws on a rejection instead of returning a
            ' code. None of these numbers is added.
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_EXISTS, req.addDestination("+26876123456", False))
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_INVALID, req.addDestination("7612-3456", False))
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_ROUTE, req.addDestination("+447700900123", False))
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_ROUTE, req.addDestination("+4426876123456", False))
            Assert.Throws(Of Exception)(Function() req.addDestination("+447700900123"))
            Assert.Equal(1, req.getDestinationsCount())
        End Sub

        <Fact>
        Public Sub ChecksCustomMessageIds()
            Dim req As New Request.SMSRequest(TestProfile.create())
            Assert.Equal(Enums.NumberAddInfo.NAI_OK, req.addDestination("76123456", False, "cust-42"))
            ' The id is found again through a different form of the same number.
            Assert.Equal("cust-42", req.getMessageId("+26876123456"))

            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_MSGID_EXISTS, req.addDestination("78111222", False, "cust-42"))
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_MSGID_INVALID, req.addDestination("78111222", False, "cust 42!"))
            ' A GUID string has 36 characters and is accepted, while 37 characters is over the
            ' length limit. A space or ! makes an id invalid, and an id already in use is refused.
            Assert.Equal(Enums.NumberAddInfo.NAI_REJTD_MSGID_LENGTH, req.addDestination("78111222", False, New String("x"c, 37)))
            Assert.Equal(Enums.NumberAddInfo.NAI_OK, req.addDestination("78111222", False, Guid.NewGuid().ToString()))
        End Sub

        <Fact>
        Public Sub UpdatesAndRemovesByNumberAndId()
            Dim req As New Request.SMSRequest(TestProfile.create())
            req.addDestination("76123456", False, "a-1")
            req.addDestination("78111222", False)

            Assert.True(req.updateDestination("78111222", "+26879000111"))
            Assert.False(req.destinationExists("78111222"))
            ' Updating to a number that another destination already holds throws.
            Assert.Throws(Of Exception)(Function() req.updateDestination("79000111", "76123456"))

            ' Updating by id moves the destination to a Malawi number and keeps its id.
            Assert.True(req.updateDestinationById("a-1", "+265881234567"))
            Assert.Equal("mw", req.getDestinationCountry("265881234567"))
            Assert.Equal("a-1", req.getMessageId("265881234567"))

            Assert.True(req.removeDestinationById("a-1"))
            ' Removal returns False once nothing matches.
            Assert.False(req.removeDestinationById("a-1"))
            Assert.True(req.removeDestination("+26879000111"))
            Assert.Equal(0, req.getDestinations().getCount())
            ' Text without enough digits is not a destination.
            Assert.False(req.destinationExists("+"))
        End Sub

        <Fact>
        Public Sub RemovingScheduledDestinationByIdMarksItForDeletion()
            Dim sc As Compose.SMSComposer = Compose.SMSComposer.create(New Dictionary(Of String, Object) From {
                {"authProfile", TestProfile.create()}, {"templateId", "TPL-1"}, {"category", 1}, {"scheduled", True}})
            Compose.MessageComposer.populateScheduledDestinations(sc,
                "<destinations><item><to>26876123456</to><messageId>m-1</messageId></item><item><to>26878111222</to><messageId>m-2</messageId></item></destinations>")

            ' Destinations loaded into a scheduled composer start as DM_NONE. Removing one by id
            ' keeps it in the composer, marked DM_DELETE.
            Assert.True(sc.removeDestinationById("m-1"))
            Assert.Equal(Enums.DestinationMode.DM_DELETE, sc.getDestinationWriteModeById("m-1"))
            Assert.Equal(Enums.DestinationMode.DM_NONE, sc.getDestinationWriteModeById("m-2"))
        End Sub

    End Class

End Namespace
