Namespace Tests

    ''' <summary>
    ''' Each request job of the library, end to end against the stand-in server, and the error
    ''' paths they rest on.
    ''' </summary>
    Public Class RequestJobTests
        Inherits ServerTest

        ''' <summary>
        ''' Adds each number through the one-argument addDestination, which throws on a rejected
        ''' number. A bad number therefore fails here rather than at submit.
        ''' </summary>
        Private Shared Function newSMS(ByVal ap As Store.AuthProfile, ByVal text As String, ByVal ParamArray numbers() As String) As Request.SMSRequest
            Dim req As New Request.SMSRequest(ap)
            req.setSender("ACME")
            req.setMessage(text)
            For Each n As String In numbers
                req.addDestination(n)
            Next
            Return req
        End Function

        ''' <summary>Tomorrow at this time in the account's zone (+02:00), to the second.</summary>
        Private Shared Function tomorrow() As Date
            ' UTC plus two hours gives the account's local clock. Rebuilding the Date drops
            ' fractions of a second and leaves its Kind unspecified, so only whole seconds are
            ' sent.
            Dim d As Date = Date.UtcNow.AddHours(2).AddDays(1)
            Return New Date(d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second)
        End Function

        ''' <summary>
        ''' Schedules a two-destination personalised message and checks that both destinations are
        ''' held as scheduled. It returns the message reference, which the later lookups use as the
        ''' template id.
        ''' </summary>
        Private Shared Function scheduleSMS(ByVal ap As Store.AuthProfile, ByVal at As Date) As String
            Dim req As New Request.SMSRequest(ap)
            req.setSender("ACME")
            req.setMessage("Hi {$name}, see you at {$time}")
            req.addDestination("76123456", {"Ann", "9:00"})
            req.addDestination("78111222", {"Bob", "9:30"})
            req.setScheduleDateTime(at, "+02:00")
            Dim mr As Store.MessageReport = report(req.submit())
            Assert.All(destinations(mr), Sub(d) Assert.Equal(Enums.DestinationStatus.DS_SUBMIT_SCHEDULED, d.getStatus()))
            Return mr.getReference()
        End Function

        ''' <summary>
        ''' Delivery reports are requested by setting the message reference as the template id.
        ''' </summary>
        Private Shared Function reportOf(ByVal ap As Store.AuthProfile, ByVal ref As String) As Response.APIResponse
            Dim req As New Request.MessageDeliveryRequest(ap)
            req.setTemplateId(ref)
            Return req.submit()
        End Function

        <Fact>
        Public Sub AuthenticatesWithPasswordOrApiKey()
            Dim ap As Store.AuthProfile = login("demo", "s3cret")
            Assert.True(ap.authenticated())
            ' A password login fills the user data with the default dial code, and with the time
            ' zone as separate region and city parts.
            Assert.Equal("268", ap.getUserData().getDefaultDialCode())
            Assert.Equal({"Africa", "Mbabane"}, ap.getUserData().getDefaultTimeZone())

            Dim req As New Request.AuthRequest()
            req.setAuthApiKey("demo-7f3a9c21e4b84d05")
            Assert.True(req.authenticate().authenticated())

            ' A wrong password surfaces as a RequestException carrying HSHK_ERR_UA_AUTH, not as a
            ' False from authenticated().
            Dim ex As Request.RequestException = Assert.Throws(Of Request.RequestException)(Function() login("demo", "wrong"))
            Assert.Equal(Enums.RequestHandshake.HSHK_ERR_UA_AUTH, ex.getRequestHandshake())
        End Sub

        <Fact>
        Public Sub ReadsCreditBalance()
            Dim r As Response.CreditBalanceResponse = DirectCast(New Request.CreditBalanceRequest(login("demo", "s3cret")).submit(), Response.CreditBalanceResponse)
            Assert.Equal(100.0F, r.getBalance())
            Assert.Equal("SZL", r.getCurrencyCode())
            Assert.True(r.isCurrencyPriced())

            ' A comma-separated culture reads the server's dot the same way.
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            ' Under de-DE the comma is the decimal separator, so a culture-bound parse of the
            ' server's 0.3 would not give 0.3. The previous culture is restored in Finally so
            ' later tests do not run under de-DE.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                Assert.Equal(0.3F, DirectCast(New Request.CreditBalanceRequest(login("thrifty", "pennies")).submit(), Response.CreditBalanceResponse).getBalance())
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
        End Sub

        <Fact>
        Public Sub SendsPlainPersonalisedAndScheduledSMS()
            Dim ap As Store.AuthProfile = login("demo", "s3cret")

            ' Plain, XML, two parts.
            Dim d As Store.MessageDestination = destinations(report(newSMS(ap, "Meeting moved to 10:00." & New String("."c, 150), "76123456").submit()))(0)
            Assert.Equal(Enums.DestinationStatus.DS_SUBMITTED, d.getStatus())
            Assert.Equal(2, d.getMessageCount())
            Assert.Equal("26876123456", d.getPhoneNumber())
            Assert.False(String.IsNullOrEmpty(d.getMessageId()))

            ' By login and password, the handlers see the progress and the completion.
            Dim sc As New Compose.SMSComposer(ap)
            sc.setSender("ACME")
            sc.setMessage("Hi")
            sc.addDestination("76123456")
            Dim seen As New List(Of Integer)
            ' The handlers may see several progress steps, and only the last two are checked. They
            ' must be 100 then the completion marker -1, so completion is reported after the final
            ' progress step.
            Request.SMSRequest.submitComposer(sc, CObj("demo"), "s3cret",
                New Events.SubmitProgressEventHandler(Sub(s, ea) seen.Add(ea.getPercentage())),
                New Events.SubmitCompletedEventHandler(Sub(s) seen.Add(-1)))
            Assert.Equal({100, -1}, seen.Skip(seen.Count - 2))

            ' Personalised, URL-encoded: each destination gets its own text.
            Dim req As New Request.SMSRequest(ap)
            req.setRequestContentType(Enums.DataContentType.DCT_WWW_URL_ENCODED)
            req.setSender("ACME")
            req.setMessage("Hello {$name}, you owe {$amount}")
            req.addDestination("76123456", {"Ann", "10"})
            req.addDestination("78111222", {"Bob", "5"})
            Dim mr As Store.MessageReport = report(req.submit())
            Assert.True(mr.isPersonalised())
            ' Each destination gets the template filled with its own values, in the order the
            ' destinations were added.
            Assert.Equal({"Hello Ann, you owe 10", "Hello Bob, you owe 5"}, destinations(mr).Select(Function(x) x.getMessage()))

            ' Scheduled, URL-encoded: waits, and is paid for now.
            req = newSMS(ap, "Reminder", "79000111")
            req.setRequestContentType(Enums.DataContentType.DCT_WWW_URL_ENCODED)
            req.setScheduleDateTime(tomorrow(), "+02:00")
            ' The scheduled message is held rather than sent, yet its part is charged at submit.
            Assert.Equal(Enums.DestinationStatus.DS_SUBMIT_SCHEDULED, destinations(report(req.submit()))(0).getStatus())

            ' Six parts at 0.25 each: two for the long text, one for Hi, one for each personalised
            ' destination and one for the scheduled message.
            Assert.Equal(100 - 6 * 0.25F, balance(ap))
        End Sub

        <Fact>
        Public Sub SendsSeveralSMSInOneRequest()
            Dim ap As Store.AuthProfile = login("demo", "s3cret")
            Dim multi As New Request.MultiSMSRequest(ap)
            For Each n As String In {"76123456", "78111222"}
                ' Each composer comes from the multi request and is added back to it. One submit
                ' returns a report per message, each with its own reference.
                Dim sc As Compose.SMSComposer = multi.createMessage()
                sc.setSender("ACME")
                sc.setMessage("Your number is " & n)
                sc.addDestination(n)
                multi.addMessage(sc)
            Next
            Dim reports As Collections.MessageReportList = DirectCast(multi.submit(), Response.MessageResponse).getReports()
            Assert.Equal(2, reports.getCount())
            Assert.Equal("Your number is 78111222", reports.getItem(1).getMessage())
            Assert.Equal("26878111222", reports.getItem(1).getDestinations().getItem(0).getPhoneNumber())
            Assert.NotEqual(reports.getItem(0).getReference(), reports.getItem(1).getReference())
            ' Two one-part messages at 0.25 leave 99.5.
            Assert.Equal(99.5F, balance(ap))
        End Sub

        <Fact>
        Public Sub SendsVoiceByTemplateAndFromAudioFile()
            Dim ap As Store.AuthProfile = login("demo", "s3cret")
            Dim req As New Request.VoiceRequest(ap)
            req.setSender("ACME")
            req.setTemplateReference("welcome-01")
            req.addDestination("76123456")
            Dim mr As Store.MessageReport = report(req.submit())
            ' A voice message sent by stored template is reported in the voice category.
            Assert.Equal(Enums.MessageCategory.MC_VOICE, mr.getMessageCategory())
            Assert.Equal(Enums.DestinationStatus.DS_SUBMITTED, destinations(mr)(0).getStatus())

            ' Multipart: the server answers 1505 when no audio reached it.
            Dim file As String = IO.Path.GetTempFileName()
            Try
                IO.File.WriteAllBytes(file, {82, 73, 70, 70, 0, 1, 2, 3})
                Dim vc As New Compose.VoiceComposer(ap)
                vc.setSender("ACME")
                ' The bytes are only file content for the upload; the multipart request has to
                ' carry the file for the server to accept it.
                vc.setOfflineVoice(file)
                vc.addDestination("78111222")
                Assert.Equal(Enums.DestinationStatus.DS_SUBMITTED, destinations(report(Request.VoiceRequest.submitComposer(vc, ap)))(0).getStatus())
            Finally
                ' The temporary file is deleted even when an assertion fails.
                IO.File.Delete(file)
            End Try
            ' The two voice messages together take 1.0 off the balance.
            Assert.Equal(99.0F, balance(ap))
        End Sub

        <Fact>
        Public Sub ReportsMessageAndDestinationsDelivery()
            Dim ap As Store.AuthProfile = login("demo", "s3cret")
            Dim sent As Store.MessageReport = report(newSMS(ap, "Hello", "76123456", "78111222").submit())

            ' A delivery report for the sent reference lists both destinations as delivered, each
            ' with a delivery time.
            Dim mr As Store.MessageReport = report(reportOf(ap, sent.getReference()))
            Assert.True(mr.isDeliveryReport())
            Assert.Equal(2, mr.getDestinationsCount())
            Assert.All(destinations(mr), Sub(d)
                                             Assert.Equal(Enums.DestinationStatus.DS_DELIVERED, d.getStatus())
                                             Assert.True(d.getDeliveryReportDateTime().HasValue)
                                         End Sub)

            Dim dreq As New Request.DestinationsDeliveryRequest(ap)
            dreq.setReference(sent.getReference())
            ' Asking by one message id returns only that destination.
            dreq.addMessageId(destinations(sent)(1).getMessageId())
            Dim ds As List(Of Store.MessageDestination) = destinations(report(dreq.submit()))
            Assert.Equal("26878111222", ds.Single().getPhoneNumber())
            Assert.Equal(Enums.DestinationStatus.DS_DELIVERED, ds.Single().getStatus())

            ' Reports come gzipped: a character split by a 4096-byte read is decoded whole.
            Dim text As String = "x" & New String("é"c, 3000)
            ' The leading x shifts each two-byte UTF-8 é by one byte. Byte 4096 is then the first
            ' half of an é, so the read boundary falls inside a character.
            Assert.Equal(text, Utils.MessageUtil.gzDecompress(Utils.MessageUtil.gzCompress(text)))
        End Sub

        <Fact>
        Public Sub LoadsAndUpdatesScheduledMessages()
            Dim ap As Store.AuthProfile = login("demo", "s3cret")
            Dim ref As String = scheduleSMS(ap, tomorrow())
            Dim req As New Request.ScheduledMessageRequest(ap)

            ' Without a range, every pending SMS schedule is listed. A range covering tomorrow
            ' finds the one message, and a past range gives Nothing rather than an empty list.
            Assert.Equal(ref, req.loadMessages(Enums.MessageCategory.MC_SMS).getItem(0).getTemplateId())
            Assert.Equal(1, req.loadMessages(Enums.MessageCategory.MC_SMS, Date.Today, Date.Today.AddDays(3), "+02:00").getCount())
            Assert.Null(req.loadMessages(Enums.MessageCategory.MC_SMS, Date.Today.AddDays(-9), Date.Today.AddDays(-1), "+02:00"))

            Dim sc As Compose.SMSComposer = DirectCast(req.loadMessage(ref), Compose.SMSComposer)
            Assert.Equal("Hi {$name}, see you at {$time}", sc.getMessage())
            ' loadDestinations fills the composer's destinations and returns their count, here Ann
            ' and Bob.
            Assert.Equal(2, req.loadDestinations(sc))

            ' New text, Bob deleted, Cy added.
            sc.setMessage("Hi {$name}, now at {$time}", True)
            Assert.True(sc.removeDestinationById(sc.getMessageId("78111222")))
            sc.addDestination("79000111", {"Cy", "10:00"})
            ' The update report lists only the changed destinations, Bob deleted then Cy
            ' scheduled. Ann is unchanged and absent from it, yet the delivery report shows that
            ' she takes the new text.
            Dim changed As List(Of Store.MessageDestination) = destinations(report(req.updateMessage(sc)))
            Assert.Equal(New Enums.DestinationStatus() {Enums.DestinationStatus.DS_SCHEDULE_DELETED, Enums.DestinationStatus.DS_SUBMIT_SCHEDULED}, changed.Select(Function(d) d.getStatus()).ToArray())
            Assert.Equal({"Hi Ann, now at 9:00", "Hi Cy, now at 10:00"}, destinations(report(reportOf(ap, ref))) _
                .Where(Function(d) d.getStatus() = Enums.DestinationStatus.DS_SUBMIT_SCHEDULED).Select(Function(d) d.getMessage()))
            ' The balance stays at two parts at 0.25 after one destination was dropped and one was
            ' added.
            Assert.Equal(100 - 2 * 0.25F, balance(ap))

            ' Removal by number marks the destination for deletion too: Cy goes.
            Dim again As Compose.SMSComposer = DirectCast(req.loadMessage(ref), Compose.SMSComposer)
            req.loadDestinations(again)
            ' Removal by number on a freshly loaded composer also marks the destination for
            ' deletion, so after the update only Ann is loaded.
            Assert.True(again.removeDestination("79000111"))
            req.updateMessage(again)
            Assert.Equal(1, req.loadDestinations(DirectCast(req.loadMessage(ref), Compose.SMSComposer)))
        End Sub

        <Fact>
        Public Sub DispatchesAndCancelsScheduledMessages()
            Dim ap As Store.AuthProfile = login("demo", "s3cret")
            Dim req As New Request.ScheduledMessageRequest(ap)

            Dim sent As Compose.MessageComposer = req.loadMessage(scheduleSMS(ap, tomorrow()))
            ' Dispatching sends the scheduled message at once. Every destination then reports
            ' delivered, and a later cancel is refused as already processed.
            req.dispatchMessage(sent)
            Assert.All(destinations(report(reportOf(ap, sent.getTemplateId()))), Sub(d) Assert.Equal(Enums.DestinationStatus.DS_DELIVERED, d.getStatus()))
            Assert.Equal(Enums.RequestHandshake.HSHK_ERR_SM_PROCESSED, Assert.Throws(Of Request.RequestException)(Function() req.cancelSchedule(sent)).getRequestHandshake())

            ' Cancelling gives the cost back; a second cancel is refused.
            Dim kept As Compose.MessageComposer = req.loadMessage(scheduleSMS(ap, tomorrow()))
            req.cancelSchedule(kept)
            ' Only the dispatched message's two parts stay paid; the cancelled message's cost is
            ' returned.
            Assert.Equal(100 - 2 * 0.25F, balance(ap))
            Assert.Equal(Enums.RequestHandshake.HSHK_ERR_SM_CANCELLED, Assert.Throws(Of Request.RequestException)(Function() req.cancelSchedule(kept)).getRequestHandshake())
            ' With one message dispatched and one cancelled, no SMS schedule remains, so the list
            ' is Nothing.
            Assert.Null(req.loadMessages(Enums.MessageCategory.MC_SMS))
        End Sub

        <Fact>
        Public Sub RefusesUnknownReferencesAndIds()
            Dim ap As Store.AuthProfile = login("demo", "s3cret")
            Dim sent As String = report(newSMS(ap, "Hello", "76123456").submit()).getReference()

            ' Each unknown key maps to its own handshake: an unknown reference for a delivery
            ' report, an unknown reference for a scheduled load, and an unknown message id under a
            ' valid reference.
            Assert.Equal(Enums.RequestHandshake.HSHK_ERR_MR_REFERENCE_ID, Assert.Throws(Of Request.RequestException)(Function() reportOf(ap, "TPL-none")).getRequestHandshake())
            Dim ex As Request.RequestException = Assert.Throws(Of Request.RequestException)(Function() New Request.ScheduledMessageRequest(ap).loadMessage("TPL-none"))
            Assert.Equal(Enums.RequestHandshake.HSHK_ERR_SM_REFERENCE_ID, ex.getRequestHandshake())

            Dim dreq As New Request.DestinationsDeliveryRequest(ap)
            dreq.setReference(sent)
            dreq.addMessageId("no-such-id")
            Assert.Equal(Enums.RequestHandshake.HSHK_ERR_SM_MESSAGE_ID, Assert.Throws(Of Request.RequestException)(Function() dreq.submit()).getRequestHandshake())
        End Sub

        <Fact>
        Public Sub RejectsUnroutableNumbersAndUnpaidDestinations()
            ' The client checks only dial code and length; the server finds no network for 71.
            Dim ap As Store.AuthProfile = login("demo", "s3cret")
            ' The client accepts 71234567 because it checks only dial code and length, and the
            ' server rejects it for network. Only the submitted part is charged: 100 - 0.25 =
            ' 99.75.
            Dim ds As List(Of Store.MessageDestination) = destinations(report(newSMS(ap, "Hello", "76123456", "71234567").submit()))
            Assert.Equal(New Enums.DestinationStatus() {Enums.DestinationStatus.DS_SUBMITTED, Enums.DestinationStatus.DS_REJECTED_NETWORK}, ds.Select(Function(d) d.getStatus()).ToArray())
            Assert.Equal(99.75F, balance(ap))

            ' 0.30 pays for one part: the second destination is rejected for credit.
            ap = login("thrifty", "pennies")
            ' After the first part, 0.30 - 0.25 = 0.05 is left, too little for the second part.
            ' The server rejects the second destination for credit and charges only the first.
            ds = destinations(report(newSMS(ap, "Hello", "76123456", "78111222").submit()))
            Assert.Equal(New Enums.DestinationStatus() {Enums.DestinationStatus.DS_SUBMITTED, Enums.DestinationStatus.DS_REJECTED_INSUFF_CREDIT}, ds.Select(Function(d) d.getStatus()).ToArray())
            Assert.Equal(0.05F, balance(ap))
        End Sub

    End Class

End Namespace
