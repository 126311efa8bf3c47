Public Class CompanyTests
    Implements IClassFixture(Of PostgreSqlDatabase)

    Private ReadOnly Controller As ContextManagerController

    Public Sub New(database As PostgreSqlDatabase)
        Controller = New ContextManagerController(database.Use(), "master", CType(Nothing, CompanyDto))
    End Sub

    <Fact>
    Public Sub AddedCompanyIsFoundByBillingCode()
        Dim added = Controller.AddCompany(New CompanyDto With {.Name = "Acme", .BillingIdentifier = "B-1", .AesHash = "h", .Active = True})
        Dim found = Controller.GetCompanyByBillingCode("B-1")
        Assert.True(added.PK_Company > 0)
        Assert.Equal(added.PK_Company, found.PK_Company)
        Assert.Equal("Acme", found.Name)
    End Sub
End Class
