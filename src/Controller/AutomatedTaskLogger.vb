' Records execution-log entries for automated tasks that run per company. Log resolves a
' task-per-company row to its company and catalog task, then copies their names into a log DTO. It
' adds the caller's date, entry type, title and message, plus the service and machine names, and
' saves the entry through a repository, returning the new key. Every repository is opened on
' ConnectionCtx.ContextManagerConnection, so ConnectionCtx must be set, through the constructor or
' the property, before Log is called. Any failure is swallowed and reported as a return value of
' 0.
Imports System.Security.Principal
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.BusinessEntities.AutomatedTasks
Imports SOLNEVAN.ContextManager.Services.Repositories
Imports SOLNEVAN.ContextManager.Services.DataAccess

Namespace Controller

    Partial Public Class AutomatedTaskLogger
        Implements IAutomatedTaskLogger, IDisposable

        ''' <summary>
        ''' Its used for Save the Log of Automated Tasks
        ''' </summary>
        Sub New()
        End Sub

        ''' <summary>
        ''' Supplies the connection context on which Log opens all four of its repositories.
        ''' </summary>
        Sub New(ByVal pConnCtx As ConnectionContext)
            ConnectionCtx = pConnCtx
        End Sub

        Public Property TaskID As Long Implements IAutomatedTaskLogger.TaskID
        Public Property ConnectionCtx As ConnectionContext Implements IAutomatedTaskLogger.ConnectionCtx

        ''' <summary>
        ''' Insert a Automated Task Log Entry
        ''' </summary>
        ''' <param name="pDate"></param>
        ''' <param name="pTaskPerCompanyID"></param>
        ''' <param name="pEntryType"></param>
        ''' <param name="pTitle"></param>
        ''' <param name="pMessage"></param>
        ''' <returns></returns>
        Public Function Log(pDate As Date, ByVal pTaskPerCompanyID As Int64, ByVal pEntryType As EventLogEntryTypeEnum, pTitle As String, pMessage As String) As Int64 Implements IAutomatedTaskLogger.Log
            Dim taskLog As New AutomatedTaskExecutionLogDto
            Dim idCompany As Int64 = 0
            Dim idAutomatedTask As Int64 = 0
            Dim compName As String = String.Empty
            Dim taskName As String = String.Empty
            ' Stays 0 until the entry has been saved. A missing task-per-company row, or any
            ' exception, therefore returns 0.
            Dim pk_taskLog As Int64 = 0

            Try
                'Busca la Compañia de la Tarea Automatica
                Dim objTaskPerCompany As AutomatedTaskPerCompanyDto
                Using repoTaskPerCompany = New AutomatedTaskPerCompanyRepository(ConnectionCtx.ContextManagerConnection)
                    objTaskPerCompany = repoTaskPerCompany.FindSingle(Function(x) x.PK_AutomatedTaskPerCompany = pTaskPerCompanyID)
                    ' An unknown pTaskPerCompanyID ends the call here with 0, and nothing is
                    ' written.
                    If objTaskPerCompany Is Nothing Then
                        Return pk_taskLog
                    End If
                    idCompany = objTaskPerCompany.FK_Company
                    ' These two foreign keys drive the catalog and company lookups that follow.
                    idAutomatedTask = objTaskPerCompany.FK_AutomatedTaskCatalog
                End Using

                'Busca el Nombre de la Tarea Automatica
                Dim objTask As AutomatedTaskCatalogDto
                Using repoTask = New AutomatedTaskCatalogRepository(ConnectionCtx.ContextManagerConnection)
                    objTask = repoTask.FindSingle(Function(x) x.PK_AutomatedTaskCatalog = idAutomatedTask)
                    ' If the catalog row or the company row is not found, reading its name throws.
                    ' The outer Catch absorbs that exception, and Log returns 0.
                    taskName = objTask.TaskName
                End Using

                'Busca el Nombre de la Compañia
                Dim objComp As CompanyDto
                Using repoComp = New CompanyRepository(ConnectionCtx.ContextManagerConnection)
                    objComp = repoComp.FindSingle(Function(x) x.PK_Company = idCompany)
                    compName = objComp.Name
                End Using

                With taskLog
                    .EntryDate = pDate
                    .FK_AutomatedTaskPerCompany = pTaskPerCompanyID
                    ' The enum is stored as its member name, not its numeric value.
                    .EntryType = pEntryType.ToString()
                    .CompanyName = compName
                    .TaskName = taskName
                    .Title = pTitle
                    .Message = pMessage
                End With

                ' Each helper call has its own Try. A failure leaves only that field unset and
                ' still saves the entry.
                Try
                    taskLog.WinServiceName = ServiceProcessHelper.GetServiceName()
                Catch ex As Exception
                End Try
                Try
                    taskLog.ComputerName = ServiceProcessHelper.GetComputerName()
                Catch ex As Exception
                End Try

                Using repo = New AutomatedTaskExecutionLogRepository(ConnectionCtx.ContextManagerConnection)
                    Dim logEntity As AutomatedTaskExecutionLog = repo.Create(taskLog)
                    repo.SaveChanges()
                    ' The key is read from a DTO rebuilt from the entity after SaveChanges, so it
                    ' reflects the saved row.
                    taskLog = AutomatedTaskExecutionLogRepository.GetDto(logEntity)
                    pk_taskLog = taskLog.PK_AutomatedTaskExecutionLog

                End Using
            Catch ex As Exception
            End Try
            Return pk_taskLog
        End Function
#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' No resources are held here. The flag only makes repeated Dispose calls do nothing
            ' further.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
