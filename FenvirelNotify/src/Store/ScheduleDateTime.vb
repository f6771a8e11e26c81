Namespace Store

    ''' <summary>
    ''' A COM-creatable schedule point in time, held as separate year, month, day, hour and minute
    ''' parts. Each part is checked as it is set, and all parts are checked together before
    ''' conversion; seconds are never stored and always come out as zero.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("646802F0-7495-4C9C-B1F2-52994B8331D3")>
    <System.Runtime.InteropServices.ProgId("Notify.ScheduleDateTime")>
    Public Class ScheduleDateTime
        ''' <summary>
        ''' Each part is -1 until set. -1 fails every range check below, so any unset part makes
        ''' validate and both conversions throw.
        ''' </summary>
        Private _day As Integer
        Private _month As Integer
        Private _year As Integer
        Private _minutes As Integer
        Private _hours As Integer

        ''' <summary>
        ''' COM clients create the object through this parameterless constructor. They must then set
        ''' every part, for example through setDate and setTime, before converting.
        ''' </summary>
        Public Sub New()
            _day = -1
            _month = -1
            _year = -1
            _minutes = -1
            _hours = -1
        End Sub

        ''' <summary>
        ''' setDate checks all three date parts before storing any of them. If setTime then throws,
        ''' the constructor fails and the half-filled object is never returned.
        ''' </summary>
        Public Sub New(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hours As Integer, ByVal minutes As Integer)
            setDate(year, month, day)
            setTime(hours, minutes)
        End Sub


        '----------
        'INITIALISATION
        '----------


        <System.Runtime.InteropServices.ComVisible(False)>
        Public Shared Function create(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hours As Integer, ByVal minutes As Integer) As ScheduleDateTime
            Return New ScheduleDateTime(year, month, day, hours, minutes)
        End Function

        ''' <summary>
        ''' COM does not expose Shared members, so COM callers reach create through this instance
        ''' method. It returns a new object and leaves this one unchanged.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function createEx(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hours As Integer, ByVal minutes As Integer) As ScheduleDateTime
            Return create(year, month, day, hours, minutes)
        End Function


        '----------
        'MEMBER ACCESS
        '----------


        Private Function toStr() As String
            ' Builds a zero-padded year-month-day hour:minute:second string with seconds fixed at
            ' 00. For example, 2024, 3, 7, 9, 5 gives 2024-03-07 09:05:00.
            validate()
            Dim strDay As String = _day.ToString("D2")
            Dim strMonth As String = _month.ToString("D2")
            Dim strYear As String = _year.ToString("D4")
            Dim strHours As String = _hours.ToString("D2")
            Dim strMinutes As String = _minutes.ToString("D2")
            Dim strSeconds As String = "00"
            Return String.Format("{0}-{1}-{2} {3}:{4}:{5}", strYear, strMonth, strDay, strHours, strMinutes, strSeconds)
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function toEnvDateTime() As DateTime
            ' Validation checks each part only against its own range. A day such as 31 in a 30-day
            ' month therefore passes here, and dateTimeStrToObject is left to deal with it.
            validate()
            Return Utils.MessageUtil.dateTimeStrToObject(toStr())
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function toEnvDateTimeEx() As Double
            validate()
            Return Utils.MessageUtil.dateTimeStrToObject(toStr()).ToOADate()
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Sub setDay(ByVal day As Integer)
            ' Each setter validates before assigning, so a rejected value leaves the stored part
            ' as it was.
            validateDay(day)
            _day = day
        End Sub

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getDay() As Integer
            Return _day
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Sub setMonth(ByVal month As Integer)
            validateMonth(month)
            _month = month
        End Sub

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getMonth() As Integer
            Return _month
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Sub setYear(ByVal year As Integer)
            validateYear(year)
            _year = year
        End Sub

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getYear() As Integer
            Return _year
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Sub setHours(ByVal hours As Integer)
            validateHours(hours)
            _hours = hours
        End Sub

        Public Function getHours() As Integer
            Return _hours
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Sub setMinutes(ByVal minutes As Integer)
            validateMinutes(minutes)
            _minutes = minutes
        End Sub

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getMinutes() As Integer
            Return _minutes
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Sub setDate(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer)
            validateYear(year)
            validateMonth(month)
            validateDay(day)
            _year = year
            _month = month
            _day = day
        End Sub

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Sub setTime(ByVal hours As Integer, ByVal minutes As Integer)
            validateHours(hours)
            validateMinutes(minutes)
            _hours = hours
            _minutes = minutes
        End Sub

        ''' <summary>
        ''' Checks the stored parts, day first, and throws on the first one that is still -1 or out
        ''' of range.
        ''' </summary>
        Public Sub validate()
            validateDay(_day)
            validateMonth(_month)
            validateYear(_year)
            validateHours(_hours)
            validateMinutes(_minutes)
        End Sub

        Private Sub validateYear(ByVal year As Integer)
            ' A year must be 2019 or later and exactly four digits, which bounds it to 2019
            ' through 9999. 10000 fails on length and 2018 fails on the minimum.
            Dim minYear As Integer = 2019
            If year < minYear OrElse year.ToString().Length <> 4 Then
                Throw New Exception("Invalid value for setting year for date.")
            End If
        End Sub

        Private Sub validateMonth(ByVal month As Integer)
            If month < 1 OrElse month > 12 Then
                Throw New Exception("Invalid value for setting month for date.")
            End If
        End Sub

        Private Sub validateDay(ByVal day As Integer)
            ' Days are checked against 1 to 31 only, independent of month and year.
            If day < 1 OrElse day > 31 Then
                Throw New Exception("Invalid value for setting day for date.")
            End If
        End Sub

        Private Sub validateHours(ByVal hours As Integer)
            ' Hours use the 24-hour range 0 to 23, and minutes below use 0 to 59. Every check
            ' throws a plain Exception whose message names the failing part.
            If hours < 0 OrElse hours > 23 Then
                Throw New Exception("Invalid value for setting time hours.")
            End If
        End Sub

        Private Sub validateMinutes(ByVal minutes As Integer)
            If minutes < 0 OrElse minutes > 59 Then
                Throw New Exception("Invalid value for setting time minutes.")
            End If
        End Sub

    End Class

End Namespace
