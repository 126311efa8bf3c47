''' <summary>
''' Companies, servers, configuration services and back doors through the ContextManagerController
''' opened on a plain connection string.
''' </summary>
Public Class CompanyTests
    Implements IClassFixture(Of PostgreSqlDatabase)

    ''' <summary>
    ''' Each test gets a new controller but the same fixture database, so rows from earlier tests
    ''' remain; that is why counts are checked with &gt;= and lookups are filtered by company or
    ''' key.
    ''' </summary>
    Private ReadOnly Controller As ContextManagerController

    Public Sub New(database As PostgreSqlDatabase)
        Controller = New ContextManagerController(database.Use(), "master", CType(Nothing, CompanyDto))
    End Sub

    Private Function AddCompany(name As String) As CompanyDto
        ' The billing identifier is B- plus the name, so Acme gives B-Acme, which the billing-code
        ' lookups below rely on.
        Return Controller.AddCompany(New CompanyDto With {.Name = name, .BillingIdentifier = "B-" & name, .AesHash = "hash", .Active = True})
    End Function

    <Fact>
    Public Sub Companies()
        Dim zeta = AddCompany("Zeta")
        Dim acme = AddCompany("Acme")
        ' Keys grow in insertion order: Acme is added after Zeta, so its key is larger even though
        ' it sorts first by name.
        Assert.True(acme.PK_Company > zeta.PK_Company)
        Assert.Equal("Acme", Controller.GetCompany(acme.PK_Company).Name)
        Assert.Equal(acme.PK_Company, Controller.GetCompanyByBillingCode("B-Acme").PK_Company)
        Assert.True(Controller.GetAllCompanies().Count >= 2)

        Dim names = Controller.GetAllCompaniesCMWP().Select(Function(c) c.Name).ToList()
        ' GetAllCompaniesCMWP returns companies ordered by name; the list is compared with its own
        ' sorted copy.
        Assert.Equal(names.OrderBy(Function(n) n).ToList(), names)
        ' The resource lists each company with its key in ID.
        Assert.Equal(acme.PK_Company, Controller.GetContextManagerResource().Companies.First(Function(c) c.Name = "Acme").ID)

        acme.Name = "Acme Ltd"
        Controller.UpdateCompany(acme)
        Assert.Equal("Acme Ltd", Controller.GetCompany(acme.PK_Company).Name)
        ' DeactivateCompany returns the updated company and also saves the flag, as the next
        ' lookup shows.
        Assert.False(Controller.DeactivateCompany(zeta.PK_Company).Active)
        Assert.False(Controller.GetCompany(zeta.PK_Company).Active)

        Dim search As New FindExpression
        search.Conditions.Add(New Criterion With {.FieldName = "Name", .Operator = CriterionOperator.Contains, .Value = "ltd"})
        ' Contains matches ltd against Acme Ltd regardless of case; Single requires that no other
        ' company in this database contains ltd.
        Assert.Equal("Acme Ltd", Assert.Single(Controller.SearchCompany(search)).Name)
        ' An unknown code gives Nothing rather than an exception.
        Assert.Null(Controller.GetCompanyByBillingCode("no such code"))
    End Sub

    <Fact>
    Public Sub DataServers()
        Dim company = AddCompany("Data")
        Dim server = Controller.AddDataServer(New DataServerDto With {.FK_Company = company.PK_Company, .ConnectionInfo = "c1", .FK_DataBaseProvider = 2, .Active = True})
        Assert.Equal("c1", Controller.GetDataServer(server.PK_DataServer).ConnectionInfo)
        Dim second = Controller.AddDataServer(New DataServerDto With {.FK_Company = company.PK_Company, .ConnectionInfo = "s", .FK_DataBaseProvider = 2, .Active = True})
        server.ConnectionInfo = "c2"
        Controller.UpdateDataServer(server)
        ' Neither server is flagged default, so the default is the first one added, read here with
        ' its updated info.
        Assert.Equal("c2", Controller.GetDefaultDataServer(company).ConnectionInfo)
        Dim ids = Controller.GetAllDataServers().Where(Function(s) s.FK_Company = company.PK_Company).Select(Function(s) s.PK_DataServer)
        ' Servers come back in key order, with the first one added before the second.
        Assert.Equal({server.PK_DataServer, second.PK_DataServer}, ids)
        Assert.Equal(server.PK_DataServer, Controller.GetDataServerByCompany(company).PK_DataServer)
        ' Billing code B-Data leads to the company and from there to the same first server.
        Assert.Equal(server.PK_DataServer, Controller.GetDataServerByBillingCode("B-Data").PK_DataServer)
        Controller.DeactivateDataServer(server.PK_DataServer)
        Assert.False(Controller.GetDataServer(server.PK_DataServer).Active)
        Assert.Null(Controller.GetDataServerByBillingCode("no such code"))
    End Sub

    <Fact>
    Public Sub ImageServers()
        Dim company = AddCompany("Image")
        Dim other = Controller.AddImageServer(New ImageServerDto With {.FK_Company = company.PK_Company, .ConnectionInfo = "other", .Active = True})
        Dim main = Controller.AddImageServer(New ImageServerDto With {.FK_Company = company.PK_Company, .ConnectionInfo = "main", .Active = True, ._Default = True})
        Assert.Equal("other", Controller.GetImageServer(other.PK_ImageServer).ConnectionInfo)
        ' main carries _Default, so it is returned even though other was added first.
        Assert.Equal(main.PK_ImageServer, Controller.GetDefaultImageServer(company).PK_ImageServer)
        Assert.Equal(main.PK_ImageServer, Controller.GetImageServerByBillingCode("B-Image").PK_ImageServer)
        Assert.Equal(2, Controller.GetAllImageServersByCompany(company.PK_Company).Count)
        Assert.True(Controller.GetAllImageServers().Count >= 2)
        ' Each entity pairs an image server with its company.
        Assert.Equal("Image", Controller.GetAllImageServerEntity().First(Function(e) e.ImageServer.PK_ImageServer = main.PK_ImageServer).Company.Name)
        other.ConnectionInfo = "renamed"
        Controller.UpdateImageServer(other)
        Assert.Equal("renamed", Controller.GetImageServer(other.PK_ImageServer).ConnectionInfo)
        Controller.DeactiveImageServer(other.PK_ImageServer)
        Assert.False(Controller.GetImageServer(other.PK_ImageServer).Active)
    End Sub

    <Fact>
    Public Sub ConfigurationServices()
        Dim added = Controller.AddConfigurationService(New ConfigurationServiceDto With {.Name = "Mail", .Description = "d", .Value = "v1"})
        Assert.Equal("v1", Controller.GetConfigurationService(added.PK_ConfigurationService).Value)
        added.Value = "v2"
        Controller.UpdateConfigurationService(added)
        ' The lookup goes by Name and returns the updated value.
        Assert.Equal("v2", Controller.GetServiceConfigurationByName("Mail").Value)
        Assert.Contains(Controller.GetAllConfigurationService(), Function(c) c.Name = "Mail")
        Dim search As New FindExpression
        search.Conditions.Add(New Criterion With {.FieldName = "Name", .Operator = CriterionOperator.Equal, .Value = "Mail"})
        ' Single holds only while no other row in this database is named Mail.
        Assert.Single(Controller.SearchConfigurationService(search))
        Assert.Null(Controller.GetServiceConfigurationByName("none"))
    End Sub

    <Fact>
    Public Sub BackDoors()
        Dim added = Controller.AddBackDoor(New BackDoorDto With {.UserName = "admin", .Password = "secret"})
        Dim hash = DataHasher.GetMD5Hash("secret")
        ' The password is stored as its MD5 hash, not as given.
        Assert.Equal(hash, Controller.GetBackDoor(added.PK_BackDoor).Password)
        Assert.True(Controller.IsUserBackDoor("admin", hash))
        ' IsUserBackDoor compares the stored hash with the argument as it is, so callers must pass
        ' the hash; the plain password fails.
        Assert.False(Controller.IsUserBackDoor("admin", "secret"))
        Assert.Equal(added.PK_BackDoor, Controller.GetUserBackDoor("admin", hash).PK_BackDoor)

        added.Password = "changed"
        Controller.UpdateBackDoor(added)
        ' Updating hashes the new password again.
        Assert.Equal(DataHasher.GetMD5Hash("changed"), Controller.GetAllBackDoors().Single(Function(b) b.PK_BackDoor = added.PK_BackDoor).Password)
        Dim search As New FindExpression
        search.Conditions.Add(New Criterion With {.FieldName = "UserName", .Operator = CriterionOperator.NotEqual, .Value = "admin"})
        ' Empty holds only while every back door in this database is named admin.
        Assert.Empty(Controller.SearchBackDoor(search))
    End Sub
End Class
