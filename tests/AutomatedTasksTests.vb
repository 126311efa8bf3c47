''' <summary>
''' Integration tests of AutomatedTasksController and the maintenance-window repository, run against
''' a PostgreSQL database shared by the whole class through its fixture. The constructor runs once
''' per test, so each test adds its own company "Acme" with a random billing identifier and builds
''' its tasks through NewTask for that company. This keeps per-company lookups, counts and searches
''' within the rows the test itself wrote, even though the database is shared. The tests check
''' next-run calculation, lookups, updates and deletes, the ready-to-execute filter, schedule
''' definitions, the logger and maintenance windows.
''' </summary>
Public Class AutomatedTasksTests
    Implements IClassFixture(Of PostgreSqlDatabase)

    Private ReadOnly Controller As AutomatedTasksController
    Private ReadOnly Company As CompanyDto
    Private ReadOnly Database As PostgreSqlDatabase

    Public Sub New(database As PostgreSqlDatabase)
        Me.Database = database
        Dim connection = database.Use()
        ' The "N" format gives 32 hex digits without hyphens, so each test's company has its own
        ' billing identifier within the shared database.
        Dim billing = Guid.NewGuid().ToString("N")
        Company = New ContextManagerController(connection, "master", CType(Nothing, CompanyDto)).AddCompany(New CompanyDto With {.Name = "Acme", .BillingIdentifier = billing, .AesHash = "h", .Active = True})
        Controller = New AutomatedTasksController(New ConnectionContext With {.ContextManagerConnection = connection})
    End Sub

    ''' <summary>
    ''' A daily 06:00 OFAC download task of the test's company.
    ''' </summary>
    Private Function NewTask(Optional nextRun As Date? = Nothing, Optional active As Boolean? = True) As AutomatedTaskPerCompanyDto
        ' SkipCalculateNextRunDate is set only when a date is given: a given date is kept, and an
        ' omitted one is left for the controller to compute. Active defaults to True, and callers
        ' can pass False or Nothing.
        Return New AutomatedTaskPerCompanyDto With {.FK_Company = Company.PK_Company, .FK_AutomatedTaskCatalog = AutomatedTaskTypeEnum.AutoOFACDownload,
            .FK_AutomatedTaskScheduleType = ScheduleTypeEnum.Daily, .ScheduleDefinitionXml = Controller.CreateBlankScheduleDefinition(ScheduleTypeEnum.Daily),
            .NextRunDate = nextRun, .SkipCalculateNextRunDate = nextRun.HasValue, .Active = active}
    End Function

    <Fact>
    Public Sub AddedDailyTaskRunsAtTheNextSixOClockAndIsFoundUpdatedAndDeleted()
        Dim now = Date.Now
        Dim added = Controller.AddAutomatedTaskPerCompany(NewTask())
        ' Today at 06:00 if that is still ahead of now, else tomorrow at 06:00. For example, 05:59
        ' gives today 06:00, while exactly 06:00 gives tomorrow, since the comparison is strict.
        Dim expected = If(now.Date.AddHours(6) > now, now.Date.AddHours(6), now.Date.AddDays(1).AddHours(6))
        Assert.Equal(expected, added.NextRunDate.Value)
        Assert.Equal("Daily at 06:00", added.ScheduleDescription)
        Assert.Equal("Auto OFAC Download", Controller.GetAutomatedTaskCatalogById(AutomatedTaskTypeEnum.AutoOFACDownload).TaskName)

        Dim found = Controller.GetAutomatedTaskPerCompanyById(added.PK_AutomatedTaskPerCompany)
        Assert.Equal("Acme", found.CompanyName)
        Assert.Equal("Auto OFAC Download", found.TaskName)
        Assert.NotNull(Controller.GetAutomatedTaskPerCompanyById(Company.BillingIdentifier, added.PK_AutomatedTaskPerCompany))
        ' An unknown billing identifier finds nothing, even though the key is right.
        Assert.Null(Controller.GetAutomatedTaskPerCompanyById("other", added.PK_AutomatedTaskPerCompany))
        Assert.Contains(Controller.GetAllAutomatedTasksPerCompany(), Function(t) t.PK_AutomatedTaskPerCompany = added.PK_AutomatedTaskPerCompany)
        ' Single holds because this company was created for this test alone.
        Assert.Single(Controller.GetAutomatedTasksPerCompanyByCompany(Company.PK_Company))
        Dim search As New FindExpression
        search.Conditions.Add(New Criterion With {.FieldName = "FK_Company", .Operator = CriterionOperator.Equal, .Value = Company.PK_Company})
        Assert.Single(Controller.SearchAutomatedTasksPerCompany(search))

        found.IsRunning = True
        Dim updated = Controller.UpdateAutomatedTaskPerCompany(found)
        Assert.Equal("Acme", updated.CompanyName)
        Assert.True(Controller.GetAutomatedTaskStatus(added.PK_AutomatedTaskPerCompany).IsRunning)
        ' No row has key -1, so the status is Nothing.
        Assert.Null(Controller.GetAutomatedTaskStatus(-1))

        Controller.DeleteAutomatedTaskPerCompany(found)
        Assert.Null(Controller.GetAutomatedTaskPerCompanyById(added.PK_AutomatedTaskPerCompany))
    End Sub

    <Fact>
    Public Sub SkipCalculateNextRunDateKeepsItAndStartInmediatelyReplacesIt()
        ' A fixed future date, kept as given because NewTask sets SkipCalculateNextRunDate.
        Dim given As New Date(2030, 1, 2, 3, 4, 0)
        Dim saved = Controller.SaveAutomatedTaskPerCompany(NewTask(given))
        Assert.True(saved.PK_AutomatedTaskPerCompany > 0)
        Assert.Equal(given, Controller.GetAutomatedTaskPerCompanyById(saved.PK_AutomatedTaskPerCompany).NextRunDate.Value)

        saved.StartInmediately = True
        Dim before = Date.Now
        Dim started = Controller.UpdateAutomatedTaskPerCompany(saved)
        ' Before is taken just ahead of the update, so a NextRunDate between it and the present
        ' shows that StartInmediately sets the run to the current time.
        Assert.InRange(started.NextRunDate.Value, before, Date.Now)
    End Sub

    <Fact>
    Public Sub ReadyToExecuteLeavesOutRunningInactiveAndNotYetDueTasks()
        ' Only the first task qualifies. The others are due a minute later, inactive, with Active
        ' Nothing, or already running.
        Dim due As New Date(2024, 3, 6, 9, 0, 0)
        Dim ready = Controller.AddAutomatedTaskPerCompany(NewTask(due))
        Controller.AddAutomatedTaskPerCompany(NewTask(due.AddMinutes(1)))
        Controller.AddAutomatedTaskPerCompany(NewTask(due, False))
        Controller.AddAutomatedTaskPerCompany(NewTask(due, Nothing))
        Dim running = NewTask(due)
        running.IsRunning = True
        Controller.AddAutomatedTaskPerCompany(running)

        Dim list = Controller.GetAutomatedTasksPerCompReadyToExecute(Company.PK_Company, due)
        Assert.Equal(ready.PK_AutomatedTaskPerCompany, Assert.Single(list).PK_AutomatedTaskPerCompany)
    End Sub

    <Fact>
    Public Sub ScheduleTypesGiveBlankDefinitionsTheFactoryReadsBack()
        ' Ids 1 to 4 match the kinds array in order, hence the index id - 1.
        Assert.Equal(4, Controller.GetAllAutomatedTaskScheduleTypes().Count)
        Dim kinds = {GetType(ScheduleDaily), GetType(ScheduleWeekly), GetType(ScheduleMonthly), GetType(ScheduleInterval)}
        For id = 1 To 4
            Dim type = Controller.GetAutomatedTaskScheduleTypeByID(id)
            Dim schedule = ScheduleFactory.CreateScheduleInstance(Controller.CreateBlankScheduleDefinition(id), type.ClassName, type.AssemblyName)
            Assert.IsType(kinds(id - 1), schedule)
            Assert.Equal(CType(id, ScheduleTypeEnum), schedule.ScheduleType)
        Next
        ' An id with no schedule type gives an empty definition.
        Assert.Equal("", Controller.CreateBlankScheduleDefinition(9))
    End Sub

    <Fact>
    Public Sub LoggerWritesRowsWithNamesThatAreReadBackAndDeleted()
        Dim task = Controller.AddAutomatedTaskPerCompany(NewTask())
        ' TaskID is set so that the four-argument Log overload writes under this task.
        Dim logger As New AutomatedTaskLogger(Controller.ConnectionContext) With {.TaskID = task.PK_AutomatedTaskPerCompany}
        Dim key = logger.Log(Date.Now, task.PK_AutomatedTaskPerCompany, EventLogEntryTypeEnum.Warning, "title", "message")
        Assert.True(logger.Log(Date.Now, EventLogEntryTypeEnum.Information, "second", "message") > key)
        ' An unknown task gives 0 and writes no row, which is why exactly two logs are read back
        ' below.
        Assert.Equal(0, logger.Log(Date.Now, -1, EventLogEntryTypeEnum.Error, "none", "message"))

        Dim logs = Controller.GetAutomatedTaskExecutionLogsByTaskPerComp(task.PK_AutomatedTaskPerCompany)
        Dim first = logs.Single(Function(l) l.PK_AutomatedTaskExecutionLog = key)
        Assert.Equal({"Acme", "Auto OFAC Download", "Warning", "title"}, {first.CompanyName, first.TaskName, first.EntryType, first.Title})
        Assert.Equal(2, logs.Count)
        Assert.Empty(Controller.GetAutomatedTaskExecutionLogsByTaskPerComp(-1))

        Controller.DeleteAutomatedTaskExecutionLogsByTaskPerComp(task.PK_AutomatedTaskPerCompany)
        Assert.Empty(Controller.GetAutomatedTaskExecutionLogsByTaskPerComp(task.PK_AutomatedTaskPerCompany))
    End Sub

    <Fact>
    Public Sub CurrentWindowIsTheLatestStartingOneAndUpcomingTheEarliestFuture()
        ' Now is cut to whole seconds, e.g. 10:15:30.724 becomes 10:15:30, so the comparisons
        ' below do not depend on fractions of a second surviving the database.
        Dim now = New Date((Date.Now.Ticks \ TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond)
        Using windows As New Repositories.AutomatedTaskMaintenanceWindowRepository(Database.ConnectionString)
            windows.Create(New AutomatedTaskMaintenanceWindowDto With {.StartingDateTime = now.AddHours(-2), .EndingDateTime = now.AddHours(2)})
            windows.Create(New AutomatedTaskMaintenanceWindowDto With {.StartingDateTime = now.AddHours(-1), .EndingDateTime = now.AddHours(1)})
            windows.Create(New AutomatedTaskMaintenanceWindowDto With {.StartingDateTime = now.AddHours(5), .EndingDateTime = now.AddHours(6)})
            windows.Create(New AutomatedTaskMaintenanceWindowDto With {.StartingDateTime = now.AddHours(3), .EndingDateTime = now.AddHours(4)})
            ' The creates are only queued until this point. Dispose clears the queue, so without
            ' SaveChanges nothing would be written.
            windows.SaveChanges()
        End Using
        ' The windows starting 2 h and 1 h ago both contain now, and the later-starting one, at -1
        ' h, is current. Of the future windows at +5 h and +3 h, the earliest is expected even
        ' though it was created last.
        Assert.Equal(now.AddHours(-1), Controller.GetCurrentMaintenanceWindow().StartingDateTime)
        Assert.Equal(now.AddHours(3), Controller.GetUpcomingMaintenanceWindow().StartingDateTime)
    End Sub
End Class
