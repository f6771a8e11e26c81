Imports Fenvirel.Notify.Utils
Imports System.Runtime.InteropServices

Namespace Compose

    '
    'Represents an interface for handling scheduling information when in process of
    'sending a message to instruct the server of when should a message be queued for execution
    '
    Public Class Schedule

#Region " Instance Members "

        '
        'Holds the schedule date and time information
        '
        Dim _dateTime As System.Nullable(Of DateTime)

        '
        'Holds the time zone UTC offset of the schedule
        '
        Dim _utcOffset As String

#End Region

#Region " Constructors "

        '
        'Create a new instance of this interface
        '
        Friend Sub New()
            _dateTime = Nothing
            _utcOffset = Nothing
        End Sub

#End Region

#Region " Scheduling Date Time Methods "

        '
        'Verify that the schedule date and time has a value
        '
        Private Sub validateScheduling(dateTime As System.Nullable(Of DateTime))
            If Not dateTime.HasValue Then
                Throw New Exception("Invalid date object reference for scheduling message.")
            End If
        End Sub

        '
        'Set the schedule date and time without the corresponding utc offset value
        '
        <ComVisible(False)> _
        Public Sub setScheduleDateTime(dateTime As System.Nullable(Of DateTime))
            '
            'When the date object reference is null then clear the schedule
            '
            If Not dateTime.HasValue Then
                _dateTime = Nothing
                _utcOffset = Nothing
                Return
            End If

            validateScheduling(dateTime)
            _dateTime = dateTime
            ' Scheduling without a time zone drops any offset kept from an earlier call.
            _utcOffset = Nothing
        End Sub

        '
        'Set the schedule date and time by passing in the corresponding time zone Utc offset
        '
        <ComVisible(False)> _
        Public Sub setScheduleDateTime(dateTime As DateTime, utcOffset As String)
            validateScheduling(dateTime)

            '
            'Validate the Utc offset value before proceeding
            '
            If Not MessageUtil.isValidTimeZoneUTCOffset(utcOffset) Then
                Throw New Exception(String.Format("The specified time zone offset '{0}' is invalid or not in the correct format.", utcOffset))
            End If

            _dateTime = dateTime
            _utcOffset = utcOffset
        End Sub

        '
        'Set the schedule date and time by passing in the corresponding time zone information
        'including the timezone region and city
        '
        <ComVisible(False)> _
        Public Sub setScheduleDateTime(dateTime As DateTime, region As String, city As String)
            validateScheduling(dateTime)

            If String.IsNullOrEmpty(region) Then
                Throw New Exception("Missing or invalid scheduling time zone region.")
            ElseIf String.IsNullOrEmpty(city) Then
                Throw New Exception("Missing or invalid scheduling time zone city.")
            End If

            '
            'First we need to get the list of time zones from the message utility
            '
            Dim timeZones As Dictionary(Of String, List(Of String())) = MessageUtil.getTimeZones()
            If timeZones Is Nothing Then
                Throw New Exception("General data has not been loaded for time zones data.")
            End If

            ' Region and city are both matched ignoring case. Each city entry holds the city name
            ' at index 0 and its UTC offset at index 1.
            Dim timeZoneFound As Boolean = False
            For Each regionKeyVal As KeyValuePair(Of String, List(Of String())) In timeZones
                If regionKeyVal.Key.ToLower() = region.ToLower() Then
                    Dim cities As List(Of String()) = regionKeyVal.Value
                    For Each cityArray As String() In cities
                        If cityArray(0).ToLower() = city.ToLower() Then
                            ' The offset is stored only on a match and the date only after the
                            ' search succeeds, so a failed lookup leaves the previous schedule
                            ' untouched.
                            _utcOffset = cityArray(1)
                            timeZoneFound = True
                            Exit For
                        End If
                    Next
                    If timeZoneFound Then
                        Exit For
                    End If
                End If

                If timeZoneFound Then
                    Exit For
                End If
            Next

            If Not timeZoneFound Then
                Throw New Exception("Invalid Region and City combinations for time zone specification.")
            End If

            _dateTime = dateTime
        End Sub

        '
        'Set the schedule date and time
        '
        <ComVisible(True)> _
        Public Sub setScheduleDateTimeEx(d As Double, Optional p1 As String = Nothing, Optional p2 As String = Nothing)
            ' A schedule is cleared only when p2 is empty and either d is not positive or p1 is
            ' empty. When p1 is empty but p2 is given, no branch below matches and the existing
            ' schedule is left unchanged.
            If d <= 0 OrElse String.IsNullOrEmpty(p1) Then
                If String.IsNullOrEmpty(p2) Then
                    '
                    'Without a valid date or time zone information the schedule
                    'is cleared
                    '
                    setScheduleDateTime(CType(Nothing, System.Nullable(Of DateTime)))
                    Return
                End If
            End If

            ' The value is an OLE Automation date: the integer part counts days and the fraction
            ' is the time of day, so a fraction of .25 is 06:00. Values outside the OLE range make
            ' FromOADate throw ArgumentException.
            Dim scheduleDateTime As DateTime = DateTime.FromOADate(d)
            ' Both p1 and p2 present means p1 is a region and p2 a city. p1 alone means p1 is a
            ' UTC offset string.
            If Not String.IsNullOrEmpty(p1) AndAlso Not String.IsNullOrEmpty(p2) Then
                '
                'Set the schedule date and time by passing in the corresponding time
                'zone information including the timezone region and city
                '
                setScheduleDateTime(scheduleDateTime, p1, p2)
                Return
            End If

            If Not String.IsNullOrEmpty(p1) AndAlso String.IsNullOrEmpty(p2) Then
                '
                'Set the schedule date and time by passing in the corresponding 
                'time zone Utc offset
                '
                setScheduleDateTime(scheduleDateTime, p1)
                Return
            End If
        End Sub

        '
        'Get the schedule date and time property values
        '
        <ComVisible(False)> _
        Public Function getDateTime() As System.Nullable(Of DateTime)
            ' Returns a new Nullable holding the same value, or an empty one when no date is set.
            Return If(Not _dateTime.HasValue, Nothing, New System.Nullable(Of DateTime)(_dateTime.Value))
        End Function

        '
        'Get the schedule date and time property values
        '
        <ComVisible(True)> _
        Public Function getDateTimeEx() As Double
            ' Returns -1 when no date is set, which setScheduleDateTimeEx treats as "clear"
            ' because it is not positive.
            Return If(Not _dateTime.HasValue, -1, _dateTime.Value.ToOADate())
        End Function

        '
        'Get the schedule date and time property value
        '
        Public Function getUTCOffset() As String
            Return _utcOffset
        End Function

#End Region

    End Class
End Namespace
