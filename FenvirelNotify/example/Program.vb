''' <summary>
''' The library's example: runs each request job against the API at the address given, and prints
''' what the server returned. Against the stand-in server (stubs/NotifyServer):
'''   mono FenvirelNotify.Example.exe http://127.0.0.1:8080 demo s3cret demo-7f3a9c21e4b84d05
''' The numbers below are on the demo account's route (Eswatini, 268).
''' </summary>
Module Program

    ''' <summary>
    ''' Only the server address, login and password are required, so fewer than three arguments
    ''' prints usage and returns exit code 2; the API key and audio file are optional.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: mono FenvirelNotify.Example.exe <http://host:port> <login> <password> [apiKey] [audioFile]")
            Return 2
        End If
        Dim server As New Uri(args(0))
        ' These calls go to the type, not an instance, and both run before any request is built or
        ' submitted; the port from the URI is passed whatever the scheme.
        Request.NotifyRequest.setHost(server.Host)
        Request.NotifyRequest.useSecureConnection(server.Scheme = "https", server.Port)

        ' Authenticate with login and password, and with an API key.
        Dim auth As New Request.AuthRequest()
        auth.setAuthModel(Enums.AuthModel.PORTAL_PASS)
        auth.setAuthLogin(args(1))
        auth.setAuthPassword(args(2))
        ' This profile is the one handed to every later request; the API-key profile below is only
        ' printed and then dropped.
        Dim ap As Store.AuthProfile = auth.authenticate()
        Console.WriteLine("auth (login/password): authenticated={0}", ap.authenticated())
        If args.Length > 3 Then
            auth = New Request.AuthRequest()
            auth.setAuthApiKey(args(3))
            Console.WriteLine("auth (API key): authenticated={0}", auth.authenticate().authenticated())
        End If
        showBalance(ap)

        ' SMS: plain (XML), personalised (URL-encoded), scheduled for tomorrow (XML and URL-encoded).
        Dim plain As Request.SMSRequest = newSMS(ap, "Meeting moved to 10:00", "76123456", "78111222")
        ' The response is kept because its first report later gives the reference and the second
        ' destination's message id for the delivery requests.
        Dim sent As Response.MessageResponse = show("SMS, plain", plain.submit())

        ' No numbers are passed here, so destinations are added below with two values each, one
        ' for each of the two variables in the text.
        Dim psnd As Request.SMSRequest = newSMS(ap, "Hello {$name}, you owe {$amount}")
        psnd.setRequestContentType(Enums.DataContentType.DCT_WWW_URL_ENCODED)
        psnd.addDestination("76123456", {"Ann", "10"})
        psnd.addDestination("78111222", {"Bob", "5"})
        show("SMS, personalised", psnd.submit())

        ' The date is taken in UTC to match the "+00:00" offset given with it.
        Dim tomorrow As Date = Date.UtcNow.AddDays(1)
        Dim later As Request.SMSRequest = newSMS(ap, "Reminder: meeting at 10:00", "76123456", "78111222")
        later.setScheduleDateTime(tomorrow, "+00:00")
        ' The reference of the first report identifies this message later, when it is loaded,
        ' updated and dispatched.
        Dim scheduled As String = show("SMS, scheduled", later.submit()).getReports().getItem(0).getReference()
        later = newSMS(ap, "Meeting cancelled", "79000111")
        later.setRequestContentType(Enums.DataContentType.DCT_WWW_URL_ENCODED)
        later.setScheduleDateTime(tomorrow, "+00:00")
        ' This second scheduled message is kept only to be cancelled further down.
        Dim toCancel As String = show("SMS, scheduled (URL-encoded)", later.submit()).getReports().getItem(0).getReference()
        showBalance(ap)

        ' Several SMS in one request.
        Dim multi As New Request.MultiSMSRequest(ap)
        ' Each composer comes from the multi request and must be added back with addMessage,
        ' giving two messages in a single submit.
        For Each n As String In {"76123456", "78111222"}
            Dim sc As Compose.SMSComposer = multi.createMessage()
            sc.setSender("ACME")
            sc.setMessage("Your number is " & n)
            sc.addDestination(n)
            multi.addMessage(sc)
        Next
        show("multi SMS", multi.submit())

        ' Voice by template reference, and from a local audio file (multipart).
        Dim voice As New Request.VoiceRequest(ap)
        voice.setSender("ACME")
        voice.setTemplateReference("welcome-01")
        voice.addDestination("76123456")
        show("voice, template", voice.submit())
        ' With no fifth argument, a silent WAV is written to the temp folder and sent instead.
        Dim audio As String = If(args.Length > 4, args(4), IO.Path.Combine(IO.Path.GetTempPath(), "fenvirel-example.wav"))
        If args.Length <= 4 Then writeSilence(audio)
        voice = New Request.VoiceRequest(ap)
        voice.setSender("ACME")
        voice.setOfflineVoice(audio)
        voice.addDestination("78111222")
        show("voice, audio file " & audio, voice.submit())

        ' Delivery reports: the whole plain message, then its second destination.
        Dim reference As String = sent.getReports().getItem(0).getReference()
        Dim delivery As New Request.MessageDeliveryRequest(ap)
        delivery.setTemplateId(reference)
        show("message delivery report", delivery.submit())
        Dim dests As New Request.DestinationsDeliveryRequest(ap)
        dests.setReference(reference)
        dests.addMessageId(sent.getReports().getItem(0).getDestinations().getItem(1).getMessageId())
        show("destinations delivery report", dests.submit())

        ' Scheduled messages: load all and by range, load one with its destinations, update it,
        ' cancel the other, and dispatch this one now.
        Dim sm As New Request.ScheduledMessageRequest(ap)
        Dim all As Collections.MessageComposerList = sm.loadMessages(Enums.MessageCategory.MC_SMS)
        ' loadMessages can return Nothing, which is printed as a count of 0.
        Console.WriteLine("scheduled, all: {0}", If(all Is Nothing, 0, all.getCount()))
        Dim range As Collections.MessageComposerList = sm.loadMessages(Enums.MessageCategory.MC_SMS, Date.UtcNow, Date.UtcNow.AddDays(2), "+00:00")
        Console.WriteLine("scheduled, next two days: {0}", If(range Is Nothing, 0, range.getCount()))
        ' The cast assumes the loaded message is an SMS; any other composer type throws
        ' InvalidCastException.
        Dim mc As Compose.SMSComposer = DirectCast(sm.loadMessage(scheduled), Compose.SMSComposer)
        ' Element 0 of the schedule info is the scheduled date.
        Console.WriteLine("scheduled {0}: ""{1}"" at {2}, {3} destinations", scheduled, mc.getMessage(), mc.getScheduleInfo()(0), sm.loadDestinations(mc))
        mc.setMessage("Reminder: meeting at 11:00")
        ' The number is found by its message id, and the number of the message to be cancelled
        ' takes its place before updateMessage sends the changes.
        mc.removeDestinationById(mc.getMessageId("78111222"))
        mc.addDestination("79000111")
        show("scheduled, update", sm.updateMessage(mc))
        sm.cancelSchedule(sm.loadMessage(toCancel))
        Console.WriteLine("scheduled {0}: cancelled", toCancel)
        ' The updated message is sent now instead of tomorrow, so its delivery report can be
        ' requested straight away.
        sm.dispatchMessage(mc)
        Console.WriteLine("scheduled {0}: dispatched", scheduled)
        delivery = New Request.MessageDeliveryRequest(ap)
        delivery.setTemplateId(scheduled)
        show("delivery report of the dispatched message", delivery.submit())
        showBalance(ap)
        Return 0
    End Function

    ''' <summary>
    ''' Every message gets the fixed sender "ACME"; an empty number list leaves the caller to add
    ''' destinations.
    ''' </summary>
    Private Function newSMS(ByVal ap As Store.AuthProfile, ByVal text As String, ByVal ParamArray numbers() As String) As Request.SMSRequest
        Dim req As New Request.SMSRequest(ap)
        req.setSender("ACME")
        req.setMessage(text)
        For Each n As String In numbers
            req.addDestination(n)
        Next
        Return req
    End Function

    Private Sub showBalance(ByVal ap As Store.AuthProfile)
        ' The cast throws if submit returns any other response type.
        Dim r As Response.CreditBalanceResponse = DirectCast(New Request.CreditBalanceRequest(ap).submit(), Response.CreditBalanceResponse)
        Console.WriteLine("balance: {0} {1}", r.getBalance(), r.getCurrencyCode())
    End Sub

    ''' <summary>Prints each message report of a response with its destinations.</summary>
    Private Function show(ByVal title As String, ByVal r As Response.APIResponse) As Response.MessageResponse
        ' The cast throws for a response that is not a MessageResponse; returning it lets callers
        ' chain getReports().
        Dim mr As Response.MessageResponse = DirectCast(r, Response.MessageResponse)
        Console.WriteLine(title & ":")
        For Each report As Store.MessageReport In mr.getReports()
            Console.WriteLine("  {0} {1} ""{2}""", report.getReference(), report.getMessageCategory(), report.getMessage())
            For Each d As Store.MessageDestination In report.getDestinations()
                Console.WriteLine("    {0} id={1} {2} parts={3} {4}", d.getPhoneNumber(), d.getMessageId(), d.getStatus(), d.getMessageCount(), d.getMessage())
            Next
        Next
        Return mr
    End Function

    ''' <summary>A short silent WAV (8 kHz, 8-bit mono), when no audio file is given.</summary>
    Private Sub writeSilence(ByVal file As String)
        ' File.Create overwrites an existing file, and Using closes it even if a write fails.
        Using w As New IO.BinaryWriter(IO.File.Create(file))
            ' The RIFF size is 36 header bytes after it plus 800 data bytes, giving 836.
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + 800) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            ' At 1 byte per sample and 8000 samples a second the byte rate is 8000, so the 800
            ' samples below last 0.1 s.
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
            ' 128 is the midpoint of unsigned 8-bit samples, so every sample is silence.
            w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(800) : w.Write(Enumerable.Repeat(CByte(128), 800).ToArray())
        End Using
    End Sub

End Module
