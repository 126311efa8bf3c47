Imports SOLNEVAN.ContextManager.Services.BusinessEntities.AutomatedTasks

Namespace Controller

    Partial Public Class AutomatedTaskLogger

        ''' <summary>
        ''' Insert a Automated Task Log Entry for the task per company in TaskID
        ''' </summary>
        Public Function Log(pDate As Date, ByVal pEntryType As EventLogEntryTypeEnum, pTitle As String, pMessage As String) As Int64 Implements IAutomatedTaskLogger.Log
            Return Log(pDate, TaskID, pEntryType, pTitle, pMessage)
        End Function

    End Class
End Namespace
