Namespace AutomatedTasks
    ''' <summary>
    ''' Data carriers for scheduled tasks: the catalog of task kinds, each company's scheduled
    ''' instance of one, the schedule kinds, the execution log and maintenance windows. A
    ''' per-company task refers to its company, catalog entry and schedule type by key. Its
    ''' ScheduleDefinitionXml holds a serialized schedule, with a description and next run date kept
    ''' beside it. The repository copies CompanyName and TaskName from the related company and
    ''' catalog rows. AutomatedTaskPerCompanyStatus is the narrow view that the status query maps a
    ''' task onto.
    ''' </summary>
    Public Class AutomatedTaskCatalogDto
        Public Property PK_AutomatedTaskCatalog As Long
        Public Property TaskName As String
        Public Property ClassName As String
        Public Property SettingClassName As String
        Public Property AssemblyName As String
        Public Property SettingAssemblyName As String
        Public Property CreatedDate As Date
        Public Property Active As Boolean
    End Class

    Public Class AutomatedTaskPerCompanyDto
        Public Property PK_AutomatedTaskPerCompany As Long
        Public Property FK_Company As Long
        Public Property FK_AutomatedTaskCatalog As Long
        Public Property FK_AutomatedTaskScheduleType As Long
        Public Property ScheduleDefinitionXml As String
        Public Property ScheduleDescription As String
        Public Property NextRunDate As Date?
        Public Property IsRunning As Boolean
        ''' <summary>
        ''' Only an explicit False counts as inactive: ScheduleBase.CanCalculateNextRunDate tests
        ''' HasValue AndAlso Not Value, so Nothing still lets a next run date be calculated.
        ''' </summary>
        Public Property Active As Boolean?
        ''' <summary>
        ''' These two, like CompanyName and TaskName below, have no column in the
        ''' AutomatedTaskPerCompany table class.
        ''' </summary>
        Public Property StartInmediately As Boolean
        Public Property SkipCalculateNextRunDate As Boolean
        ''' <summary>
        ''' GetCustomDto fills this and TaskName from the attached company and catalog, leaving
        ''' Nothing when either was not found.
        ''' </summary>
        Public Property CompanyName As String
        Public Property TaskName As String
    End Class

    Public Class AutomatedTaskPerCompanyStatus
        Public Property IsRunning As Boolean
        Public Property Active As Boolean?
        Public Property NextRunDate As Date?
    End Class

    Public Class AutomatedTaskScheduleTypeDto
        Public Property PK_AutomatedTaskScheduleType As Long
        Public Property Name As String
        Public Property ClassName As String
        Public Property AssemblyName As String
    End Class

    Public Class AutomatedTaskExecutionLogDto
        Public Property PK_AutomatedTaskExecutionLog As Long
        Public Property FK_AutomatedTaskPerCompany As Long
        Public Property EntryDate As Date
        Public Property EntryType As String
        Public Property CompanyName As String
        Public Property TaskName As String
        Public Property Title As String
        Public Property Message As String
        Public Property WinServiceName As String
        Public Property ComputerName As String
    End Class

    Public Class AutomatedTaskMaintenanceWindowDto
        Public Property PK_AutomatedTaskMaintenanceWindow As Long
        Public Property StartingDateTime As Date
        Public Property EndingDateTime As Date
    End Class
End Namespace
