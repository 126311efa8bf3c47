' Manages applications, their versions and version files in the database named by
' ConnectionContext.ContextManagerConnection. Each method opens its own repository in a Using
' block, so no repository or change tracking is shared between calls. AddNewApplicationVersion
' chains three steps with separate saves: create the version, clear IsCurrent on the other
' versions, then point every company at the new key. Methods that resolve the current version read
' it from ConnectionContext.Company, so Company must be set before they run. Exceptions reach the
' caller, except in GetApplicationInfo, which returns Nothing instead.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.Repositories
Imports System.Linq.Expressions
Imports System.IO.Compression
Imports System.ServiceModel
Imports System.IO

Partial Public Class UpdaterManagerController
    Implements IUpdaterManagerController


    ''' <summary>
    ''' Holds the connection string and the company for this controller. Every method reads the
    ''' connection string on each call, so changing it affects only later calls.
    ''' </summary>
    Public Property ConnectionContext() As ConnectionContext Implements IUpdaterManagerController.ConnectionContext

    ''' <summary>
    ''' Uses the given context as is. Company may be left unset here, but
    ''' GetCurrentApplicationVersion and GetCurrentApplicationVersionFiles then fail when they read
    ''' Company.
    ''' </summary>
    Sub New(ByVal connCtx As ConnectionContext)
        ConnectionContext = connCtx
    End Sub

    ''' <summary>
    ''' Builds a new context from a connection string and a company, so both values the other
    ''' methods read are filled in.
    ''' </summary>
    Sub New(ByVal pConnStr As String, pCompany As CompanyDto)
        Me.ConnectionContext = New ConnectionContext
        With Me.ConnectionContext
            .ContextManagerConnection = pConnStr
            .Company = pCompany
        End With
    End Sub

    ''' <summary>
    ''' The DTO is built from the entity only after SaveChanges, so it reflects the saved row rather
    ''' than the unsaved input.
    ''' </summary>
    Public Function AddApplication(ByVal application As ApplicationDto) As ApplicationDto Implements IUpdaterManagerController.AddApplication
        Dim entity As DataAccess.Application = Nothing
        Dim dto As ApplicationDto = Nothing
        Try
            Using Rep As New ApplicationRepository(ConnectionContext.ContextManagerConnection)
                entity = Rep.Create(application)
                Rep.SaveChanges()
                dto = ApplicationRepository.GetDto(entity)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return dto
    End Function

    ''' <summary>
    ''' AddNewApplicationVersion reads PK_ApplicationVersion from the returned DTO to relink
    ''' companies. That is why the conversion comes after SaveChanges and not before.
    ''' </summary>
    Public Function AddApplicationVersion(ByVal applicationVersion As ApplicationVersionDto) As ApplicationVersionDto Implements IUpdaterManagerController.AddApplicationVersion
        Dim entity As DataAccess.ApplicationVersion = Nothing
        Dim dto As ApplicationVersionDto = Nothing
        Try
            Using Rep As New ApplicationVersionRepository(ConnectionContext.ContextManagerConnection)
                entity = Rep.Create(applicationVersion)
                Rep.SaveChanges()
                dto = ApplicationVersionRepository.GetDto(entity)


            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return dto
    End Function

    ''' <summary>
    ''' Returns True when create and save both complete. A failure is thrown, never reported as
    ''' False, so callers see only True or an exception.
    ''' </summary>
    Public Function AddApplicationVersionFile(ByVal applicationVersionFile As ApplicationVersionFileDto) As Boolean Implements IUpdaterManagerController.AddApplicationVersionFile
        Dim result As Boolean = False
        Try
            Using Rep As New ApplicationVersionFileRepository(ConnectionContext.ContextManagerConnection)
                Rep.Create(applicationVersionFile)
                Rep.SaveChanges()
                result = True
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Clears IsCurrent on every version flagged current whose Version string differs from the
    ''' given one. The filter has no FK_Application condition, so versions of other applications are
    ''' cleared too. For example, if "A" and "B" are both current and "B" is passed, "A" is cleared
    ''' and "B" is left as it is. This method never sets the given version as current itself.
    ''' </summary>
    Public Function UpdateIsCurrentApplicationVersion(ByVal application As ApplicationVersionDto) As Boolean
        Dim result As Boolean = False
        Dim applicationVersions As List(Of ApplicationVersionDto) = Nothing
        Try
            Using Rep As New ApplicationVersionRepository(ConnectionContext.ContextManagerConnection)


                applicationVersions = Rep.Find(Function(s) s.IsCurrent = True AndAlso s.Version <> application.Version)
                ' The save runs only when Find returns a list. True is returned even when nothing
                ' matched.
                If (applicationVersions IsNot Nothing) Then
                    For Each applVers As ApplicationVersionDto In applicationVersions
                        applVers.IsCurrent = False
                        Rep.Update(applVers)
                    Next
                    Rep.SaveChanges()
                End If

                result = True
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sets FK_ApplicationVersion on each company that Find returns for a Nothing filter. All
    ''' updates go through one SaveChanges, so they are saved together or not at all.
    ''' </summary>
    Public Function UpdateCompaniesApplicationVersion(ByVal newApplicationVersion As Long) As Boolean
        Dim result As Boolean = False
        Dim companies As IList(Of CompanyDto)
        Try
            Using Rep As New CompanyRepository(ConnectionContext.ContextManagerConnection)

                companies = Rep.Find(Nothing)

                For Each comp As CompanyDto In companies
                    comp.FK_ApplicationVersion = newApplicationVersion
                    Rep.Update(comp)
                Next
                Rep.SaveChanges()

                result = True
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when the input is Nothing. Each step commits on its own, so if the company
    ''' update fails, the new version and the cleared IsCurrent flags stay saved. The result is a
    ''' new entity that carries only ApplicationVersion; no other member of the input is copied.
    ''' </summary>
    Public Function AddNewApplicationVersion(ByVal applicationVersionEntity As ApplicationVersionEntity) As ApplicationVersionEntity Implements IUpdaterManagerController.AddNewApplicationVersion
        Dim result As ApplicationVersionEntity = Nothing
        Try
            If (applicationVersionEntity IsNot Nothing) Then

                ' The input's ApplicationVersion is replaced by the saved DTO. The next two calls
                ' therefore see the stored Version and key.
                applicationVersionEntity.ApplicationVersion = AddApplicationVersion(applicationVersionEntity.ApplicationVersion)
                If (UpdateIsCurrentApplicationVersion(applicationVersionEntity.ApplicationVersion)) Then
                    UpdateCompaniesApplicationVersion(applicationVersionEntity.ApplicationVersion.PK_ApplicationVersion)
                    result = New ApplicationVersionEntity With {.ApplicationVersion = applicationVersionEntity.ApplicationVersion}

                End If

            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Saves each file through a separate repository and SaveChanges. If one file fails, the files
    ''' before it stay saved and the exception propagates. A Nothing list throws as soon as For Each
    ''' starts.
    ''' </summary>
    Public Function AddApplicationVersionFiles(ByVal applicationVersionFiles As List(Of ApplicationVersionFileDto)) As Boolean Implements IUpdaterManagerController.AddApplicationVersionFiles
        Dim result As Boolean = False
        Try
            For Each appVersF As ApplicationVersionFileDto In applicationVersionFiles
                AddApplicationVersionFile(appVersF)
            Next
            result = True
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns whatever FindSingle yields for the primary key.
    ''' </summary>
    Public Function GetApplication(ByVal idApplication As Long) As ApplicationDto Implements IUpdaterManagerController.GetApplication
        Dim result As ApplicationDto = Nothing
        Try
            Using Rep As New ApplicationRepository(ConnectionContext.ContextManagerConnection)
                result = Rep.FindSingle(Function(f) f.PK_Application = idApplication)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    Public Function GetAllApplications() As List(Of ApplicationDto) Implements IUpdaterManagerController.GetAllApplications
        Dim result As List(Of ApplicationDto) = Nothing
        Try
            Using Rep As New ApplicationRepository(ConnectionContext.ContextManagerConnection)
                result = Rep.Find(Nothing)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    Public Function GetApplicationVersion(ByVal idApplicationVersion As Long) As ApplicationVersionDto Implements IUpdaterManagerController.GetApplicationVersion
        Dim result As ApplicationVersionDto = Nothing
        Try
            Using Rep As New ApplicationVersionRepository(ConnectionContext.ContextManagerConnection)
                result = Rep.FindSingle(Function(f) f.PK_ApplicationVersion = idApplicationVersion)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Matches the Version string exactly, so "1.0" and "1.0.0" count as different versions.
    ''' </summary>
    Public Function GetApplicationVersionByVersion(ByVal nVersion As String) As ApplicationVersionDto
        Dim result As ApplicationVersionDto = Nothing
        Try
            Using Rep As New ApplicationVersionRepository(ConnectionContext.ContextManagerConnection)
                result = Rep.FindSingle(Function(f) f.Version = nVersion)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Delegates to the repository's own custom query. GetApplicationVersionFiles below uses a
    ''' plain Find on FK_ApplicationVersion instead, so the two lists may differ.
    ''' </summary>
    Public Function GetCustomApplicationVersionFiles(ByVal idApplicationVersion As Long) As List(Of ApplicationVersionFileDto) Implements IUpdaterManagerController.GetCustomApplicationVersionFiles
        Dim result As List(Of ApplicationVersionFileDto) = Nothing
        Try
            Using Rep As New ApplicationVersionFileRepository(ConnectionContext.ContextManagerConnection)
                result = Rep.GetCustomApplicationVersionFiles(idApplicationVersion)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    Public Function GetCustomApplicationVersionFile(ByVal idApplicationVersionFile As Long) As ApplicationVersionFileDto Implements IUpdaterManagerController.GetCustomApplicationVersionFile
        Dim result As ApplicationVersionFileDto = Nothing
        Try
            Using Rep As New ApplicationVersionFileRepository(ConnectionContext.ContextManagerConnection)
                result = Rep.GetCustomApplicationVersionFile(idApplicationVersionFile)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function


    Public Function GetApplicationVersionFiles(ByVal idApplicationVersion As Long) As List(Of ApplicationVersionFileDto) Implements IUpdaterManagerController.GetApplicationVersionFiles
        Dim result As List(Of ApplicationVersionFileDto) = Nothing
        Try
            Using Rep As New ApplicationVersionFileRepository(ConnectionContext.ContextManagerConnection)
                result = Rep.Find(Function(f) f.FK_ApplicationVersion = idApplicationVersion)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing without a file query when the company has no version assigned. Otherwise it
    ''' lists the custom files for that version's key.
    ''' </summary>
    Public Function GetCurrentApplicationVersionFiles() As List(Of ApplicationVersionFileDto) Implements IUpdaterManagerController.GetCurrentApplicationVersionFiles
        Dim result As List(Of ApplicationVersionFileDto) = Nothing
        Dim currentAppVersion As ApplicationVersionDto = Nothing
        Try
            currentAppVersion = GetCurrentApplicationVersion()
            If currentAppVersion IsNot Nothing Then
                result = GetCustomApplicationVersionFiles(currentAppVersion.PK_ApplicationVersion)
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    Public Function GetApplicationVersions(ByVal idApplication As Long) As List(Of ApplicationVersionDto) Implements IUpdaterManagerController.GetApplicationVersions
        Dim result As List(Of ApplicationVersionDto) = Nothing
        Try
            Using Rep As New ApplicationVersionRepository(ConnectionContext.ContextManagerConnection)
                result = Rep.Find(Function(f) f.FK_Application = idApplication)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Unlike the other methods, any exception here is caught and discarded. A failure and an empty
    ''' result both reach the caller as Nothing or an empty list.
    ''' </summary>
    Public Function GetApplicationInfo(ByVal idApplication As Long) As List(Of ApplicationVersionEntity) Implements IUpdaterManagerController.GetApplicationInfo
        Dim result As List(Of ApplicationVersionEntity) = Nothing
        Try
            Using Rep As New ApplicationVersionRepository(ConnectionContext.ContextManagerConnection)
                result = Rep.GetApplicationVersionEntity(idApplication)
            End Using

        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads the version key from the context's company, not from IsCurrent flags. A company with
    ''' no FK_ApplicationVersion yields Nothing without touching the database.
    ''' </summary>
    Public Function GetCurrentApplicationVersion() As ApplicationVersionDto Implements IUpdaterManagerController.GetCurrentApplicationVersion
        Dim ApplicationVersion As ApplicationVersionDto = Nothing
        Try
            If ConnectionContext.Company.FK_ApplicationVersion.HasValue Then
                ApplicationVersion = GetApplicationVersion(ConnectionContext.Company.FK_ApplicationVersion.Value)
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return ApplicationVersion
    End Function



    ''' <summary>
    ''' Expects exactly four dot-separated parts and builds a date from the first three as year,
    ''' month and day; the fourth is ignored. For example, "a.b.c.d" gives DateTime(a, b, c). Any
    ''' other part count, or a null or empty string, returns the default DateTime. A non-numeric
    ''' part or an out-of-range value makes CInt or the DateTime constructor throw.
    ''' </summary>
    Private Function ConvertVersionToDate(ByVal Version As String) As DateTime
        Dim myDate As DateTime = New DateTime()
        If Not String.IsNullOrEmpty(Version) Then

            Dim array() As String = Version.Split("."c)

            If array IsNot Nothing AndAlso array.Length = 4 Then
                myDate = New DateTime(CInt(array(0)), CInt(array(1)), CInt(array(2)))
            End If

        End If

        Return myDate


    End Function

    Private Function GetNewVersions(ByVal currentVersion As String, ByVal CompanyVersionID As Long) As List(Of ApplicationVersionDto)
        Dim result As List(Of ApplicationVersionDto) = Nothing
        Try
            Dim versionDate As DateTime = ConvertVersionToDate(currentVersion)

            ' The default DateTime marks a version string that could not be parsed. In that case
            ' no query runs and the method returns Nothing.
            If (versionDate <> New DateTime()) Then

                Using Rep As New ApplicationVersionRepository(ConnectionContext.ContextManagerConnection)
                    ' Passes both the parsed date and the company's version key, leaving the
                    ' repository to decide which later versions to return.
                    result = Rep.GetNextVersionsByPublishDate(versionDate, CompanyVersionID)
                End Using
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads version strings through the release-note repository rather than
    ''' ApplicationVersionRepository. The plain Throw rethrows the caught exception with its
    ''' original stack trace.
    ''' </summary>
    Public Function GetApplicationVersions() As List(Of String)
        Dim appVersionsList As List(Of String) = Nothing
        Try
            Using Rep As New ApplicationVersionReleaseNoteRepository(ConnectionContext.ContextManagerConnection)
                appVersionsList = Rep.GetApplicationVersions()
            End Using

        Catch ex As Exception
            Throw

        End Try
        Return appVersionsList
    End Function
End Class
