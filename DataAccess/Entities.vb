' One class per table: the properties are its columns.

Public Class Company
    Public Property PK_Company As Long
    Public Property Name As String
    ''' <summary>
    ''' ConnectionRepository finds a company by an exact match of this value against the given
    ''' billing code.
    ''' </summary>
    Public Property BillingIdentifier As String
    Public Property AesHash As String
    Public Property MasterKey As String
    Public Property Active As Boolean
    ''' <summary>
    ''' Nullable, so a company row can carry no application version.
    ''' </summary>
    Public Property FK_ApplicationVersion As Long?
End Class

Public Class DataServer
    Public Property PK_DataServer As Long
    Public Property FK_Company As Long
    Public Property ConnectionInfo As String
    Public Property ReportingConnectionInfo As String
    Public Property FK_DataBaseProvider As Long?
    Public Property Active As Boolean
End Class

Public Class ImageServer
    Public Property PK_ImageServer As Long
    Public Property FK_Company As Long
    Public Property ConnectionInfo As String
    Public Property ReportingConnectionInfo As String
    Public Property FK_DataBaseProvider As Long?
    Public Property Active As Boolean
    ''' <summary>
    ''' ConnectionRepository puts rows with this flag set first in a company's image server list.
    ''' </summary>
    Public Property _Default As Boolean
End Class

Public Class InternetServer
    Public Property PK_InternetServer As Long
    Public Property FK_Company As Long
    Public Property ConnectionInfo As String
    Public Property FK_DataBaseProvider As Long?
End Class

Public Class ConfigurationService
    Public Property PK_ConfigurationService As Long
    Public Property Name As String
    Public Property Description As String
    Public Property Value As String
End Class

Public Class BackDoor
    Public Property PK_BackDoor As Long
    Public Property UserName As String
    Public Property Password As String
End Class

Public Class Application
    Public Property PK_Application As Long
    Public Property Name As String
End Class

''' <summary>
''' GetNextVersionsByPublishDate compares PublishDate values, not Version strings, to decide which
''' versions lie between two points.
''' </summary>
Public Class ApplicationVersion
    Public Property PK_ApplicationVersion As Long
    Public Property FK_Application As Long
    Public Property Version As String
    Public Property PublishDate As Date
    Public Property IsCurrent As Boolean
End Class

Public Class ApplicationVersionFile
    Public Property PK_ApplicationVersionFile As Long
    Public Property FK_ApplicationVersion As Long
    Public Property FileName As String
    ''' <summary>
    ''' ApplicationVersionFileRepository's listing methods return DTOs with this set to Nothing.
    ''' </summary>
    Public Property FileContent As Byte()
End Class

Public Class ApplicationVersionReleaseNote
    Public Property PK_ApplicationVersionReleaseNote As Long
    ''' <summary>
    ''' This is text, not a key: notes match versions only by this string, and
    ''' GetApplicationVersions returns its distinct values.
    ''' </summary>
    Public Property Version As String
    Public Property Note As String
    Public Property CreatedDate As Date
    Public Property LastModifiedDate As Date
End Class

Public Class AutomatedTaskCatalog
    Public Property PK_AutomatedTaskCatalog As Long
    Public Property TaskName As String
    Public Property ClassName As String
    Public Property SettingClassName As String
    Public Property AssemblyName As String
    Public Property SettingAssemblyName As String
    Public Property CreatedDate As Date
    Public Property Active As Boolean
End Class

Public Class AutomatedTaskScheduleType
    Public Property PK_AutomatedTaskScheduleType As Long
    Public Property Name As String
    Public Property ClassName As String
    Public Property AssemblyName As String
End Class

''' <summary>
''' Unlike the DTO, this table class has no StartInmediately, SkipCalculateNextRunDate, CompanyName
''' or TaskName. The two names are read from the navigation properties instead.
''' </summary>
Public Class AutomatedTaskPerCompany
    Public Property PK_AutomatedTaskPerCompany As Long
    Public Property FK_Company As Long
    Public Property FK_AutomatedTaskCatalog As Long
    Public Property FK_AutomatedTaskScheduleType As Long
    ''' <summary>
    ''' Holds a serialized ScheduleBase subclass, such as ScheduleDaily or ScheduleInterval, as
    ''' text.
    ''' </summary>
    Public Property ScheduleDefinitionXml As String
    Public Property ScheduleDescription As String
    Public Property NextRunDate As Date?
    Public Property IsRunning As Boolean
    ''' <summary>
    ''' Nothing and True both leave the task schedulable; only False blocks next run date
    ''' calculation.
    ''' </summary>
    Public Property Active As Boolean?
    ' Navigation properties, not columns.
    Public Property Company As Company
    Public Property AutomatedTaskCatalog As AutomatedTaskCatalog
End Class

Public Class AutomatedTaskExecutionLog
    Public Property PK_AutomatedTaskExecutionLog As Long
    Public Property FK_AutomatedTaskPerCompany As Long
    Public Property EntryDate As Date
    Public Property EntryType As String
    ''' <summary>
    ''' Here the company and task names are columns stored on each entry, unlike the per-company
    ''' task table, which reaches them through keys.
    ''' </summary>
    Public Property CompanyName As String
    Public Property TaskName As String
    Public Property Title As String
    Public Property Message As String
    Public Property WinServiceName As String
    Public Property ComputerName As String
End Class

Public Class AutomatedTaskMaintenanceWindow
    Public Property PK_AutomatedTaskMaintenanceWindow As Long
    ''' <summary>
    ''' Only a start and an end instant are stored, with no link to a company or task.
    ''' </summary>
    Public Property StartingDateTime As Date
    Public Property EndingDateTime As Date
End Class
