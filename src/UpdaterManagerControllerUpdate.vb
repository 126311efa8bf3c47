Imports SOLNEVAN.ContextManager.Services.BusinessEntities

Partial Public Class UpdaterManagerController

    ''' <summary>
    ''' The company's current version and the versions the client may move to from its version
    ''' ("year.month.day.build"); no list when the version text cannot be read.
    ''' </summary>
    Public Function CheckApplicationUpdate(ByVal currentVersion As String) As ApplicationVersionUpdateEntity Implements IUpdaterManagerController.CheckApplicationUpdate
        Dim result As New ApplicationVersionUpdateEntity
        Try
            result.CurrentVersion = GetCurrentApplicationVersion()
            If result.CurrentVersion IsNot Nothing Then
                result.NewVersions = GetNewVersions(currentVersion, result.CurrentVersion.PK_ApplicationVersion)
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

End Class
