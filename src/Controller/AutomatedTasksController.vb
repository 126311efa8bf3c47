' Gives callers one entry point to the automated-task data in the Context Manager database: the
' task catalog, per-company scheduled tasks, schedule types, execution logs and maintenance
' windows. Each method except CreateBlankScheduleDefinition opens its own repository on
' ConnectionContext.ContextManagerConnection inside a Using block. It runs its query or change,
' calls SaveChanges for writes, and disposes the repository before returning, so no repository
' outlives a call. The ConnectionContext given to the constructor is the only state shared between
' calls. Adding, saving or updating a per-company task first makes sure the matching catalog row
' exists, then builds a schedule object from the task's XML to fill its description and next run
' date before storing it. Due tasks are read back through GetAutomatedTasksPerCompReadyToExecute,
' which depends on the NextRunDate those writes store.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.Repositories
Imports SOLNEVAN.ContextManager.Services.BusinessEntities.AutomatedTasks

Namespace Controller
    ''' <summary>
    ''' Implements IAutomatedTasksController. The public methods without an Implements clause are
    ''' reachable only through the concrete class type: the billing-number overload of
    ''' GetAutomatedTaskPerCompanyById, GetAutomatedTasksPerCompReadyToExecute,
    ''' GetAutomatedTaskStatus and SaveAutomatedTaskPerCompany.
    ''' </summary>
    Public Class AutomatedTasksController
        Implements IAutomatedTasksController

        ''' <summary>
        ''' Holds the connections that every repository in this class is built on, though only
        ''' ContextManagerConnection is read here. It is read afresh on each call, so replacing it
        ''' between calls redirects the later calls.
        ''' </summary>
        Public Property ConnectionContext As ConnectionContext Implements IAutomatedTasksController.ConnectionContext

        ''' <summary>
        ''' The constructor stores the context without checking it. It must be non-Nothing before
        ''' any data method runs, because each one reads ContextManagerConnection from it first.
        ''' </summary>
        Public Sub New(connContext As ConnectionContext)
            ConnectionContext = connContext
        End Sub

        ''' <summary>
        ''' Gets a Automated Task Catalog object 
        ''' </summary>
        ''' <param name="nTaskId"></param>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function GetAutomatedTaskCatalogById(nTaskId As Long) As AutomatedTaskCatalogDto Implements IAutomatedTasksController.GetAutomatedTaskCatalogById
            ' Matches on the catalog primary key alone. A Nothing result means no catalog row has
            ' that key, the same way ValidateAutomatedTaskCatalog reads a missing row.
            Try
                ' The Return inside the Using block still disposes the repository before control
                ' leaves the method, so the dto is produced while the repository is open.
                Using oRepository As New AutomatedTaskCatalogRepository(ConnectionContext.ContextManagerConnection)
                    Return oRepository.FindSingle(Function(x As AutomatedTaskCatalog) x.PK_AutomatedTaskCatalog = nTaskId)
                End Using
            Catch ex As Exception
                ' The Catch only rethrows, so any repository or database exception reaches the
                ' caller unchanged in type. Most methods below follow the same pattern.
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Gets all Automated Task Catalogs
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function GetAllAutomatedTaskCatalogs() As List(Of AutomatedTaskCatalogDto) Implements IAutomatedTasksController.GetAllAutomatedTaskCatalogs
            Try
                Using oRepository As New AutomatedTaskCatalogRepository(ConnectionContext.ContextManagerConnection)
                    Return oRepository.Find(Nothing)
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Search Automated Task Catalogs
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function SearchAutomatedTaskCatalogs(expr As FindExpression) As List(Of AutomatedTaskCatalogDto) Implements IAutomatedTasksController.SearchAutomatedTaskCatalogs
            Try
                Using oRepository As New AutomatedTaskCatalogRepository(ConnectionContext.ContextManagerConnection)
                    ' The FindExpression is passed through unchanged. How it becomes a query is
                    ' decided entirely by the repository's SearchAutomatedTaskCatalog.
                    Return oRepository.SearchAutomatedTaskCatalog(expr)
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds a new Automated Task Catalog to the database.
        ''' </summary>
        ''' <param name="task"></param>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function AddAutomatedTaskCatalog(task As AutomatedTaskCatalogDto) As AutomatedTaskCatalogDto Implements IAutomatedTasksController.AddAutomatedTaskCatalog
            Dim oEntity As AutomatedTaskCatalog = Nothing

            Try
                Using oRepository As New AutomatedTaskCatalogRepository(ConnectionContext.ContextManagerConnection)
                    ' SaveChanges is called after Create on the same repository. The dto is then
                    ' rebuilt from the entity Create returned, so the caller gets back a dto made
                    ' from the stored entity rather than its own input object.
                    oEntity = oRepository.Create(task)
                    oRepository.SaveChanges()

                    task = AutomatedTaskCatalogRepository.GetDto(oEntity)
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return task
        End Function

        ''' <summary>
        ''' Updates an Automated Task Catalog in the database.
        ''' </summary>
        ''' <param name="task"></param>
        ''' <remarks>This method connects to the Context Manage database.</remarks>
        Public Sub UpdateAutomatedTaskCatalog(task As AutomatedTaskCatalogDto) Implements IAutomatedTasksController.UpdateAutomatedTaskCatalog
            Try
                Using oRepository As New AutomatedTaskCatalogRepository(ConnectionContext.ContextManagerConnection)
                    ' The dto is handed to Update, and the change is persisted by SaveChanges in
                    ' the same repository. Nothing is returned, so callers keep only their own
                    ' copy.
                    oRepository.Update(task)
                    oRepository.SaveChanges()
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Deletes a Automated Task Catalog from the database
        ''' </summary>
        ''' <param name="task"></param>
        ''' <remarks>This method connects to the Context Manage database.</remarks>
        Public Sub DeleteAutomatedTaskCatalog(task As AutomatedTaskCatalogDto) Implements IAutomatedTasksController.DeleteAutomatedTaskCatalog
            Try
                Using oRepository As New AutomatedTaskCatalogRepository(ConnectionContext.ContextManagerConnection)
                    ' Deletes the catalog row matching the dto passed in. SaveChanges on the same
                    ' repository is what makes the delete take effect.
                    oRepository.Delete(task)
                    oRepository.SaveChanges()
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Gets a Automated Task per Company aka the Task Scheduler
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function GetAutomatedTaskPerCompanyById(billingNumber As String, nTaskPerCompanyId As Long) As AutomatedTaskPerCompanyDto
            Try
                Using oRepository As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)
                    ' Both the company's BillingIdentifier and the task key must match. A valid
                    ' task id given with another company's billing number therefore finds nothing.
                    ' Unlike the overload below, this one is not part of the interface.
                    Return oRepository.FindSingleWithExtendedDto(Function(x As AutomatedTaskPerCompany) x.Company.BillingIdentifier = billingNumber AndAlso x.PK_AutomatedTaskPerCompany = nTaskPerCompanyId)
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Gets a Automated Task Per Company aka the Task Scheduler
        ''' </summary>
        ''' <param name="nTaskPerCompanyId"></param>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function GetAutomatedTaskPerCompanyById(nTaskPerCompanyId As Long) As AutomatedTaskPerCompanyDto Implements IAutomatedTasksController.GetAutomatedTaskPerCompanyById
            Try
                Using oRepository As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)
                    ' Looks up by task key alone, with no company check. It uses the same
                    ' extended-dto query as the billing-number overload above.
                    Return oRepository.FindSingleWithExtendedDto(Function(x As AutomatedTaskPerCompany) x.PK_AutomatedTaskPerCompany = nTaskPerCompanyId)
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Gets the active tasks per a company where the task is about TO executed (Whose "Next Run Date" is <= current date)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function GetAutomatedTasksPerCompReadyToExecute(pCompanyID As Long, pCurrentDate As DateTime) As List(Of AutomatedTaskPerCompanyDto)
            Dim lstTasks As New List(Of AutomatedTaskPerCompanyDto)
            Dim lstDtos As New List(Of AutomatedTaskPerCompanyDto)

            Try
                Using oRepository As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)
                    ' Filtering is split in two steps. The company, IsRunning False and Active set
                    ' to True go into the repository query. An Active value of Nothing excludes
                    ' the task just as False does, because HasValue is required.
                    lstTasks = oRepository.FindWithExtendedDto(Function(x As AutomatedTaskPerCompany) x.FK_Company = pCompanyID AndAlso x.IsRunning = False AndAlso x.Active.HasValue AndAlso x.Active.Value = True)
                    ' The NextRunDate test runs in memory on the returned dtos. A task is due when
                    ' NextRunDate is set and not later than pCurrentDate. With pCurrentDate 09:00,
                    ' tasks due at 08:30 or exactly 09:00 are kept and one due at 09:05 is not. A
                    ' task whose NextRunDate is Nothing is never returned here.
                    lstDtos = lstTasks.Where(Function(t) t.NextRunDate IsNot Nothing AndAlso pCurrentDate >= t.NextRunDate.Value).ToList()
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return lstDtos

        End Function

        ''' <summary>
        ''' Gets the current status of a task per company
        ''' </summary>
        ''' <param name="pTaskId"></param>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function GetAutomatedTaskStatus(pTaskId As Long) As AutomatedTaskPerCompanyStatus
            Dim status As AutomatedTaskPerCompanyStatus = Nothing

            Try
                Using oRepository As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)
                    ' The status comes from the repository's GetAutomatedTaskStatus for the given
                    ' per-company task key. This method adds only the repository's lifetime around
                    ' that call.
                    status = oRepository.GetAutomatedTaskStatus(pTaskId)
                End Using
            Catch ex As Exception
                Throw
            End Try

            Return status
        End Function

        ''' <summary>
        ''' Gets all Automated Tasks per Company (Task Scheduler)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function GetAllAutomatedTasksPerCompany() As List(Of AutomatedTaskPerCompanyDto) Implements IAutomatedTasksController.GetAllAutomatedTasksPerCompany
            Dim oList As New List(Of AutomatedTaskPerCompanyDto)

            Try
                Using oRepository As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)
                    ' Uses the same extended-dto query as the by-company and by-id lookups, so
                    ' every per-company read here returns dtos of the same shape.
                    oList = oRepository.FindWithExtendedDto(Nothing)
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return oList

        End Function

        ''' <summary>
        ''' Gets all Automated Tasks for a speficit company
        ''' </summary>
        ''' <param name="nCompanyID">Database ID of a Company</param>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function GetAutomatedTasksPerCompanyByCompany(nCompanyID As Long) As List(Of AutomatedTaskPerCompanyDto) Implements IAutomatedTasksController.GetAutomatedTasksPerCompanyByCompany
            Dim lstDto As New List(Of AutomatedTaskPerCompanyDto)

            Try
                Using oRepository As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)
                    ' Returns the company's tasks regardless of Active or IsRunning, unlike
                    ' GetAutomatedTasksPerCompReadyToExecute, which narrows by both.
                    lstDto = oRepository.FindWithExtendedDto(Function(t As AutomatedTaskPerCompany) t.FK_Company = nCompanyID)
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return lstDto
        End Function

        ''' <summary>
        ''' Search Task Scheduler
        ''' </summary>
        ''' <param name="expr"></param>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function SearchAutomatedTasksPerCompany(expr As FindExpression) As List(Of AutomatedTaskPerCompanyDto) Implements IAutomatedTasksController.SearchAutomatedTasksPerCompany
            Dim lstDto As New List(Of AutomatedTaskPerCompanyDto)

            Try
                Using oRepository As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)
                    ' The FindExpression is passed unchanged to the repository's
                    ' SearchAutomatedTaskPerCompany, which decides how it is applied.
                    lstDto = oRepository.SearchAutomatedTaskPerCompany(expr)
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return lstDto

        End Function

        ''' <summary>
        ''' Deletes a Task From The Task Scheduler
        ''' </summary>
        ''' <param name="task"></param>
        ''' <remarks>This method connects to the Context Manage database.</remarks>
        Public Sub DeleteAutomatedTaskPerCompany(task As AutomatedTaskPerCompanyDto) Implements IAutomatedTasksController.DeleteAutomatedTaskPerCompany
            Try
                Using oRepository As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)
                    ' Execution logs have their own delete method,
                    ' DeleteAutomatedTaskExecutionLogsByTaskPerComp, and this method does not call
                    ' it.
                    oRepository.Delete(task)
                    oRepository.SaveChanges()
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Validates the Catalog Of Automated Tasks, in case the automated task doesn't exist, it will add it.
        ''' </summary>
        ''' <remarks></remarks>
        Private Function ValidateAutomatedTaskCatalog(TaskType As AutomatedTaskTypeEnum) As Long
            ' Ensures a catalog row exists whose key equals the numeric value of TaskType, and
            ' returns that key. An existing row is reused as it is; a missing one is created with
            ' names chosen by TaskType in the Select Case below.
            Dim oTaskCatalogDto As AutomatedTaskCatalogDto = Nothing
            Dim oTaskCatalogEnt As AutomatedTaskCatalog = Nothing
            Dim oTaskCatalogID As Long = 0

            Try
                Using oRepository As New AutomatedTaskCatalogRepository(ConnectionContext.ContextManagerConnection)
                    ' The enum value is compared directly with the primary key, so catalog keys
                    ' are tied to AutomatedTaskTypeEnum values.
                    oTaskCatalogDto = oRepository.FindSingle(Function(x As AutomatedTaskCatalog) x.PK_AutomatedTaskCatalog = TaskType)

                    If oTaskCatalogDto Is Nothing Then
                        oTaskCatalogDto = New AutomatedTaskCatalogDto()

                        ' The key is assigned explicitly, which keeps the new row's key equal to
                        ' the enum value used in the lookup above. A later call with the same
                        ' TaskType then finds this row instead of creating another.
                        oTaskCatalogDto.PK_AutomatedTaskCatalog = TaskType

                        ' Each listed case sets TaskName, ClassName and SettingClassName.
                        ' AutoProcessLoanItems and AutoCalculateNext_PayDates set SettingClassName
                        ' to Nothing.
                        Select Case TaskType
                            Case AutomatedTaskTypeEnum.AutoOSFIDownload
                                oTaskCatalogDto.TaskName = "Auto OSFI Download"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoOSFIDownloadTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoOSFIDownloadTaskSetting"
                            Case AutomatedTaskTypeEnum.AutoOFACDownload
                                oTaskCatalogDto.TaskName = "Auto OFAC Download"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoOFACDownloadTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoOFACDownloadTaskSetting"
                            Case AutomatedTaskTypeEnum.AutoUnitedNationsDwnld
                                oTaskCatalogDto.TaskName = "Auto United Nations Download"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoUnitedNationsDownloadTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoUnitedNationsDownloadTaskSetting"
                            Case AutomatedTaskTypeEnum.AutoCanConsolidatedSanctionsListDwnld
                                oTaskCatalogDto.TaskName = "Auto Consolidated Canadian Sanctions List Download"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoCanConsolidatedSactionsListDownloadTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoCanConsolidatedSactionsListDownloadTaskSetting"
                            Case AutomatedTaskTypeEnum.AutoProcessLoanItems
                                oTaskCatalogDto.TaskName = "Process Loan Items"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoProcessLoanItemsTask"
                                oTaskCatalogDto.SettingClassName = Nothing
                            Case AutomatedTaskTypeEnum.AutoCalculateNext_PayDates
                                oTaskCatalogDto.TaskName = "Calculate Next Pay Dates"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutomatedCalculateNextPayDatesTask"
                                oTaskCatalogDto.SettingClassName = Nothing
                            Case AutomatedTaskTypeEnum.AutoDepositBag
                                oTaskCatalogDto.TaskName = "AutoDepositBag"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoDepositBagTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoDepositBagTaskSetting"
                            Case AutomatedTaskTypeEnum.AutoDownloadNoMSG
                                oTaskCatalogDto.TaskName = "Auto Notification Messages Download"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoDownloadNotificationMessageTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoDownloadNotificationMessageTaskSetting"
                            Case AutomatedTaskTypeEnum.AutoDepositDwnldConfirmFls
                                oTaskCatalogDto.TaskName = "Auto Deposit Download Confirmation Files"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoDepositDownloadConfirmationFilesTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoDepositDownloadConfirmationFileTaskSetting"
                            Case AutomatedTaskTypeEnum.AutoDepositDwnldReturnFls
                                oTaskCatalogDto.TaskName = "Auto Deposit Download Return Files"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoDepositDownloadReturnFilesTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoDepositDownloadReturnFileTaskSetting"
                            Case AutomatedTaskTypeEnum.AutoDownloadUnitellerNoti
                                oTaskCatalogDto.TaskName = "Auto Download Uniteller Notifications"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoUnitellerNotificationsTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoUnitellerNotificationsTaskSetting"
                            Case AutomatedTaskTypeEnum.AutoUploadAcntngFileComp
                                oTaskCatalogDto.TaskName = "Auto Upload Company Accounting File"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoUploadAccountingBalanceFileTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoUploadAccountingBalanceFileTaskSetting"
                            Case AutomatedTaskTypeEnum.AutoDownloadAgentsBranch
                                oTaskCatalogDto.TaskName = "Auto Download Branches For Uniteller Agents"
                                oTaskCatalogDto.ClassName = "AutomatedTasks.AutoDownloadBranchesForUnitellerAgentsTask"
                                oTaskCatalogDto.SettingClassName = "AutomatedTasks.AutoDownloadBranchesForUnitellerAgentsTaskSetting"
                            ' APTUNoOperation, AutoLoanToDeposit and CMS910File have empty case
                            ' bodies. Like any TaskType not listed, they leave TaskName, ClassName
                            ' and SettingClassName at the new dto's defaults, and the row is still
                            ' created below.
                            Case AutomatedTaskTypeEnum.APTUNoOperation, AutomatedTaskTypeEnum.AutoLoanToDeposit
                            Case AutomatedTaskTypeEnum.CMS910File
                        End Select

                        ' Every created row gets the same assembly pair, a CreatedDate of now and
                        ' Active True, whichever case ran above.
                        oTaskCatalogDto.AssemblyName = "SOLNEVAN.Services.BusinessLogic"
                        oTaskCatalogDto.SettingAssemblyName = "SOLNEVAN.Services.BusinessEntities"
                        oTaskCatalogDto.CreatedDate = Date.Now
                        oTaskCatalogDto.Active = True
                        ' Create and SaveChanges run on the same repository that did the lookup.
                        ' The returned key is then read from the entity that Create produced.
                        oTaskCatalogEnt = oRepository.Create(oTaskCatalogDto)
                        oRepository.SaveChanges()
                        oTaskCatalogID = oTaskCatalogEnt.PK_AutomatedTaskCatalog
                    Else
                        ' An existing row is neither updated nor reactivated, even when its names
                        ' or Active flag differ from what the Select Case would set.
                        oTaskCatalogID = oTaskCatalogDto.PK_AutomatedTaskCatalog
                    End If
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return oTaskCatalogID
        End Function

        ''' <summary>
        ''' Adds a new Automated Task Per Company to the database. This is the Task Schedule!
        ''' </summary>
        ''' <param name="task"></param>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function AddAutomatedTaskPerCompany(task As AutomatedTaskPerCompanyDto) As AutomatedTaskPerCompanyDto Implements IAutomatedTasksController.AddAutomatedTaskPerCompany
            Dim oEntity As AutomatedTaskPerCompany = Nothing
            Dim oTaskScheduleType As AutomatedTaskScheduleTypeDto = Nothing
            Dim schInst As ScheduleBase = Nothing

            Try

                ' Runs first and uses its own repository. The catalog row is therefore saved even
                ' if the schedule lookup or the task insert below fails.
                ValidateAutomatedTaskCatalog(task.FK_AutomatedTaskCatalog)

                Using oRepository As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)

                    ' The schedule type row supplies ClassName and AssemblyName, which
                    ' ScheduleFactory combines with the task's ScheduleDefinitionXml to build the
                    ' ScheduleBase. If FindSingle returns Nothing, reading ClassName throws before
                    ' anything is inserted.
                    Using oRepositoryScheduleType As New AutomatedTaskScheduleTypeRepository(ConnectionContext.ContextManagerConnection)
                        oTaskScheduleType = oRepositoryScheduleType.FindSingle(Function(x As AutomatedTaskScheduleType) x.PK_AutomatedTaskScheduleType = task.FK_AutomatedTaskScheduleType)
                        schInst = ScheduleFactory.CreateScheduleInstance(task.ScheduleDefinitionXml, oTaskScheduleType.ClassName, oTaskScheduleType.AssemblyName)

                        ' The stored ScheduleDescription always comes from the schedule object,
                        ' overwriting any text the caller set on the dto.
                        task.ScheduleDescription = schInst.GetScheduleDescription()

                        ' StartInmediately forces NextRunDate to now. Otherwise the date is
                        ' computed when the caller left it Nothing, or when
                        ' SkipCalculateNextRunDate is False and the schedule says it can
                        ' calculate. A task with NextRunDate Nothing and SkipCalculateNextRunDate
                        ' True still gets a computed date; one with an explicit date and
                        ' SkipCalculateNextRunDate True keeps that date.
                        If task.StartInmediately Then
                            task.NextRunDate = DateTime.Now
                        Else
                            'set next run if it was not explicitly set
                            If task.NextRunDate Is Nothing OrElse (Not task.SkipCalculateNextRunDate AndAlso schInst.CanCalculateNextRunDate(task)) Then
                                ' DateTime.Now is read twice here, so the two arguments can differ
                                ' by the time between the reads. Save and Update pass one captured
                                ' value for both instead.
                                task.NextRunDate = schInst.GetNextOccurrence(DateTime.Now, DateTime.Now)
                            End If
                        End If

                        ' The task is inserted only after its description and next run date are
                        ' filled. The dto returned is rebuilt from the saved entity with GetDto.
                        oEntity = oRepository.Create(task)
                        oRepository.SaveChanges()

                        task = AutomatedTaskPerCompanyRepository.GetDto(oEntity)
                    End Using
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return task
        End Function

        ''' <summary>
        ''' Saves a new automated task per company in the database. This is the Task Schedule!
        ''' </summary>
        ''' <param name="nTaskPerCompany"></param>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function SaveAutomatedTaskPerCompany(nTaskPerCompany As AutomatedTaskPerCompanyDto) As AutomatedTaskPerCompanyDto
            ' Saves an existing per-company task through Update rather than Create, with the same
            ' steps as UpdateAutomatedTaskPerCompany. It also runs ValidateAutomatedTaskCatalog
            ' first, so the catalog row is saved even if the update fails.
            Dim oTaskScheduleType As AutomatedTaskScheduleTypeDto = Nothing
            Dim schInst As ScheduleBase = Nothing
            Dim oReturn As AutomatedTaskPerCompanyDto = Nothing
            Dim oEnt As AutomatedTaskPerCompany = Nothing
            ' Captured once before use, so both arguments to GetNextOccurrence receive the same
            ' instant.
            Dim originalStart As DateTime = DateTime.Now

            Try
                ValidateAutomatedTaskCatalog(nTaskPerCompany.FK_AutomatedTaskCatalog)

                Using repo As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)

                    Using oRepositorySchedule As New AutomatedTaskScheduleTypeRepository(ConnectionContext.ContextManagerConnection)
                        oTaskScheduleType = oRepositorySchedule.FindSingle(Function(x As AutomatedTaskScheduleType) x.PK_AutomatedTaskScheduleType = nTaskPerCompany.FK_AutomatedTaskScheduleType)
                        schInst = ScheduleFactory.CreateScheduleInstance(nTaskPerCompany.ScheduleDefinitionXml, oTaskScheduleType.ClassName, oTaskScheduleType.AssemblyName)

                        nTaskPerCompany.ScheduleDescription = schInst.GetScheduleDescription()

                        ' Unlike AddAutomatedTaskPerCompany, a Nothing NextRunDate is not by
                        ' itself a reason to compute one. If SkipCalculateNextRunDate is True or
                        ' CanCalculateNextRunDate is False, the incoming value passes through
                        ' unchanged. A task left with Nothing is never returned by
                        ' GetAutomatedTasksPerCompReadyToExecute.
                        If nTaskPerCompany.StartInmediately Then
                            nTaskPerCompany.NextRunDate = DateTime.Now
                        Else
                            'set next run if it was not explicitly set
                            If Not nTaskPerCompany.SkipCalculateNextRunDate AndAlso schInst.CanCalculateNextRunDate(nTaskPerCompany) Then
                                originalStart = DateTime.Now
                                nTaskPerCompany.NextRunDate = schInst.GetNextOccurrence(originalStart, originalStart)
                            End If
                        End If

                        ' Update returns the entity, which is converted with GetCustomDto after
                        ' SaveChanges. AddAutomatedTaskPerCompany uses GetDto instead, so the
                        ' returned dtos are built by different converters.
                        oEnt = repo.Update(nTaskPerCompany)
                        repo.SaveChanges()
                        oReturn = AutomatedTaskPerCompanyRepository.GetCustomDto(oEnt)

                    End Using

                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return oReturn

        End Function

        ''' <summary>
        ''' Update an Automated Task Per Company in the database. This is the Task Schedule!
        ''' </summary>
        ''' <param name="nTaskPerCompany"></param>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function UpdateAutomatedTaskPerCompany(nTaskPerCompany As AutomatedTaskPerCompanyDto) As AutomatedTaskPerCompanyDto Implements IAutomatedTasksController.UpdateAutomatedTaskPerCompany
            ' Same body as SaveAutomatedTaskPerCompany but exposed through
            ' IAutomatedTasksController. A change to the next-run rules in one should be mirrored
            ' in the other to keep their behavior identical.
            Dim oTaskScheduleType As AutomatedTaskScheduleTypeDto = Nothing
            Dim schInst As ScheduleBase = Nothing
            Dim oReturn As AutomatedTaskPerCompanyDto = Nothing
            Dim oEnt As AutomatedTaskPerCompany = Nothing
            Dim originalStart As DateTime = DateTime.Now

            Try

                ValidateAutomatedTaskCatalog(nTaskPerCompany.FK_AutomatedTaskCatalog)

                Using repo As New AutomatedTaskPerCompanyRepository(ConnectionContext.ContextManagerConnection)

                    Using oRepositorySchedule As New AutomatedTaskScheduleTypeRepository(ConnectionContext.ContextManagerConnection)
                        oTaskScheduleType = oRepositorySchedule.FindSingle(Function(x As AutomatedTaskScheduleType) x.PK_AutomatedTaskScheduleType = nTaskPerCompany.FK_AutomatedTaskScheduleType)
                        ' If the schedule type lookup finds nothing, reading ClassName throws
                        ' before Update runs. The catalog check above has already been saved by
                        ' then.
                        schInst = ScheduleFactory.CreateScheduleInstance(nTaskPerCompany.ScheduleDefinitionXml, oTaskScheduleType.ClassName, oTaskScheduleType.AssemblyName)

                        nTaskPerCompany.ScheduleDescription = schInst.GetScheduleDescription()

                        ' StartInmediately forces now. Otherwise the date is recomputed from one
                        ' captured instant only when SkipCalculateNextRunDate is False and
                        ' CanCalculateNextRunDate agrees; in every other case the incoming
                        ' NextRunDate is kept.
                        If nTaskPerCompany.StartInmediately Then
                            nTaskPerCompany.NextRunDate = DateTime.Now
                        Else
                            'set next run if it was not explicitly set
                            If Not nTaskPerCompany.SkipCalculateNextRunDate AndAlso schInst.CanCalculateNextRunDate(nTaskPerCompany) Then
                                originalStart = DateTime.Now
                                nTaskPerCompany.NextRunDate = schInst.GetNextOccurrence(originalStart, originalStart)
                            End If
                        End If

                        ' Update and SaveChanges run after the description and next run date are
                        ' set, so the stored row carries the values computed above.
                        oEnt = repo.Update(nTaskPerCompany)
                        repo.SaveChanges()
                        oReturn = AutomatedTaskPerCompanyRepository.GetCustomDto(oEnt)

                    End Using

                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return oReturn

        End Function

        ''' <summary>
        ''' Gets all Automated Task Schedule Types to be executed for every task per company in the task scheduler
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function GetAllAutomatedTaskScheduleTypes() As List(Of AutomatedTaskScheduleTypeDto) Implements IAutomatedTasksController.GetAllAutomatedTaskScheduleTypes
            Dim lstDto As New List(Of AutomatedTaskScheduleTypeDto)

            Try
                Using oRepository As New AutomatedTaskScheduleTypeRepository(ConnectionContext.ContextManagerConnection)
                    lstDto = oRepository.Find(Nothing)
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return lstDto

        End Function

        ''' <summary>
        ''' Gets an Automated Task Schedule Type to be executed for every task per company in the task scheduler
        ''' </summary>
        ''' <param name="nTaskScheduleTypeID"></param>
        ''' <returns></returns>
        ''' <remarks>This method connects to the Context Manager database.</remarks>
        Public Function GetAutomatedTaskScheduleTypeByID(nTaskScheduleTypeID As Long) As AutomatedTaskScheduleTypeDto Implements IAutomatedTasksController.GetAutomatedTaskScheduleTypeByID
            Dim schTask As AutomatedTaskScheduleTypeDto = Nothing

            Try
                Using oRepository As New AutomatedTaskScheduleTypeRepository(ConnectionContext.ContextManagerConnection)
                    ' Returns the schedule type row whose ClassName and AssemblyName
                    ' ScheduleFactory uses when the per-company writes build a task's schedule
                    ' object.
                    schTask = oRepository.FindSingle(Function(s As AutomatedTaskScheduleType) s.PK_AutomatedTaskScheduleType = nTaskScheduleTypeID)
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return schTask

        End Function

        ''' <summary>
        ''' Creates a blank schedule instance serialized to be used to create a new automated task and it has to be saved in the database.
        ''' </summary>
        ''' <param name="pTaskScheduleTypeID">Task Schedule Type ID</param>
        ''' <returns></returns>
        ''' <remarks>This method does NOT connect to the Context Manager database.</remarks>
        Public Function CreateBlankScheduleDefinition(pTaskScheduleTypeID As Long) As String Implements IAutomatedTasksController.CreateBlankScheduleDefinition
            ' Builds the blank definition from the schedule type id alone, inside ScheduleFactory,
            ' without opening any repository here. The returned string is not stored by this
            ' method.
            Return ScheduleFactory.CreateSerializedBlankScheduleInstance(pTaskScheduleTypeID)
        End Function

        ''' <summary>
        ''' Returns the execution log rows linked to one per-company task through
        ''' FK_AutomatedTaskPerCompany, in the order the repository gives them.
        ''' </summary>
        Public Function GetAutomatedTaskExecutionLogsByTaskPerComp(pPKTaskPerCompany As Long) As List(Of AutomatedTaskExecutionLogDto) Implements IAutomatedTasksController.GetAutomatedTaskExecutionLogsByTaskPerComp
            Dim oList As New List(Of AutomatedTaskExecutionLogDto)

            Try
                Using oRepository As New AutomatedTaskExecutionLogRepository(ConnectionContext.ContextManagerConnection)
                    oList = oRepository.Find(Function(x As AutomatedTaskExecutionLog) x.FK_AutomatedTaskPerCompany = pPKTaskPerCompany)
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return oList
        End Function

        ''' <summary>
        ''' Loads the task's logs first, then deletes them one at a time with the same repository.
        ''' </summary>
        Public Sub DeleteAutomatedTaskExecutionLogsByTaskPerComp(pPKTaskPerCompany As Long) Implements IAutomatedTasksController.DeleteAutomatedTaskExecutionLogsByTaskPerComp
            Dim oList As New List(Of AutomatedTaskExecutionLogDto)

            Try
                Using oRepository As New AutomatedTaskExecutionLogRepository(ConnectionContext.ContextManagerConnection)
                    oList = oRepository.Find(Function(x As AutomatedTaskExecutionLog) x.FK_AutomatedTaskPerCompany = pPKTaskPerCompany)
                    ' SaveChanges runs after each Delete. If one fails, the logs handled before it
                    ' have already gone through SaveChanges and the rest remain. When no logs
                    ' exist, the loop body never runs and nothing is saved.
                    For Each objDto In oList
                        oRepository.Delete(objDto)
                        oRepository.SaveChanges()
                    Next
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Picks the maintenance window that starts soonest after now. The start must be strictly
        ''' later than now, so a window already under way is excluded. With windows starting at
        ''' 10:00 and 14:00 and now 09:00, the 10:00 window is returned. Nothing is returned when no
        ''' future window exists.
        ''' </summary>
        Public Function GetUpcomingMaintenanceWindow() As AutomatedTaskMaintenanceWindowDto Implements IAutomatedTasksController.GetUpcomingMaintenanceWindow
            Dim dtoQuery As AutomatedTaskMaintenanceWindowDto = Nothing
            ' Now is captured once, so every row is compared against the same instant.
            Dim currentDate As Date = DateTime.Now
            Try
                Using oRepository As New AutomatedTaskMaintenanceWindowRepository(ConnectionContext.ContextManagerConnection)
                    ' The repository filter picks future windows. Sorting by StartingDateTime
                    ' ascending then happens in memory on the dtos after ToList, and
                    ' FirstOrDefault takes the earliest.
                    Dim list = oRepository.Find(Function(x As AutomatedTaskMaintenanceWindow) x.StartingDateTime > currentDate).ToList().OrderBy(Function(x As AutomatedTaskMaintenanceWindowDto) x.StartingDateTime)
                    If list IsNot Nothing Then dtoQuery = list.FirstOrDefault()

                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return dtoQuery
        End Function

        ''' <summary>
        ''' Returns the window in effect now, counting both ends as inside. When windows overlap,
        ''' the descending sort on StartingDateTime picks the one that began most recently. For
        ''' windows 08:00–12:00 and 09:00–11:00 checked at 10:00, the 09:00 window is returned. A
        ''' window ending exactly now still counts.
        ''' </summary>
        Public Function GetCurrentMaintenanceWindow() As AutomatedTaskMaintenanceWindowDto Implements IAutomatedTasksController.GetCurrentMaintenanceWindow
            Dim dtoQuery As AutomatedTaskMaintenanceWindowDto = Nothing
            ' Captured once, so the start and end comparisons for every row use the same instant.
            Dim currentDate As Date = DateTime.Now
            Try
                Using oRepository As New AutomatedTaskMaintenanceWindowRepository(ConnectionContext.ContextManagerConnection)
                    Dim list = oRepository.Find(Function(x As AutomatedTaskMaintenanceWindow) currentDate >= x.StartingDateTime And currentDate <= x.EndingDateTime).ToList().OrderByDescending(Function(x As AutomatedTaskMaintenanceWindowDto) x.StartingDateTime)
                    If list IsNot Nothing Then dtoQuery = list.FirstOrDefault()
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return dtoQuery
        End Function

    End Class

End Namespace
