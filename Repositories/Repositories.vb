''' <summary>
''' Thin repositories for the remaining tables. Each binds the generic Repository to one table class
''' and its DTO and passes the connection string through. The company, configuration service, back
''' door and catalog repositories also expose the base Search under a table-specific name. Querying
''' and mapping come from the base class.
''' </summary>
Public Class ApplicationRepository
    Inherits Repository(Of Application, ApplicationDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
End Class

Public Class DataServerRepository
    Inherits Repository(Of DataServer, DataServerDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
End Class

Public Class AutomatedTaskScheduleTypeRepository
    Inherits Repository(Of AutomatedTaskScheduleType, AutomatedTaskScheduleTypeDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
End Class

Public Class AutomatedTaskExecutionLogRepository
    Inherits Repository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
End Class

Public Class AutomatedTaskMaintenanceWindowRepository
    Inherits Repository(Of AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
End Class

Public Class CompanyRepository
    Inherits Repository(Of Company, CompanyDto)

    ''' <summary>
    ''' Other repositories build this one with their own ConnectionString, so company lookups read
    ''' the same database as the repository that asked.
    ''' </summary>
    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Function SearchCompany(expression As FindExpression) As List(Of CompanyDto)
        ' A FindExpression whose conditions all hold selects the companies; the same call backs
        ' the other Search wrappers in this file.
        Return Search(expression)
    End Function
End Class

Public Class ConfigurationServiceRepository
    Inherits Repository(Of ConfigurationService, ConfigurationServiceDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Function SearchConfigurationService(expression As FindExpression) As List(Of ConfigurationServiceDto)
        ' Configuration rows hold, among other values, serialized service settings in Value, which
        ' callers read from these DTOs.
        Return Search(expression)
    End Function
End Class

Public Class BackDoorRepository
    Inherits Repository(Of BackDoor, BackDoorDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Function SearchBackDoor(expression As FindExpression) As List(Of BackDoorDto)
        Return Search(expression)
    End Function
End Class

Public Class AutomatedTaskCatalogRepository
    Inherits Repository(Of AutomatedTaskCatalog, AutomatedTaskCatalogDto)

    ''' <summary>
    ''' AutomatedTaskPerCompanyRepository.Attach creates this with its own connection string to look
    ''' up catalog entries by key.
    ''' </summary>
    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Function SearchAutomatedTaskCatalog(expression As FindExpression) As List(Of AutomatedTaskCatalogDto)
        Return Search(expression)
    End Function
End Class

