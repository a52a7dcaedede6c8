' Pairs a DateTime with a Gregorian or Hebrew calendar so that date parts, month and year lengths,
' and date arithmetic are all read in that calendar, while the stored instant stays an ordinary
' DateTime. Every constructor funnels into the (DateTime, CalendarType) one, which rebuilds the
' Calendar from the enum. Each Add or boundary method returns a new value with the same
' CalendarType, so a value is never mutated. The comparison operators look only at the underlying
' DateTime.
Imports System.Globalization


' CalendarType is declared in CalendarType.vb.
'Public Enum CalendarType
'    Gregorian
'    Hebrew
'
'End Enum

Public Structure CulturedDate
    ''' <summary>
    ''' The instant itself does not depend on the calendar, so Date returns it unchanged whatever
    ''' CalendarType is.
    ''' </summary>
    Private ReadOnly DateValue As DateTime
    Public ReadOnly CalendarType As CalendarType
    ''' <summary>
    ''' GetCalendar derives this from CalendarType in the constructor. A default-initialized value
    ''' leaves it Nothing, so the calendar-based members need a value built by a constructor.
    ''' </summary>
    Private ReadOnly Calendar As Calendar

    Public Sub New(value As DateTime, calendarType As CalendarType)
        Me.DateValue = value
        Me.CalendarType = calendarType
        Me.Calendar = GetCalendar(calendarType)
    End Sub

    ''' <summary>
    ''' The year, month and day are read in the selected calendar, so Hebrew arguments use Hebrew
    ''' numbering before they become a DateTime.
    ''' </summary>
    Public Sub New(year As Integer, month As Integer, day As Integer, calendarType As CalendarType)
        Me.New(New DateTime(year, month, day, GetCalendar(calendarType)), calendarType)
    End Sub

    Public Sub New(year As Integer, month As Integer, day As Integer, hour As Integer, minute As Integer, second As Integer, calendarType As CalendarType)
        Me.New(New DateTime(year, month, day, hour, minute, second, GetCalendar(calendarType)), calendarType)
    End Sub

    ''' <summary>
    ''' Only Gregorian and Hebrew map to a calendar. Any other enum value throws, so every
    ''' constructor rejects it.
    ''' </summary>
    Private Shared Function GetCalendar(culture As CalendarType) As Calendar
        Select Case culture
            Case CalendarType.Gregorian
                Return New GregorianCalendar()
            Case CalendarType.Hebrew
                Return New HebrewCalendar()
            Case Else
                Throw New Exception($"${NameOf(culture)} not supported: {culture.ToString()}.")
        End Select
    End Function

    Public ReadOnly Property [Date] As DateTime
        Get
            Return DateValue
        End Get
    End Property

    Public ReadOnly Property Second As Integer
        Get
            Return Calendar.GetSecond(DateValue)
        End Get
    End Property

    Public ReadOnly Property Minute As Integer
        Get
            Return Calendar.GetMinute(DateValue)
        End Get
    End Property

    Public ReadOnly Property Hour As Integer
        Get
            Return Calendar.GetHour(DateValue)
        End Get
    End Property

    Public ReadOnly Property Day As Integer
        Get
            Return Calendar.GetDayOfMonth(DateValue)
        End Get
    End Property

    Public ReadOnly Property DayOfWeek As DayOfWeek
        Get
            Return Calendar.GetDayOfWeek(DateValue)
        End Get
    End Property

    Public ReadOnly Property Month As Integer
        Get
            Return Calendar.GetMonth(DateValue)
        End Get
    End Property

    Public ReadOnly Property Year As Integer
        Get
            Return Calendar.GetYear(DateValue)
        End Get
    End Property

    ''' <summary>
    ''' Uses Year and Month from this calendar, so a Hebrew value reports the length of its Hebrew
    ''' month.
    ''' </summary>
    Public ReadOnly Property DaysInMonth As Integer
        Get
            Return Calendar.GetDaysInMonth(Me.Year, Me.Month)
        End Get
    End Property

    ''' <summary>
    ''' HebrewCalendar gives 12 or 13 depending on the year, while GregorianCalendar always gives
    ''' 12.
    ''' </summary>
    Public ReadOnly Property MonthsInYear As Integer
        Get
            Return Calendar.GetMonthsInYear(Me.Year)
        End Get
    End Property

    Public Function AddDays(value As Integer) As CulturedDate
        Return New CulturedDate(Calendar.AddDays(DateValue, value), Me.CalendarType)
    End Function

    Public Function AddMonths(value As Integer) As CulturedDate
        ' Month arithmetic is done by the calendar, so the rollover into another month or year
        ' follows the selected calendar. The time of day is kept.
        Return New CulturedDate(Calendar.AddMonths(DateValue, value), Me.CalendarType)
    End Function

    Public Function AddYears(value As Integer) As CulturedDate
        Return New CulturedDate(Calendar.AddYears(DateValue, value), Me.CalendarType)
    End Function

    ''' <summary>
    ''' Rebuilds the date from this calendar's year, month and day, which drops the time to
    ''' midnight.
    ''' </summary>
    Public Function StartOfDay() As CulturedDate
        Return New CulturedDate(New DateTime(Me.Year, Me.Month, Me.Day, 0, 0, 0, Me.Calendar), Me.CalendarType)
    End Function

    Public Function EndOfDay() As CulturedDate
        ' Sets the time to 23:59:59.999, and ticks below a millisecond stay zero.
        Return New CulturedDate(New DateTime(Me.Year, Me.Month, Me.Day, 23, 59, 59, 999, Me.Calendar), Me.CalendarType)
    End Function

    ''' <summary>
    ''' Steps back 0 to 6 days to the most recent startDayForWeek. A Wednesday (3) with Sunday (0)
    ''' as the start gives (7 + 3 - 0) Mod 7 = 3 days back. A Sunday with Monday (1) as the start
    ''' gives (7 - 1) Mod 7 = 6. Adding 7 keeps the value non-negative before Mod. The day of the
    ''' week is the same in every calendar, so DateTime's own values are enough, and .Date clears
    ''' the time.
    ''' </summary>
    Public Function FirstDayOfWeek(startDayForWeek As DayOfWeek) As CulturedDate
        Const DaysInAWeek As Integer = 7
        Dim diff As Integer = (DaysInAWeek + (Me.DateValue.DayOfWeek - startDayForWeek)) Mod DaysInAWeek
        Dim weekStart As DateTime = Me.DateValue.AddDays(-1 * diff).Date
        Return New CulturedDate(weekStart, Me.CalendarType)
    End Function

    Public Function FirstDayOfMonth() As CulturedDate
        Return New CulturedDate(New DateTime(Me.Year, Me.Month, 1, Me.Calendar), Me.CalendarType)
    End Function

    ''' <summary>
    ''' Takes day 1 of this month, moves one month forward in the calendar, then steps back one day.
    ''' This gives midnight on the month's last day without needing the month's length.
    ''' </summary>
    Public Function LastDayOfMonth() As CulturedDate
        Dim monthDate As CulturedDate = Me.FirstDayOfMonth()
        monthDate = monthDate.AddMonths(1)
        Dim firstDayOfNextMonth As DateTime = monthDate.Date
        Dim firstDayOfCurrentMonth As DateTime = firstDayOfNextMonth.AddDays(-1)

        Return New CulturedDate(firstDayOfCurrentMonth, Me.CalendarType)
    End Function

    Public Function FirstDayOfYear() As CulturedDate
        ' The year is read in the selected calendar, so month 1, day 1 is the first day of that
        ' calendar's own year.
        Dim yearValue As Integer = Calendar.GetYear(Me.DateValue)
        Return New CulturedDate(New DateTime(yearValue, 1, 1, Me.Calendar), Me.CalendarType)
    End Function

    Public Function LastDayOfYear() As CulturedDate
        ' Uses the same approach as LastDayOfMonth, applied to years, and the result is at
        ' midnight.
        Dim yearDate As CulturedDate = Me.FirstDayOfYear()
        yearDate = yearDate.AddYears(1)
        Dim firstDayOfNextYear As DateTime = yearDate.Date
        Dim firstDayOfCurrentYear As DateTime = firstDayOfNextYear.AddDays(-1)
        Return New CulturedDate(firstDayOfCurrentYear, Me.CalendarType)
    End Function

    ''' <summary>
    ''' All six operators compare only the DateTime, so values in different calendars that hold the
    ''' same instant count as equal.
    ''' </summary>
    Public Shared Operator >(date1 As CulturedDate, date2 As CulturedDate) As Boolean
        Return DateTime.Compare(date1.Date, date2.Date) > 0
    End Operator

    Public Shared Operator <(date1 As CulturedDate, date2 As CulturedDate) As Boolean
        Return DateTime.Compare(date1.Date, date2.Date) < 0
    End Operator

    Public Shared Operator >=(date1 As CulturedDate, date2 As CulturedDate) As Boolean
        Return DateTime.Compare(date1.Date, date2.Date) >= 0
    End Operator

    Public Shared Operator <=(date1 As CulturedDate, date2 As CulturedDate) As Boolean
        Return DateTime.Compare(date1.Date, date2.Date) <= 0
    End Operator

    Public Shared Operator =(date1 As CulturedDate, date2 As CulturedDate) As Boolean
        Return DateTime.Compare(date1.Date, date2.Date) = 0
    End Operator

    Public Shared Operator <>(date1 As CulturedDate, date2 As CulturedDate) As Boolean
        Return DateTime.Compare(date1.Date, date2.Date) <> 0
    End Operator

End Structure
