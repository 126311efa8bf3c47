''' <summary>
''' Release notes, versions, version files and update checks.
''' </summary>
Public Class UpdaterTests
    Implements IClassFixture(Of PostgreSqlDatabase)

    Private ReadOnly ConnectionString As String
    Private ReadOnly Updater As UpdaterManagerController
    Private ReadOnly Application As ApplicationDto

    Public Sub New(database As PostgreSqlDatabase)
        ' database.Use gives the connection string. The fixture's database is shared by every test
        ' in the class, but each test gets a new instance and so its own App application.
        ConnectionString = database.Use()
        Updater = New UpdaterManagerController(ConnectionString, New CompanyDto)
        Application = Updater.AddApplication(New ApplicationDto With {.Name = "App"})
    End Sub

    Private Function AddVersion(version As String, Optional application As ApplicationDto = Nothing) As ApplicationVersionDto
        ' Splits the version text into integers and uses the first three as year, month and day of
        ' PublishDate. The fourth part appears only in Version, and text with fewer than three
        ' numeric parts throws.
        Dim parts = version.Split("."c).Select(Function(p) CInt(p)).ToArray()
        Return Updater.AddApplicationVersion(New ApplicationVersionDto With {.FK_Application = If(application, Me.Application).PK_Application, .Version = version, .PublishDate = New Date(parts(0), parts(1), parts(2))})
    End Function

    Private Function CompanyOn(version As ApplicationVersionDto) As UpdaterManagerController
        ' Returns a controller for a company whose FK_ApplicationVersion is the given version's
        ' key, or Nothing when version is Nothing, through the null-conditional access.
        Return New UpdaterManagerController(ConnectionString, New CompanyDto With {.FK_ApplicationVersion = version?.PK_ApplicationVersion})
    End Function

    <Fact>
    Public Sub ReleaseNotes()
        Dim controller As New ContextManagerController(ConnectionString, "master", CType(Nothing, CompanyDto))
        Dim created = controller.SaveApplicationVersionReleaseNote(New ApplicationVersionReleaseNoteDto With {.Version = "2026.1.1.1", .Note = "first"})
        Assert.True(created.PK_ApplicationVersionReleaseNote > 0)
        created.Note = "changed"
        ' CreatedDate is pushed back a year, yet the stored note still shows a recent one, so
        ' saving an existing note does not take CreatedDate from the caller.
        created.CreatedDate = Date.Now.AddYears(-1)
        Dim saved = controller.SaveApplicationVersionReleaseNote(created)
        Dim search As New FindExpression
        search.Conditions.Add(New Criterion With {.FieldName = "Version", .Operator = CriterionOperator.Equal, .Value = "2026.1.1.1"})
        Dim stored = Assert.Single(controller.SearchApplicationVersionReleaseNotes(search))
        Assert.Equal("changed", stored.Note)
        Assert.Equal("changed", saved.Note)
        Assert.True(stored.CreatedDate > Date.Now.AddDays(-1))
        ' The note's version text appears in the argument-less GetApplicationVersions list before
        ' any ApplicationVersionDto with that text is added in this test.
        Assert.Contains("2026.1.1.1", Updater.GetApplicationVersions())

        Dim version = AddVersion("2026.1.1.1")
        ' This test's App has only the version just added, so CurrentVersion returns it.
        Assert.Equal(version.PK_ApplicationVersion, controller.CurrentVersion(Application.PK_Application).PK_ApplicationVersion)
    End Sub

    <Fact>
    Public Sub NewVersionBecomesTheOnlyCurrentOneOfEveryCompany()
        Dim controller As New ContextManagerController(ConnectionString, "master", CType(Nothing, CompanyDto))
        controller.AddCompany(New CompanyDto With {.Name = "A"})
        controller.AddCompany(New CompanyDto With {.Name = "B"})
        Dim other = Updater.AddApplication(New ApplicationDto With {.Name = "Other"})
        Dim old = Updater.AddApplicationVersion(New ApplicationVersionDto With {.FK_Application = Application.PK_Application, .Version = "2026.5.1.1", .PublishDate = Date.Now, .IsCurrent = True})
        AddVersion("2026.5.2.1", other)

        ' AddNewApplicationVersion clears IsCurrent on the application's earlier current version
        ' and points every company at the new version's key. The other application's version stays
        ' as it was.
        Dim added = Updater.AddNewApplicationVersion(New ApplicationVersionEntity With {.ApplicationVersion = New ApplicationVersionDto With {.FK_Application = Application.PK_Application, .Version = "2026.6.1.1", .PublishDate = Date.Now, .IsCurrent = True}})
        Dim id = added.ApplicationVersion.PK_ApplicationVersion
        Assert.False(Updater.GetApplicationVersion(old.PK_ApplicationVersion).IsCurrent)
        Assert.Equal(id, Updater.GetApplicationVersionByVersion("2026.6.1.1").PK_ApplicationVersion)
        Assert.All(controller.GetAllCompanies(), Sub(c) Assert.Equal(id, c.FK_ApplicationVersion))
        Assert.Equal(id, CompanyOn(added.ApplicationVersion).GetCurrentApplicationVersion().PK_ApplicationVersion)
        Assert.All(Updater.GetApplicationVersions(Application.PK_Application), Sub(v) Assert.Equal(Application.PK_Application, v.FK_Application))
        Assert.Single(Updater.GetApplicationVersions(other.PK_Application))
        ' GetApplicationInfo returns as many entries as GetApplicationVersions for the same
        ' application.
        Assert.Equal(Updater.GetApplicationVersions(Application.PK_Application).Count, Updater.GetApplicationInfo(Application.PK_Application).Count)
    End Sub

    <Fact>
    Public Sub VersionFiles()
        Dim version = AddVersion("2026.7.1.1")
        Updater.AddApplicationVersionFiles(New List(Of ApplicationVersionFileDto) From {
            New ApplicationVersionFileDto With {.FK_ApplicationVersion = version.PK_ApplicationVersion, .FileName = "a.dll", .FileContent = {1, 2, 3}},
            New ApplicationVersionFileDto With {.FK_ApplicationVersion = version.PK_ApplicationVersion, .FileName = "b.dll", .FileContent = {4}}})
        Dim files = Updater.GetApplicationVersionFiles(version.PK_ApplicationVersion)
        Assert.Equal({1, 2, 3}, files.Single(Function(f) f.FileName = "a.dll").FileContent.Select(Function(b) CInt(b)))
        ' The company's current file list holds both files without their content, and
        ' GetCustomApplicationVersionFile fetches a single file by its key.
        Dim custom = CompanyOn(version).GetCurrentApplicationVersionFiles()
        Assert.Equal(2, custom.Count)
        Assert.All(custom, Sub(f) Assert.Null(f.FileContent))
        Assert.Equal("b.dll", Updater.GetCustomApplicationVersionFile(custom.Single(Function(f) f.FileName = "b.dll").PK_ApplicationVersionFile).FileName)
        ' A company with no version gives Nothing rather than an empty list.
        Assert.Null(CompanyOn(Nothing).GetCurrentApplicationVersionFiles())
    End Sub

    <Fact>
    Public Sub UpdateCheckListsTheVersionsUpToTheCompanysOne()
        Dim application = Updater.AddApplication(New ApplicationDto With {.Name = "Checked"})
        AddVersion("2026.1.10.1", application)
        AddVersion("2026.3.1.1", application)
        AddVersion("2026.2.1.1", application)
        ' This has the same version text as an earlier row but is a separate row, and the company
        ' points at it.
        Dim company = AddVersion("2026.3.1.1", application)
        AddVersion("2026.4.1.1", application)
        AddVersion("2026.2.5.1")

        ' Starting from 2026.1.10.1, the check lists this application's versions above the
        ' client's one up to the company's, in ascending order. Both 2026.3.1.1 rows are included,
        ' while 2026.4.1.1 and App's 2026.2.5.1 are left out.
        Dim check = CompanyOn(company).CheckApplicationUpdate("2026.1.10.1")
        Assert.Equal(company.PK_ApplicationVersion, check.CurrentVersion.PK_ApplicationVersion)
        Assert.Equal({"2026.2.1.1", "2026.3.1.1", "2026.3.1.1"}, check.NewVersions.Select(Function(v) v.Version))
        ' Version text of three parts gives NewVersions of Nothing.
        Assert.Null(CompanyOn(company).CheckApplicationUpdate("2026.1.10").NewVersions)
    End Sub
End Class
