''' <summary>
''' Repositories over the application version, version file and release note tables, each a thin
''' subclass of the generic Repository that adds queries. They cover the versions of one
''' application, the range of versions between two publish dates, file listings that drop the file
''' bytes, release-note searches, and the distinct version texts. Filtering runs through the base
''' Find and FindSingle with lambda predicates, and results come back as DTOs.
''' </summary>
Public Class ApplicationVersionRepository
    Inherits Repository(Of ApplicationVersion, ApplicationVersionDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Function GetApplicationVersionEntity(idApplication As Long) As List(Of ApplicationVersionEntity)
        ' Wraps each version of the application in its own ApplicationVersionEntity, keeping
        ' Find's order.
        Return Find(Function(v) v.FK_Application = idApplication).Select(Function(v) New ApplicationVersionEntity With {.ApplicationVersion = v}).ToList()
    End Function

    ''' <summary>
    ''' The versions of the company version's application published after publishDate and up to
    ''' the company version, oldest first.
    ''' </summary>
    Public Function GetNextVersionsByPublishDate(publishDate As Date, companyVersionId As Long) As List(Of ApplicationVersionDto)
        ' Example: with the company version published on day 10 and publishDate on day 3, the
        ' result is that application's versions from day 4 through day 10 in date order, the
        ' company version included. A publishDate on or after day 10 gives an empty list.
        Dim companyVersion = FindSingle(Function(v) v.PK_ApplicationVersion = companyVersionId)
        ' An unknown version id gives an empty list rather than Nothing.
        If companyVersion Is Nothing Then Return New List(Of ApplicationVersionDto)
        Return Find(Function(v) v.FK_Application = companyVersion.FK_Application AndAlso v.PublishDate > publishDate AndAlso v.PublishDate <= companyVersion.PublishDate).OrderBy(Function(v) v.PublishDate).ToList()
    End Function
End Class

Public Class ApplicationVersionFileRepository
    Inherits Repository(Of ApplicationVersionFile, ApplicationVersionFileDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    ''' <summary>
    ''' The files of a version, without their content.
    ''' </summary>
    Public Function GetCustomApplicationVersionFiles(idApplicationVersion As Long) As List(Of ApplicationVersionFileDto)
        ' Sets FileContent to Nothing on each DTO before returning, so callers receive names and
        ' keys without the bytes.
        Return Find(Function(f) f.FK_ApplicationVersion = idApplicationVersion).Select(AddressOf WithoutContent).ToList()
    End Function

    Public Function GetCustomApplicationVersionFile(idApplicationVersionFile As Long) As ApplicationVersionFileDto
        ' Also strips the content; returns Nothing when no file has the key.
        Return Find(Function(f) f.PK_ApplicationVersionFile = idApplicationVersionFile).Select(AddressOf WithoutContent).FirstOrDefault()
    End Function

    Private Shared Function WithoutContent(file As ApplicationVersionFileDto) As ApplicationVersionFileDto
        file.FileContent = Nothing
        Return file
    End Function
End Class

Public Class ApplicationVersionReleaseNoteRepository
    Inherits Repository(Of ApplicationVersionReleaseNote, ApplicationVersionReleaseNoteDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Function SearchApplicationVersionReleaseNote(expression As FindExpression) As List(Of ApplicationVersionReleaseNoteDto)
        ' A row is returned only when every condition in the expression holds.
        Return Search(expression)
    End Function

    ''' <summary>
    ''' The distinct Version texts that have notes.
    ''' </summary>
    Public Function GetApplicationVersions() As List(Of String)
        ' The texts are deduplicated with default, case-sensitive string equality and keep the
        ' order in which Find returns them.
        Return Find(Nothing).Select(Function(n) n.Version).Distinct().ToList()
    End Function
End Class
