Imports Fenvirel.Notify.Collections

Namespace Compose

    ''' <summary>
    ''' Members are marked ComVisible(True) one by one, and the interface itself carries neither a
    ''' Guid nor a ComVisible attribute, unlike the other COM-facing interfaces here. COM cannot
    ''' express overloads or Nullable, so the Nullable(Of DateTime) and DateTime overloads of
    ''' setScheduleDateTime are hidden from it. COM callers use setScheduleDateTimeEx instead,
    ''' passing the date-time as a Double and p1 as either a region or a UTC offset.
    ''' </summary>
    Public Interface ISchedule

        <System.Runtime.InteropServices.ComVisible(True)> _
        Function schedule() As Boolean

        <System.Runtime.InteropServices.ComVisible(True)> _
        Function isScheduled() As Boolean

        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getScheduleInfo() As Object()

        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getTemplateId() As String

        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getReferenceId() As String

        ''' <summary>
        ''' Sets the message schedule time. The time zone offset of the default
        ''' destination country is used.
        ''' </summary>
        ''' <param name="dateTime">Schedule date-time.</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Sub setScheduleDateTime(ByVal dateTime As Nullable(Of DateTime))

        ''' <summary>
        ''' Sets the message schedule time.
        ''' </summary>
        ''' <param name="dateTime">Schedule date-time.</param>
        ''' <param name="utcOffset">UTC offset.</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Sub setScheduleDateTime(ByVal dateTime As DateTime, ByVal utcOffset As String)

        ''' <summary>
        ''' Sets the message schedule time.
        ''' </summary>
        ''' <param name="dateTime">Schedule date-time.</param>
        ''' <param name="region">Region where the message will be scheduled.</param>
        ''' <param name="city">City where the message will be scheduled.</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Sub setScheduleDateTime(ByVal dateTime As DateTime, _
                                ByVal region As String, ByVal city As String)

        ''' <summary>
        ''' Sets the message schedule time.
        ''' </summary>
        ''' <param name="dateTime">Schedule date-time.</param>
        ''' <param name="p1">Destination country/region or UTC offset.</param>
        ''' <param name="p2">City where the message will be scheduled.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setScheduleDateTimeEx(ByVal dateTime As Double, _
                                  Optional ByVal p1 As String = Nothing, _
                                  Optional ByVal p2 As String = Nothing)

        ''' <summary>
        ''' Refreshes the scheduled message delivery status after payload
        ''' generation.
        ''' </summary>
        ''' <param name="destsList">List of destinations with updated values
        ''' for deliver status updates.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub refreshScheduledDestinationsUpdate(ByVal destsList As MessageDestinationsList)

    End Interface

End Namespace
