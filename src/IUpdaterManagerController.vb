Imports System.Collections.Generic
Imports SOLNEVAN.ContextManager.Services.BusinessEntities

''' <summary>
''' Contract for applications, their versions and version files, read and written through the
''' ConnectionContext property.
''' </summary>
Public Interface IUpdaterManagerController

#Region "Properties"

    Property ConnectionContext() As ConnectionContext

#End Region

#Region "CRUD Methods"

    Function AddApplication(ByVal application As ApplicationDto) As ApplicationDto
    Function AddApplicationVersion(ByVal applicationVersion As ApplicationVersionDto) As ApplicationVersionDto
    ''' <summary>
    ''' Adding files returns a Boolean, while adding an application or a version returns the DTO.
    ''' </summary>
    Function AddApplicationVersionFile(ByVal applicationVersionFile As ApplicationVersionFileDto) As Boolean
    Function AddApplicationVersionFiles(ByVal applicationVersionFiles As List(Of ApplicationVersionFileDto)) As Boolean

    ''' <summary>
    ''' Works with ApplicationVersionEntity rather than the DTO types used by the other add methods.
    ''' </summary>
    Function AddNewApplicationVersion(ByVal applicationVersionEntity As ApplicationVersionEntity) As ApplicationVersionEntity

    Function GetApplication(ByVal idApplication As Long) As ApplicationDto
    Function GetAllApplications() As List(Of ApplicationDto)
    Function GetCurrentApplicationVersion() As ApplicationVersionDto
    Function GetApplicationVersion(ByVal idApplicationVersion As Long) As ApplicationVersionDto
    ''' <summary>
    ''' The single custom-file lookup takes a file id, while the list lookups below take a version
    ''' id.
    ''' </summary>
    Function GetCustomApplicationVersionFile(ByVal idApplicationVersionFile As Long) As ApplicationVersionFileDto
    Function GetCustomApplicationVersionFiles(ByVal idApplicationVersion As Long) As List(Of ApplicationVersionFileDto)
    Function GetApplicationVersionFiles(ByVal idApplicationVersion As Long) As List(Of ApplicationVersionFileDto)
    Function GetCurrentApplicationVersionFiles() As List(Of ApplicationVersionFileDto)
    Function GetApplicationVersions(ByVal idApplication As Long) As List(Of ApplicationVersionDto)
    ''' <summary>
    ''' Returns entities rather than DTOs, keyed by application id.
    ''' </summary>
    Function GetApplicationInfo(ByVal idApplication As Long) As List(Of ApplicationVersionEntity)

    ''' <summary>
    ''' Takes the caller's version as a String and returns an update entity.
    ''' </summary>
    Function CheckApplicationUpdate(ByVal currentVersion As String) As ApplicationVersionUpdateEntity

#End Region

End Interface
