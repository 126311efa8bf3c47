Imports System.Collections.Generic
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.BusinessEntities.AutomatedTasks

Namespace Controller
''' <summary>
''' The values start at 1, so an unset variable of this enum (value 0) matches no member.
''' </summary>
Public Enum ConnectionTypeEnum
    [Default] = 1
    Reporting = 2   ' must match to configured Ids in AUTOMATEDTASK_CONFIG table
End Enum

''' <summary>
''' Writes task log entries through a connection context and a task id that are set as properties
''' before logging.
''' </summary>
Public Interface IAutomatedTaskLogger

#Region "Properties"
    Property ConnectionCtx() As ConnectionContext
    Property TaskID() As Long
#End Region

#Region "Functions"

    ''' <summary>
    ''' Both overloads take a date, an entry type, a title and a message and return a Long. This
    ''' overload also takes the id of a task-per-company record.
    ''' </summary>
    Function Log(ByVal pDate As DateTime,
                 ByVal pTaskPerCompanyID As Long,
                 ByVal pEntryType As EventLogEntryTypeEnum,
                 ByVal pTitle As String,
                 ByVal pMessage As String) As Long

    ''' <summary>
    ''' Same as the overload above, without the task-per-company id.
    ''' </summary>
    Function Log(ByVal pDate As DateTime,
                 ByVal pEntryType As EventLogEntryTypeEnum,
                 ByVal pTitle As String,
                 ByVal pMessage As String) As Long

#End Region

End Interface


''' <summary>
''' Controller contract for task catalogs, per-company task assignments, schedule types, execution
''' logs and maintenance windows. Each group reads through the ConnectionContext set on the
''' controller.
''' </summary>
Public Interface IAutomatedTasksController
    Property ConnectionContext() As ConnectionContext

    Function GetAutomatedTaskCatalogById(ByVal nTaskId As Long) As AutomatedTaskCatalogDto
    Function GetAllAutomatedTaskCatalogs() As List(Of AutomatedTaskCatalogDto)
    Function SearchAutomatedTaskCatalogs(ByVal expr As FindExpression) As List(Of AutomatedTaskCatalogDto)
    ''' <summary>
    ''' Catalog add returns a DTO, while catalog update and delete return nothing.
    ''' </summary>
    Function AddAutomatedTaskCatalog(ByVal task As AutomatedTaskCatalogDto) As AutomatedTaskCatalogDto
    Sub UpdateAutomatedTaskCatalog(ByVal task As AutomatedTaskCatalogDto)
    Sub DeleteAutomatedTaskCatalog(ByVal task As AutomatedTaskCatalogDto)

    Function GetAutomatedTaskPerCompanyById(ByVal nTaskPerCompanyId As Long) As AutomatedTaskPerCompanyDto
    ''' <summary>
    ''' Unlike the catalog update, the per-company update returns a DTO.
    ''' </summary>
    Function UpdateAutomatedTaskPerCompany(ByVal nTaskPerCompany As AutomatedTaskPerCompanyDto) As AutomatedTaskPerCompanyDto
    Function GetAllAutomatedTasksPerCompany() As List(Of AutomatedTaskPerCompanyDto)
    Function SearchAutomatedTasksPerCompany(ByVal expr As FindExpression) As List(Of AutomatedTaskPerCompanyDto)
    Sub DeleteAutomatedTaskPerCompany(ByVal task As AutomatedTaskPerCompanyDto)
    Function AddAutomatedTaskPerCompany(ByVal task As AutomatedTaskPerCompanyDto) As AutomatedTaskPerCompanyDto
    ''' <summary>
    ''' Filters per-company tasks by company id, while the search above takes a FindExpression.
    ''' </summary>
    Function GetAutomatedTasksPerCompanyByCompany(ByVal nCompanyID As Long) As List(Of AutomatedTaskPerCompanyDto)

    Function GetAllAutomatedTaskScheduleTypes() As List(Of AutomatedTaskScheduleTypeDto)
    Function GetAutomatedTaskScheduleTypeByID(ByVal pTaskScheduleTypeID As Long) As AutomatedTaskScheduleTypeDto
    ''' <summary>
    ''' Returns a String for a schedule type, chosen by schedule type id.
    ''' </summary>
    Function CreateBlankScheduleDefinition(ByVal pTaskScheduleTypeID As Long) As String


    ''' <summary>
    ''' Both log methods are keyed by the per-company task id, so deleting removes logs for that one
    ''' assignment.
    ''' </summary>
    Function GetAutomatedTaskExecutionLogsByTaskPerComp(ByVal pPKTaskPerCompany As Long) As List(Of AutomatedTaskExecutionLogDto)
    Sub DeleteAutomatedTaskExecutionLogsByTaskPerComp(ByVal pPKTaskPerCompany As Long)

    ''' <summary>
    ''' The upcoming-window and current-window queries take no arguments and each return a single
    ''' window DTO.
    ''' </summary>
    Function GetUpcomingMaintenanceWindow() As AutomatedTaskMaintenanceWindowDto
    Function GetCurrentMaintenanceWindow() As AutomatedTaskMaintenanceWindowDto

End Interface

End Namespace
