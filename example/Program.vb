''' <summary>
''' What a service does with the library: it opens the Context Manager database, adds a company,
''' lists the companies and schedules a daily task for the new one.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 1 after printing usage when no company name is given, and 0 once the company and its
    ''' task have been written.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Usage: mono Example.exe <company name> [billing code]")
            Console.WriteLine("PostgreSQL is reached through CM_PG_HOST, CM_PG_PORT, CM_PG_USER, CM_PG_PASSWORD and CM_PG_DATABASE")
            Console.WriteLine("(defaults 127.0.0.1, 5432, cmtest, cmtest, contextmanager).")
            Return 1
        End If

        ' Each of the five parts comes from an environment variable and falls back to the default
        ' given beside it, so with none of them set the program reaches a local PostgreSQL
        ' database.
        Dim connectionString = String.Format("user id={0};password={1};host={2};port={3};database={4}",
            Setting("CM_PG_USER", "cmtest"), Setting("CM_PG_PASSWORD", "cmtest"), Setting("CM_PG_HOST", "127.0.0.1"),
            Setting("CM_PG_PORT", "5432"), Setting("CM_PG_DATABASE", "contextmanager"))
        ' The repositories read ConnectionBackend when they are constructed, so it is set before
        ' any controller below is made. Left unset, they would open SQL Server connections.
        ContextManagerConnectionContext.ConnectionContext.ConnectionBackend = BackendTypeEnum.PostgreSQL
        ContextManagerConnectionContext.ConnectionContext.ConnectionString = connectionString

        Dim contextManager As New ContextManagerController(connectionString, String.Empty, CType(Nothing, CompanyDto))
        ' The billing identifier falls back to the company name when no second argument is given.
        ' The returned company carries the generated PK_Company that the task below refers to.
        Dim company = contextManager.AddCompany(New CompanyDto With {.Name = args(0), .BillingIdentifier = If(args.Length > 1, args(1), args(0)), .Active = True})
        Console.WriteLine("Companies:")
        For Each item In contextManager.GetAllCompaniesCMWP()
            Console.WriteLine("  {0,4}  {1}", item.ID, item.Name)
        Next

        Dim tasks As New AutomatedTasksController(New ConnectionContext With {.ContextManagerConnection = connectionString})
        Dim task = tasks.AddAutomatedTaskPerCompany(New AutomatedTaskPerCompanyDto With {
            .FK_Company = company.PK_Company,
            .FK_AutomatedTaskCatalog = AutomatedTaskTypeEnum.AutoOFACDownload,
            .FK_AutomatedTaskScheduleType = ScheduleTypeEnum.Daily,
            .ScheduleDefinitionXml = tasks.CreateBlankScheduleDefinition(ScheduleTypeEnum.Daily),
            .Active = True})
        Console.WriteLine("Task {0} of {1}: {2}, next run {3:yyyy-MM-dd HH:mm}", task.PK_AutomatedTaskPerCompany, company.Name, task.ScheduleDescription, task.NextRunDate)
        Return 0
    End Function

    Private Function Setting(name As String, defaultValue As String) As String
        ' If falls back only on Nothing, so an unset variable gives the default, while a variable
        ' set to empty text stays empty.
        Return If(Environment.GetEnvironmentVariable(name), defaultValue)
    End Function

End Module
