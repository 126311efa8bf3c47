''' <summary>
''' Checks the next-run arithmetic of the four schedule kinds with fixed times and no database.
''' GetNextOccurrence takes the schedule's start and the current time. Frequencies are counted from
''' the start, and a slot at or before the current time is skipped.
''' </summary>
Public Class ScheduleTests
    ' Wednesday.
    Private Shared ReadOnly Wed As New Date(2024, 3, 6, 7, 0, 0)

    <Fact>
    Public Sub DailyRunsAtTheNextTimeOfAnAllowedDayCountedFromStart()
        Dim daily As New ScheduleDaily With {.HourOccurrence = 6}
        ' From Wednesday 07:00, that day's 06:00 has passed, so Thursday 06:00; from 05:00, the
        ' same day's 06:00 is still ahead.
        Assert.Equal(New Date(2024, 3, 7, 6, 0, 0), daily.GetNextOccurrence(Wed, Wed))
        Assert.Equal(New Date(2024, 3, 6, 6, 0, 0), daily.GetNextOccurrence(Wed, Wed.AddHours(-2)))
        daily.SpecificDays = New List(Of DaysOfWeekEnum) From {DaysOfWeekEnum.Monday}
        ' Only Mondays are allowed, so the result is the following Monday.
        Assert.Equal(New Date(2024, 3, 11, 6, 0, 0), daily.GetNextOccurrence(Wed, Wed))
        daily = New ScheduleDaily With {.HourOccurrence = 6, .Frequency = 3, .SpecificDays = New List(Of DaysOfWeekEnum) From {DaysOfWeekEnum.AllDays}}
        ' Every third day from Wednesday makes Saturday the next allowed day, so asked on Thursday
        ' it gives Saturday 06:00.
        Assert.Equal(New Date(2024, 3, 9, 6, 0, 0), daily.GetNextOccurrence(Wed, Wed.AddDays(1)))
    End Sub

    <Fact>
    Public Sub WeeklyRunsOnTheDayOfEveryFrequencyThWeek()
        Dim weekly As New ScheduleWeekly With {.HourOccurrence = 6, .Frequency = 2, .SpecificDay = DaysOfWeekEnum.Friday}
        Assert.Equal(New Date(2024, 3, 8, 6, 0, 0), weekly.GetNextOccurrence(Wed, Wed))
        ' Every second Friday from the start: from Saturday, the Friday just after is skipped,
        ' giving the one two weeks after the first.
        Assert.Equal(New Date(2024, 3, 22, 6, 0, 0), weekly.GetNextOccurrence(Wed, Wed.AddDays(3)))
        weekly.SpecificDay = DaysOfWeekEnum.AllDays
        ' AllDays makes the weekly schedule fire on the next day.
        Assert.Equal(New Date(2024, 3, 7, 6, 0, 0), weekly.GetNextOccurrence(Wed, Wed))
    End Sub

    <Fact>
    Public Sub MonthlyUsesTheLastDayOfAShorterMonthAndOnlyItsMonths()
        Dim monthly As New ScheduleMonthly With {.HourOccurrence = 6, .Day = 31, .SpecificMonths = New List(Of MonthsEnum) From {MonthsEnum.Febryary, MonthsEnum.April}}
        Dim jan31 As New Date(2023, 1, 31, 7, 0, 0)
        ' Day 31 is clamped to the 28th in February.
        Assert.Equal(New Date(2023, 2, 28, 6, 0, 0), monthly.GetNextOccurrence(jan31, jan31))
        ' March is not listed, so after February comes April, clamped to the 30th.
        Assert.Equal(New Date(2023, 4, 30, 6, 0, 0), monthly.GetNextOccurrence(jan31, New Date(2023, 2, 28, 7, 0, 0)))
    End Sub

    <Fact>
    Public Sub IntervalStepsFromStart()
        Dim start As New Date(2024, 3, 6, 7, 10, 0)
        Dim minutes As New ScheduleInterval With {.Interval = 90, .IntervalType = 1}
        ' Steps of 90 from 07:10 land at 08:40 and 10:10; the current time, 170 after the start at
        ' 10:00, lies between them, so the result is 10:10.
        Assert.Equal(New Date(2024, 3, 6, 10, 10, 0), minutes.GetNextOccurrence(start, start.AddMinutes(170)))
        Dim days As New ScheduleInterval With {.Interval = 2, .IntervalType = 3}
        ' A step equal to the current time is not returned; the next step is.
        Assert.Equal(start.AddDays(2), days.GetNextOccurrence(start, start))
    End Sub

    <Fact>
    Public Sub CanCalculateNextRunDateIsFalseForInactiveTasksAndImpossibleSettings()
        Dim active As New AutomatedTaskPerCompanyDto
        Dim months = New List(Of MonthsEnum) From {MonthsEnum.May}
        ' A default schedule with a default task is accepted; an inactive task is refused.
        Assert.True(New ScheduleDaily().CanCalculateNextRunDate(active))
        Assert.False(New ScheduleDaily().CanCalculateNextRunDate(New AutomatedTaskPerCompanyDto With {.Active = False}))
        Assert.False(New ScheduleDaily With {.Frequency = 0}.CanCalculateNextRunDate(active))
        Assert.False(New ScheduleWeekly With {.Frequency = 0}.CanCalculateNextRunDate(active))
        ' Day 31 passes, day 32 fails, and an empty month list fails.
        Assert.True(New ScheduleMonthly With {.Day = 31, .SpecificMonths = months}.CanCalculateNextRunDate(active))
        Assert.False(New ScheduleMonthly With {.Day = 32, .SpecificMonths = months}.CanCalculateNextRunDate(active))
        Assert.False(New ScheduleMonthly With {.Day = 1, .SpecificMonths = New List(Of MonthsEnum)}.CanCalculateNextRunDate(active))
        Assert.False(New ScheduleInterval With {.Interval = 0, .IntervalType = 2}.CanCalculateNextRunDate(active))
    End Sub

    <Fact>
    Public Sub DescriptionsNameTheSettings()
        Assert.Equal("Every 2 days on Monday, Friday at 18:30", New ScheduleDaily With {.Frequency = 2, .HourOccurrence = 18, .MinuteOccurrence = 30,
                     .SpecificDays = New List(Of DaysOfWeekEnum) From {DaysOfWeekEnum.Monday, DaysOfWeekEnum.Friday}}.GetScheduleDescription())
        Assert.Equal("Every 2 weeks on Friday at 06:00", New ScheduleWeekly With {.Frequency = 2, .HourOccurrence = 6, .SpecificDay = DaysOfWeekEnum.Friday}.GetScheduleDescription())
        ' Given an empty string, the factory yields day 1 of every month at 06:00.
        Assert.Equal("Monthly on day 1 of every month at 06:00", ScheduleFactory.CreateScheduleMonthlyInstance("").GetScheduleDescription())
        ' The description keeps day 31 even for February; only the run date is clamped.
        Assert.Equal("Monthly on day 31 of February at 06:00", New ScheduleMonthly With {.Day = 31, .HourOccurrence = 6, .SpecificMonths = New List(Of MonthsEnum) From {MonthsEnum.Febryary}}.GetScheduleDescription())
        Assert.Equal("Every 1 hour(s)", ScheduleFactory.CreateScheduleIntervalInstance("").GetScheduleDescription())
    End Sub
End Class
