''' <summary>
''' Repository for per-company scheduled tasks that joins each task to its company and catalog entry
''' in memory. Load and ToEntity are overridden to pass their entities through Attach, which reads
''' the company and catalog lists and matches them by key. The extended-DTO queries then copy the
''' company and task names onto the DTO. The status query maps one task onto its three status
''' fields.
''' </summary>
Public Class AutomatedTaskPerCompanyRepository
    Inherits Repository(Of AutomatedTaskPerCompany, AutomatedTaskPerCompanyDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    ''' <summary>
    ''' Fills the Company and AutomatedTaskCatalog navigation properties.
    ''' </summary>
    Protected Friend Overrides Function Load() As List(Of AutomatedTaskPerCompany)
        Return Attach(MyBase.Load())
    End Function

    Protected Overrides Function ToEntity(dto As AutomatedTaskPerCompanyDto) As AutomatedTaskPerCompany
        ' Wraps the single entity in a one-item list so it can reuse Attach; each call still reads
        ' both lookup lists.
        Return Attach(New List(Of AutomatedTaskPerCompany) From {MyBase.ToEntity(dto)}).First()
    End Function

    Private Function Attach(tasks As List(Of AutomatedTaskPerCompany)) As List(Of AutomatedTaskPerCompany)
        ' Both lookup lists are read once per Attach call and searched in turn for each task. A
        ' missing company or catalog leaves that navigation property Nothing.
        Dim companies = New CompanyRepository(ConnectionString).Load()
        Dim catalogs = New AutomatedTaskCatalogRepository(ConnectionString).Load()
        For Each task In tasks
            task.Company = companies.FirstOrDefault(Function(c) c.PK_Company = task.FK_Company)
            task.AutomatedTaskCatalog = catalogs.FirstOrDefault(Function(c) c.PK_AutomatedTaskCatalog = task.FK_AutomatedTaskCatalog)
        Next
        Return tasks
    End Function

    ''' <summary>
    ''' The task DTO with the names of its company and task.
    ''' </summary>
    Public Shared Function GetCustomDto(entity As AutomatedTaskPerCompany) As AutomatedTaskPerCompanyDto
        Dim dto = GetDto(entity)
        ' The null-conditional gives Nothing instead of throwing when Attach found no matching
        ' company or catalog.
        dto.CompanyName = entity.Company?.Name
        dto.TaskName = entity.AutomatedTaskCatalog?.TaskName
        Return dto
    End Function

    Public Function FindWithExtendedDto(predicate As Func(Of AutomatedTaskPerCompany, Boolean)) As List(Of AutomatedTaskPerCompanyDto)
        Return FindEntities(predicate).Select(Function(e) GetCustomDto(e)).ToList()
    End Function

    Public Function FindSingleWithExtendedDto(predicate As Func(Of AutomatedTaskPerCompany, Boolean)) As AutomatedTaskPerCompanyDto
        ' Builds the full list of matches and takes the first, so the result is Nothing when
        ' nothing matches.
        Return FindWithExtendedDto(predicate).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Nothing for an unknown id.
    ''' </summary>
    Public Function GetAutomatedTaskStatus(idTaskPerCompany As Long) As AutomatedTaskPerCompanyStatus
        Return Map(Of AutomatedTaskPerCompanyStatus)(FindEntities(Function(t) t.PK_AutomatedTaskPerCompany = idTaskPerCompany).FirstOrDefault())
    End Function

    Public Function SearchAutomatedTaskPerCompany(expression As FindExpression) As List(Of AutomatedTaskPerCompanyDto)
        Return Search(expression)
    End Function
End Class
