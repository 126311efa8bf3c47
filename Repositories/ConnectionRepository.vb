Public Class ConnectionRepository
    Inherits Repository(Of Company, CompanyDto)

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    ''' <summary>
    ''' The company with the billing code and its servers, the default image server first;
    ''' Nothing when no company has the code.
    ''' </summary>
    Public Function GetConnectionContext(billingCode As String) As ConnectionContext
        Dim company = FindSingle(Function(c) c.BillingIdentifier = billingCode)
        If company Is Nothing Then Return Nothing
        Return New ConnectionContext With {
            .Company = company,
            .DataServer = New DataServerRepository(ConnectionString).FindSingle(Function(s) s.FK_Company = company.PK_Company),
            .InternetServer = New Repository(Of InternetServer, InternetServerDto)(ConnectionString).FindSingle(Function(s) s.FK_Company = company.PK_Company),
            .ImageServers = New ImageServerRepository(ConnectionString).Find(Function(s) s.FK_Company = company.PK_Company).OrderByDescending(Function(s) s._Default).ToList()}
    End Function
End Class
