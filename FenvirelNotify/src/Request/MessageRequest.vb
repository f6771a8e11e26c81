Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Collections

Namespace Request

    ''' <summary>
    ''' <tt>MessageRequest</tt> represents an abstract 
    ''' notify message request.
    ''' </summary>
    <ComVisible(True)> _
    <Guid("2890D01E-EE3B-414F-B2DE-6B2C01A98A33")> _
    <ProgId("Notify.MessageRequest")> _
    Public MustInherit Class MessageRequest
        Inherits ComposeRequest
        Implements IMessageComposer, ISchedule


        ''' <summary>
        ''' Adds sender and scheduling members on top of ComposeRequest. Each of them requires
        ''' _composer to hold a MessageComposer.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Passes the profile up to ComposeRequest but assigns no composer, so a subclass still has
        ''' to set _composer to a MessageComposer before any member below is used.
        ''' </summary>
        Public Sub New(ByVal ap As Store.AuthProfile)
            MyBase.New(ap)
        End Sub

        <ComVisible(True)> _
        Public Function getTemplateId() As String Implements ISchedule.getTemplateId
            ' Runs before the cast because converting a Nothing _composer gives Nothing rather
            ' than throwing, so without this check the next call would fail with a
            ' NullReferenceException instead of the clear composer message.
            assertComposer()
            ' Narrowing Composer to MessageComposer throws InvalidCastException at run time when
            ' _composer is another Composer type.
            Dim msgComposer As MessageComposer = _composer
            Return msgComposer.getTemplateId()
        End Function

        ''' <summary>
        ''' Has no ComVisible attribute of its own, so it takes the class-level ComVisible(True)
        ''' setting like the marked members.
        ''' </summary>
        Public Function getReferenceId() As String Implements ISchedule.getReferenceId
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            Return msgComposer.getReferenceId()
        End Function

        <ComVisible(True)> _
        Public Sub setSender(ByVal sender As String) Implements IMessageComposer.setSender
            ' The sender is stored only in the composer and this class keeps no copy, so getSender
            ' reads it back from the same MessageComposer.
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            msgComposer.setSender(sender)
        End Sub

        <ComVisible(True)> _
        Public Function getSender() As String Implements IMessageComposer.getSender
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            Return msgComposer.getSender()
        End Function

        <ComVisible(True)> _
        Public Function schedule() As Boolean Implements ISchedule.schedule
            ' Both this and isScheduled answer from the current MessageComposer, so assigning a
            ' different _composer changes what they report.
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            Return msgComposer.schedule()
        End Function

        <ComVisible(True)> _
        Public Function isScheduled() As Boolean Implements ISchedule.isScheduled
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            Return msgComposer.isScheduled()
        End Function

        ''' <summary>
        ''' The schedule overloads are hidden from COM because COM has no overloading. COM clients
        ''' use setScheduleDateTimeEx.
        ''' </summary>
        <ComVisible(False)> _
        Public Function getScheduleInfo() As Object() Implements ISchedule.getScheduleInfo
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            Return msgComposer.getScheduleInfo()
        End Function

        ''' <summary>
        ''' The DateTime is nullable, so Nothing is accepted and forwarded as it is, and
        ''' MessageComposer decides what an empty value means.
        ''' </summary>
        <ComVisible(False)> _
        Public Sub setScheduleDateTime(ByVal dateTime? As DateTime) Implements ISchedule.setScheduleDateTime
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            msgComposer.setScheduleDateTime(dateTime)
        End Sub

        <ComVisible(False)> _
        Public Sub setScheduleDateTime(ByVal dateTime As DateTime, ByVal utcoffset As String) Implements ISchedule.setScheduleDateTime
            ' The offset string, and in the next overload the region and city strings, are
            ' forwarded without any checking in this class.
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            msgComposer.setScheduleDateTime(dateTime, utcoffset)
        End Sub

        <ComVisible(False)> _
        Public Sub setScheduleDateTime(ByVal dateTime As DateTime, ByVal region As String, ByVal city As String) Implements ISchedule.setScheduleDateTime
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            msgComposer.setScheduleDateTime(dateTime, region, city)
        End Sub

        ''' <summary>
        ''' COM clients pass the date as a Double. p1 and p2 are optional and go to the composer
        ''' unchanged.
        ''' </summary>
        <ComVisible(True)> _
        Public Sub setScheduleDateTimeEx(ByVal dateTime As Double, ByVal Optional p1 As String = Nothing, ByVal Optional p2 As String = Nothing) Implements ISchedule.setScheduleDateTimeEx
            ' Both optional strings default to Nothing, so a COM call that passes only the date
            ' forwards two Nothing values.
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            msgComposer.setScheduleDateTimeEx(dateTime, p1, p2)
        End Sub

        Public Sub validateDestinationSenderName(ByVal phoneNumber As String) Implements IMessageComposer.validateDestinationSenderName
            ' Returns no result, so a caller learns the outcome only through what MessageComposer
            ' does during the call.
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            msgComposer.validateDestinationSenderName(phoneNumber)
        End Sub

        Public Sub refreshScheduledDestinationsUpdate(ByVal destsList As MessageDestinationsList) Implements ISchedule.refreshScheduledDestinationsUpdate
            ' The destinations list is forwarded as given, and this class neither copies nor
            ' inspects it.
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            msgComposer.refreshScheduledDestinationsUpdate(destsList)
        End Sub

        ''' <summary>
        ''' Reached through a MessageComposer reference, so it has the same MessageComposer
        ''' requirement as the other members here.
        ''' </summary>
        Public Overrides Function removeDestinationById(ByVal messageId As String) As Boolean
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            Return msgComposer.removeDestinationById(messageId)
        End Function

        ''' <summary>
        ''' Like removeDestinationById above, this override narrows _composer. A composer that is
        ''' not a MessageComposer now throws InvalidCastException, where the ComposeRequest version
        ''' would have forwarded the call.
        ''' </summary>
        Public Overrides Function updateDestinationById(ByVal messageId As String, ByVal phoneNumber As String) As Boolean
            assertComposer()
            Dim msgComposer As MessageComposer = _composer
            Return msgComposer.updateDestinationById(messageId, phoneNumber)
        End Function
    End Class
End Namespace
