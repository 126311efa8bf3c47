''' <summary>
''' The rules of the repositories' shared base, the task catalog and applications.
''' </summary>
Public Class RepositoryTests
    Implements IClassFixture(Of PostgreSqlDatabase)

    ''' <summary>
    ''' Set by Use, which also points the shared context at PostgreSQL; every repository below takes
    ''' this string.
    ''' </summary>
    Private ReadOnly ConnectionString As String

    Public Sub New(database As PostgreSqlDatabase)
        ConnectionString = database.Use()
    End Sub

    <Fact>
    Public Sub KeysAreGeneratedOnSaveAndUpdateOfKeyZeroInserts()
        Using repository As New CompanyRepository(ConnectionString)
            Dim created = repository.Create(New CompanyDto With {.Name = "One"})
            Dim updated = repository.Update(New CompanyDto With {.Name = "Two"})
            ' Create returns an entity whose key stays 0 until SaveChanges.
            Assert.Equal(0L, CompanyRepository.GetDto(created).PK_Company)
            repository.SaveChanges()
            Assert.True(CompanyRepository.GetDto(created).PK_Company > 0)
            ' Update of a DTO with key 0 inserts; saved in the same batch after the create, it
            ' gets the next key, created plus one.
            Assert.Equal(created.PK_Company + 1, updated.PK_Company)
            Assert.Equal("Two", repository.FindSingle(Function(c) c.PK_Company = updated.PK_Company).Name)

            repository.Delete(CompanyRepository.GetDto(created))
            repository.SaveChanges()
            ' FindSingle gives Nothing once the row is deleted and saved.
            Assert.Null(repository.FindSingle(Function(c) c.PK_Company = created.PK_Company))
        End Using
    End Sub

    <Fact>
    Public Sub SearchNeedsEveryCondition()
        Using repository As New AutomatedTaskMaintenanceWindowRepository(ConnectionString)
            For number = 1 To 3
                repository.Create(New AutomatedTaskMaintenanceWindowDto With {.StartingDateTime = New Date(2030, 1, number), .EndingDateTime = New Date(2030, 1, number, 2, 0, 0)})
            Next
            repository.SaveChanges()
            Dim expression As New FindExpression
            expression.Conditions.Add(New Criterion With {.FieldName = "StartingDateTime", .Operator = CriterionOperator.GreaterThan, .Value = New Date(2030, 1, 1)})
            ' The value here is a string, which the search compares as a date.
            expression.Conditions.Add(New Criterion With {.FieldName = "StartingDateTime", .Operator = CriterionOperator.LessThan, .Value = "2030-01-03"})
            ' Windows start on the first, second and third days; only the second is both after the
            ' first and before the third, so every condition must hold.
            Assert.Equal(New Date(2030, 1, 2), Assert.Single(repository.Search(expression)).StartingDateTime)
            ' Nothing and an empty expression both return every row, all three, since no other
            ' test here adds maintenance windows.
            Assert.Equal(3, repository.Search(Nothing).Count)
            Assert.Equal(3, repository.Search(New FindExpression).Count)
        End Using
    End Sub

    <Fact>
    Public Sub TaskCatalog()
        ' Only the context manager connection is set in the context, and the catalog works with
        ' that alone.
        Dim controller As New AutomatedTasksController(New ConnectionContext With {.ContextManagerConnection = ConnectionString})
        Dim added = controller.AddAutomatedTaskCatalog(New AutomatedTaskCatalogDto With {.PK_AutomatedTaskCatalog = 42, .TaskName = "Import", .CreatedDate = Date.Now, .Active = True})
        ' The caller's key 42 is kept, not replaced by a generated key as company keys are.
        Assert.Equal(42L, added.PK_AutomatedTaskCatalog)
        Assert.Equal("Import", controller.GetAutomatedTaskCatalogById(42).TaskName)
        added.TaskName = "Export"
        controller.UpdateAutomatedTaskCatalog(added)
        Assert.Contains(controller.GetAllAutomatedTaskCatalogs(), Function(c) c.TaskName = "Export")
        Dim search As New FindExpression
        search.Conditions.Add(New Criterion With {.FieldName = "TaskName", .Operator = CriterionOperator.Equal, .Value = "Export"})
        Assert.Equal(42L, Assert.Single(controller.SearchAutomatedTaskCatalogs(search)).PK_AutomatedTaskCatalog)
        controller.DeleteAutomatedTaskCatalog(added)
        ' A deleted row reads back as Nothing.
        Assert.Null(controller.GetAutomatedTaskCatalogById(42))
    End Sub

    <Fact>
    Public Sub Applications()
        Dim updater As New UpdaterManagerController(ConnectionString, New CompanyDto)
        Dim added = updater.AddApplication(New ApplicationDto With {.Name = "Teller"})
        Assert.Equal("Teller", updater.GetApplication(added.PK_Application).Name)
        Assert.Contains(updater.GetAllApplications(), Function(a) a.PK_Application = added.PK_Application)
        ' A missing key gives Nothing.
        Assert.Null(updater.GetApplication(-1))
    End Sub
End Class

''' <summary>
''' The same repositories on MariaDB through the MySql backend.
''' </summary>
Public Class MySqlRepositoryTests
    Implements IClassFixture(Of MySqlDatabase)

    Private ReadOnly ConnectionString As String

    Public Sub New(database As MySqlDatabase)
        ' Use sets the shared backend to MySql, so the controller and repository below work
        ' against MariaDB.
        ConnectionString = database.Use()
    End Sub

    <Fact>
    Public Sub CreateReadUpdateDelete()
        Dim controller As New ContextManagerController(ConnectionString, "master", CType(Nothing, CompanyDto))
        Dim added = controller.AddCompany(New CompanyDto With {.Name = "Maria", .BillingIdentifier = "M-1", .Active = True})
        Assert.True(added.PK_Company > 0)
        added.Name = "Maria SA"
        controller.UpdateCompany(added)
        Assert.Equal("Maria SA", controller.GetCompanyByBillingCode("M-1").Name)
        Using repository As New CompanyRepository(ConnectionString)
            ' Delete takes the DTO the controller returned, which carries the key set on insert.
            repository.Delete(added)
            repository.SaveChanges()
        End Using
        Assert.Null(controller.GetCompany(added.PK_Company))
    End Sub
End Class
