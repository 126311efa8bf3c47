''' <summary>
''' Repository for image servers that can pair each server with its company. Companies come from one
''' Find(Nothing) per call and are matched in memory by FK_Company; a server whose company is not
''' found gets Nothing as its Company.
''' </summary>
Public Class ImageServerRepository
    Inherits Repository(Of ImageServer, ImageServerDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    ''' <summary>
    ''' Every image server with its company.
    ''' </summary>
    Public Function GetAllImageServerEntity() As List(Of ImageServerEntity)
        Dim companies = New CompanyRepository(ConnectionString).Find(Nothing)
        Return Find(Nothing).Select(Function(s) New ImageServerEntity With {.ImageServer = s, .Company = companies.FirstOrDefault(Function(c) c.PK_Company = s.FK_Company)}).ToList()
    End Function
End Class
