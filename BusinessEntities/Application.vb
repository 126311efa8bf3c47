''' <summary>
''' Plain data carriers for applications, their published versions, each version's files and the
''' release notes. Versions point to their application through FK_Application, and files point to
''' their version through FK_ApplicationVersion. Release notes are tied to a version only by its
''' Version text.
''' </summary>
Public Class ApplicationDto
    Public Property PK_Application As Long
    Public Property Name As String
End Class

Public Class ApplicationVersionDto
    Public Property PK_ApplicationVersion As Long
    Public Property FK_Application As Long
    Public Property Version As String
    ''' <summary>
    ''' Versions are filtered and ordered by this date, not by the Version text, when picking the
    ''' versions a company can move to.
    ''' </summary>
    Public Property PublishDate As Date
    Public Property IsCurrent As Boolean
End Class

Public Class ApplicationVersionFileDto
    Public Property PK_ApplicationVersionFile As Long
    Public Property FK_ApplicationVersion As Long
    Public Property FileName As String
    ''' <summary>
    ''' The listing methods of ApplicationVersionFileRepository return this as Nothing.
    ''' </summary>
    Public Property FileContent As Byte()
End Class

Public Class ApplicationVersionReleaseNoteDto
    Public Property PK_ApplicationVersionReleaseNote As Long
    Public Property Version As String
    Public Property Note As String
    Public Property CreatedDate As Date
    Public Property LastModifiedDate As Date
End Class

Public Class ApplicationVersionEntity
    Public Property ApplicationVersion As ApplicationVersionDto
End Class

''' <summary>
''' The company's current version and the versions a client may move to.
''' </summary>
Public Class ApplicationVersionUpdateEntity
    Public Property CurrentVersion As ApplicationVersionDto
    Public Property NewVersions As List(Of ApplicationVersionDto)
End Class
