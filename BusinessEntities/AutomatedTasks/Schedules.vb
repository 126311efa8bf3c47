Namespace AutomatedTasks
    ''' <summary>
    ''' A schedule of an automated task, stored DataContract-serialized in
    ''' AutomatedTaskPerCompany.ScheduleDefinitionXml.
    ''' </summary>
    <DataContract>
    Public MustInherit Class ScheduleBase
        <DataMember> Public Property ScheduleType As ScheduleTypeEnum
        <DataMember> Public Property HourOccurrence As Integer
        <DataMember> Public Property MinuteOccurrence As Integer

        ''' <summary>
        ''' One short English line built from the settings, such as "Daily at 06:00".
        ''' </summary>
        Public MustOverride Function GetScheduleDescription() As String

        ''' <summary>
        ''' False for a task whose Active is False; each kind adds the settings that can produce no date.
        ''' </summary>
        Public Overridable Function CanCalculateNextRunDate(task As AutomatedTaskPerCompanyDto) As Boolean
            Return Not (task.Active.HasValue AndAlso Not task.Active.Value)
        End Function

        ''' <summary>
        ''' The first instant strictly after current that the schedule allows, counting
        ''' frequencies and intervals from start.
        ''' </summary>
        Public MustOverride Function GetNextOccurrence(start As Date, current As Date) As Date

        ''' <summary>
        ''' The time of day as HH:mm.
        ''' </summary>
        Protected Function TimeText() As String
            Return String.Format("{0:00}:{1:00}", HourOccurrence, MinuteOccurrence)
        End Function

        ''' <summary>
        ''' The first day from current's date on whose HourOccurrence:MinuteOccurrence is after
        ''' current and which the kind allows; days are tried up to the given count.
        ''' </summary>
        Protected Function FirstAllowedDay(current As Date, days As Integer, allowed As Func(Of Date, Boolean)) As Date
            For i = 0 To days
                Dim candidate = current.Date.AddDays(i).AddHours(HourOccurrence).AddMinutes(MinuteOccurrence)
                If candidate > current AndAlso allowed(candidate.Date) Then Return candidate
            Next
            Throw New InvalidOperationException("The schedule allows no date.")
        End Function

        ''' <summary>
        ''' Whole days from start's date to day, always counted upwards modulo the frequency.
        ''' </summary>
        Protected Shared Function IsStep(start As Date, day As Date, length As Integer, frequency As Integer) As Boolean
            Dim steps = Math.Floor((day - start.Date).TotalDays / length)
            Return ((steps Mod frequency) + frequency) Mod frequency = 0
        End Function
    End Class

    ''' <summary>
    ''' Every day, or only SpecificDays when that list holds days other than AllDays; a
    ''' Frequency N above 1 runs every N days from the start.
    ''' </summary>
    <DataContract>
    Public Class ScheduleDaily
        Inherits ScheduleBase
        <DataMember> Public Property SpecificDays As List(Of DaysOfWeekEnum)
        <DataMember> Public Property Frequency As Integer?

        Private Function Days() As List(Of DaysOfWeekEnum)
            If SpecificDays Is Nothing Then Return New List(Of DaysOfWeekEnum)
            Return SpecificDays.Where(Function(d) d <> DaysOfWeekEnum.AllDays).ToList()
        End Function

        Private Function Every() As Integer
            Return If(Frequency.HasValue AndAlso Frequency.Value > 1, Frequency.Value, 1)
        End Function

        Public Overrides Function GetScheduleDescription() As String
            Dim text = If(Every() > 1, "Every " & Every() & " days", "Daily")
            If Days().Count > 0 Then text &= " on " & String.Join(", ", Days())
            Return text & " at " & TimeText()
        End Function

        Public Overrides Function CanCalculateNextRunDate(task As AutomatedTaskPerCompanyDto) As Boolean
            Return MyBase.CanCalculateNextRunDate(task) AndAlso Not (Frequency.HasValue AndAlso Frequency.Value < 1)
        End Function

        Public Overrides Function GetNextOccurrence(start As Date, current As Date) As Date
            Dim onDays = Days()
            Return FirstAllowedDay(current, 7 * Every(), Function(d) (onDays.Count = 0 OrElse onDays.Contains(CType(d.DayOfWeek, DaysOfWeekEnum))) AndAlso IsStep(start, d, 1, Every()))
        End Function
    End Class

    ''' <summary>
    ''' SpecificDay (AllDays: every day) in every Frequency-th week from the start's week,
    ''' weeks beginning on Sunday.
    ''' </summary>
    <DataContract>
    Public Class ScheduleWeekly
        Inherits ScheduleBase
        <DataMember> Public Property Frequency As Integer
        <DataMember> Public Property SpecificDay As DaysOfWeekEnum

        Public Overrides Function GetScheduleDescription() As String
            Dim text = If(Frequency > 1, "Every " & Frequency & " weeks", "Weekly")
            Return text & " on " & If(SpecificDay = DaysOfWeekEnum.AllDays, "every day", SpecificDay.ToString()) & " at " & TimeText()
        End Function

        Public Overrides Function CanCalculateNextRunDate(task As AutomatedTaskPerCompanyDto) As Boolean
            Return MyBase.CanCalculateNextRunDate(task) AndAlso Frequency >= 1
        End Function

        Public Overrides Function GetNextOccurrence(start As Date, current As Date) As Date
            Dim firstWeek = start.Date.AddDays(-start.DayOfWeek)
            Dim every = Math.Max(Frequency, 1)
            Return FirstAllowedDay(current, 7 * every + 7, Function(d) (SpecificDay = DaysOfWeekEnum.AllDays OrElse CType(d.DayOfWeek, DaysOfWeekEnum) = SpecificDay) AndAlso IsStep(firstWeek, d, 7, every))
        End Function
    End Class

    ''' <summary>
    ''' Day Day of each of SpecificMonths; past a month's end, its last day.
    ''' </summary>
    <DataContract>
    Public Class ScheduleMonthly
        Inherits ScheduleBase
        <DataMember> Public Property Day As Integer
        <DataMember> Public Property SpecificMonths As List(Of MonthsEnum)

        Public Overrides Function GetScheduleDescription() As String
            Dim months = If(SpecificMonths, New List(Of MonthsEnum)).Distinct().OrderBy(Function(m) m).ToList()
            Dim names = If(months.Count = 12, "every month", String.Join(", ", months.Select(Function(m) Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(m))))
            Return "Monthly on day " & Day & " of " & names & " at " & TimeText()
        End Function

        Public Overrides Function CanCalculateNextRunDate(task As AutomatedTaskPerCompanyDto) As Boolean
            Return MyBase.CanCalculateNextRunDate(task) AndAlso SpecificMonths IsNot Nothing AndAlso SpecificMonths.Count > 0 AndAlso Day >= 1 AndAlso Day <= 31
        End Function

        Public Overrides Function GetNextOccurrence(start As Date, current As Date) As Date
            Dim firstOfMonth = New Date(current.Year, current.Month, 1)
            For i = 0 To 12
                Dim month = firstOfMonth.AddMonths(i)
                Dim candidate = month.AddDays(Math.Min(Math.Max(Day, 1), Date.DaysInMonth(month.Year, month.Month)) - 1).AddHours(HourOccurrence).AddMinutes(MinuteOccurrence)
                If candidate > current AndAlso SpecificMonths IsNot Nothing AndAlso SpecificMonths.Contains(CType(month.Month, MonthsEnum)) Then Return candidate
            Next
            Throw New InvalidOperationException("The schedule allows no date.")
        End Function
    End Class

    ''' <summary>
    ''' The start plus whole steps of Interval units; IntervalType 1 minutes, 2 hours, 3 days.
    ''' </summary>
    <DataContract>
    Public Class ScheduleInterval
        Inherits ScheduleBase
        <DataMember> Public Property Interval As Integer
        <DataMember> Public Property IntervalType As Integer

        Private Function UnitName() As String
            Select Case IntervalType
                Case 1 : Return "minute(s)"
                Case 2 : Return "hour(s)"
                Case 3 : Return "day(s)"
            End Select
            Return "unit(s)"
        End Function

        Public Overrides Function GetScheduleDescription() As String
            Return "Every " & Interval & " " & UnitName()
        End Function

        Public Overrides Function CanCalculateNextRunDate(task As AutomatedTaskPerCompanyDto) As Boolean
            Return MyBase.CanCalculateNextRunDate(task) AndAlso Interval >= 1 AndAlso IntervalType >= 1 AndAlso IntervalType <= 3
        End Function

        Public Overrides Function GetNextOccurrence(start As Date, current As Date) As Date
            Dim stepLength As TimeSpan
            Select Case IntervalType
                Case 1 : stepLength = TimeSpan.FromMinutes(Interval)
                Case 2 : stepLength = TimeSpan.FromHours(Interval)
                Case 3 : stepLength = TimeSpan.FromDays(Interval)
            End Select
            If stepLength <= TimeSpan.Zero Then Throw New InvalidOperationException("The schedule allows no date.")
            If start > current Then Return start
            Return start.AddTicks(((current - start).Ticks \ stepLength.Ticks + 1) * stepLength.Ticks)
        End Function
    End Class
End Namespace
