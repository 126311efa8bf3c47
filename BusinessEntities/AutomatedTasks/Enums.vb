Namespace AutomatedTasks
    ''' <summary>
    ''' Enumerations used by the schedules and tasks. They name the four schedule kinds, the
    ''' weekdays and months a schedule may pick, the task kinds numbered from 1, and the kinds of
    ''' log entry.
    ''' </summary>
    Public Enum ScheduleTypeEnum
        Daily = 1
        Weekly = 2
        Monthly = 3
        Interval = 4
    End Enum

    Public Enum DaysOfWeekEnum
        ''' <summary>
        ''' Sunday to Saturday take 0 to 6, matching System.DayOfWeek, so the schedules cast
        ''' Date.DayOfWeek straight to this type; AllDays (7) is a marker and never a weekday.
        ''' </summary>
        Sunday
        Monday
        Tuesday
        Wednesday
        Thursday
        Friday
        Saturday
        AllDays
    End Enum

    Public Enum MonthsEnum
        ''' <summary>
        ''' Starting at 1 lets Date.Month values cast directly to this type.
        ''' </summary>
        January = 1
        Febryary
        March
        April
        May
        June
        July
        August
        September
        October
        November
        December
    End Enum

    Public Enum AutomatedTaskTypeEnum
        AutoOSFIDownload = 1
        AutoOFACDownload
        AutoUnitedNationsDwnld
        AutoCanConsolidatedSanctionsListDwnld
        AutoProcessLoanItems
        AutoCalculateNext_PayDates
        AutoDepositBag
        AutoDownloadNoMSG
        AutoDepositDwnldConfirmFls
        AutoDepositDwnldReturnFls
        AutoDownloadUnitellerNoti
        AutoUploadAcntngFileComp
        AutoDownloadAgentsBranch
        APTUNoOperation
        AutoLoanToDeposit
        CMS910File
    End Enum

    Public Enum EventLogEntryTypeEnum
        ''' <summary>
        ''' These values match those of System.Diagnostics.EventLogEntryType.
        ''' </summary>
        [Error] = 1
        Warning = 2
        Information = 4
    End Enum
End Namespace
