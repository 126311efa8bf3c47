''' <summary>
''' Checks how GetConnectionContext turns a company's billing code into a ConnectionContext of
''' readable connection strings for its servers, and how those contexts are cached. Server rows hold
''' connection info made by GenerateConnectionString with Key. The provider of each row decides the
''' format of the result: uid/pwd for MySql, data source for SqlServer, and user id/host for
''' PostgreSql.
''' </summary>
Public Class ConnectionContextTests
    Implements IClassFixture(Of PostgreSqlDatabase)

    Private Const Key = "context-master-key"
    Private ReadOnly Controller As ContextManagerController

    Public Sub New(database As PostgreSqlDatabase)
        Chilkat.Crypt2.OpenedByTest = True
        Controller = New ContextManagerController(database.Use(), Key, CType(Nothing, CompanyDto))
    End Sub

    Private Shared Function Info(host As String) As String
        ' Only the host differs between calls, so each expected string below shows which server
        ' fed which context field.
        Return ContextManagerController.GenerateConnectionString(New ConnectionString With {.Host = host, .Port = "1", .UserName = "u", .Password = "p", .DataBase = "d", .ConnectionTimeOut = "5"}, Key)
    End Function

    <Fact>
    Public Sub ContextHoldsTheCompanyServers()
        ' The company key is stored encrypted with Key and comes back decrypted in the context.
        Dim company = Controller.AddCompany(New CompanyDto With {.Name = "C", .BillingIdentifier = "CC-1", .MasterKey = ACT3ChilkatEncryption.Encrypt("company-key", Key), .Active = True})
        Controller.AddDataServer(New DataServerDto With {.FK_Company = company.PK_Company, .FK_DataBaseProvider = DataBaseProviderEnum.MySql, .ConnectionInfo = Info("data"), .ReportingConnectionInfo = Info("report"), .Active = True})
        Controller.AddImageServer(New ImageServerDto With {.FK_Company = company.PK_Company, .FK_DataBaseProvider = DataBaseProviderEnum.SqlServer, .ConnectionInfo = Info("other"), .Active = True})
        Controller.AddImageServer(New ImageServerDto With {.FK_Company = company.PK_Company, .FK_DataBaseProvider = DataBaseProviderEnum.PostgreSql, .ConnectionInfo = Info("image"), .ReportingConnectionInfo = Info("imagereport"), .Active = True, ._Default = True})
        ' The internet server row goes in through the generic repository and is saved before the
        ' context is read.
        Using internet As New Repositories.Repository(Of InternetServer, InternetServerDto)(Controller.ConnString)
            internet.Create(New InternetServerDto With {.FK_Company = company.PK_Company, .FK_DataBaseProvider = DataBaseProviderEnum.SqlServer, .ConnectionInfo = Info("web")})
            internet.SaveChanges()
        End Using

        Dim context = Controller.GetConnectionContext("CC-1")
        Assert.Equal("company-key", context.Company.MasterKey)
        Assert.Equal("uid=u;pwd=p;server=data;port=1;database=d;persistsecurityinfo=True;SslMode=none", context.DataConnection)
        Assert.StartsWith("uid=u;pwd=p;server=report;", context.ReportingConnection)
        Assert.StartsWith("data source=web;", context.InternetDataConnection)
        Assert.True(context.DefaultImageServer._Default)
        ' Of the two image servers, the one flagged _Default feeds ImageConnection: host image,
        ' not other.
        Assert.Equal("user id=u;password=p;host=image;port=1;database=d", context.ImageConnection)
        Assert.StartsWith("user id=u;password=p;host=imagereport;", context.ReportingImageConnection)
        Assert.Equal(Controller.ConnString, context.ContextManagerConnection)
    End Sub

    <Fact>
    Public Sub ContextIsCachedUntilRemoved()
        Dim company = Controller.AddCompany(New CompanyDto With {.Name = "C", .BillingIdentifier = "CC-2", .Active = True})
        Dim server = Controller.AddDataServer(New DataServerDto With {.FK_Company = company.PK_Company, .FK_DataBaseProvider = DataBaseProviderEnum.PostgreSql, .ConnectionInfo = Info("first"), .Active = True})
        Dim first = Controller.GetConnectionContext("CC-2")
        ' A company with no MasterKey of its own gets the controller's Key.
        Assert.Equal(Key, first.Company.MasterKey)
        ' Missing reporting info yields an empty string, not Nothing.
        Assert.Equal("", first.ReportingConnection)
        server.ConnectionInfo = Info("second")
        Controller.UpdateDataServer(server)
        Dim copy = Controller.GetConnectionContext("CC-2")
        ' Each call hands out a new copy of the cached context.
        Assert.NotSame(copy, Controller.GetConnectionContext("CC-2"))
        copy.DataConnection = "changed"
        ' The value is still first after the update and is unchanged by editing the copy; the
        ' cache keeps its own values for each billing code until RemoveCache.
        Assert.StartsWith("user id=u;password=p;host=first;", Controller.GetConnectionContext("CC-2").DataConnection)
        Controller.RemoveCache("CC-2")
        Assert.StartsWith("user id=u;password=p;host=second;", Controller.GetConnectionContext("CC-2").DataConnection)
        ' An unknown code gives Nothing.
        Assert.Null(Controller.GetConnectionContext("CC-unknown"))
    End Sub
End Class
