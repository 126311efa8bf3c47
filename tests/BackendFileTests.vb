''' <summary>
''' Checks that a backend file of connection settings, read with a master key, round-trips through
''' ContextManagerController and its validators against a real PostgreSQL database. xUnit builds a
''' new instance for each test, so the constructor rewrites the file to point at the fixture
''' database before every test. Tests that overwrite the file with other backends, or delete it,
''' rely on that rewrite. Opening a controller from the file also sets the shared ConnectionContext
''' backend, so a test that moves it elsewhere calls Db.Use() to restore it.
''' </summary>
Public Class BackendFileTests
    Implements IClassFixture(Of PostgreSqlDatabase)

    Private Const Key = "backend-master-key", File = "backendfiletests.xml"
    Private ReadOnly Db As PostgreSqlDatabase, Direct As ContextManagerController

    Public Sub New(database As PostgreSqlDatabase)
        Chilkat.Crypt2.OpenedByTest = True
        Db = database
        ' Direct reaches the database through the connection string itself, not the file, so rows
        ' it adds show whether a controller opened from the file reaches the same database.
        Direct = New ContextManagerController(database.Use(), Key, CType(Nothing, CompanyDto))
        ' The BillingCode BF-1 written here is what WrittenFilesAreReadBack expects back from
        ' GetDefaultBillingCode.
        ContextManagerController.SaveConfigurationFile(New ConnectionString With {.Host = Db.Host, .Port = Db.Port, .UserName = Db.User, .Password = Db.Password, .DataBase = Db.Name, .BillingCode = "BF-1"},
                                                       BackendTypeEnum.PostgreSQL, File, Key)
    End Sub

    <Fact>
    Public Sub ConstructorsOpenTheDatabaseOfTheBackendFile()
        Direct.AddCompany(New CompanyDto With {.Name = "Opened", .Active = True})
        For Each open As Func(Of ContextManagerController) In {
                Function() New ContextManagerController(File, Key),
                Function() New ContextManagerController(Environment.CurrentDirectory, File, Key),
                Function() New ContextManagerController(New ContextManagerConfig With {.XmlConfigName = File, .MasterKey = Key})}
            ' Set to SQL first, so the PostgreSQL assertion below can only pass if opening the
            ' file set the backend.
            ContextManagerConnectionContext.ConnectionContext.ConnectionBackend = BackendTypeEnum.SQL
            Dim controller = open()
            Assert.Equal(BackendTypeEnum.PostgreSQL, ContextManagerConnectionContext.ConnectionContext.ConnectionBackend)
            ' The file gives back exactly the fixture's Npgsql-style string, not merely some
            ' string to the same server.
            Assert.Equal(Db.ConnectionString, controller.ConnString)
            Assert.Contains(controller.GetAllCompanies(), Function(c) c.Name = "Opened")
        Next
    End Sub

    <Fact>
    Public Sub BackendNamesSetTheirBackend()
        Dim cs = ContextManagerController.GenerateConnectionString(New ConnectionString With {.Host = "h", .Port = "1", .UserName = "u", .Password = "p", .DataBase = "d", .ConnectionTimeOut = "5"}, Key)
        For Each backend In {"", "SQL", "MySQL", "Azure"}
            Call New ContextManagerController(Key).CreateXMLBackendFile(File, cs, backend)
            Dim controller = New ContextManagerController(File, Key)
            ' An empty backend name falls back to SQL; the other names map to the enum name,
            ' compared without regard to case.
            Assert.Equal(If(backend = "", "SQL", backend), ContextManagerConnectionContext.ConnectionContext.ConnectionBackend.ToString(), ignoreCase:=True)
            ' Only MySQL gets the uid/pwd/server form; SQL, the empty name and Azure all get the
            ' data source form.
            Assert.StartsWith(If(backend = "MySQL", "uid=u;pwd=p;server=h;", "data source=h;"), controller.ConnString)
        Next
        ' Each open above moved the shared context to another backend, so the fixture's PostgreSQL
        ' settings are put back.
        Db.Use()
    End Sub

    <Fact>
    Public Sub WrittenFilesAreReadBack()
        Dim controller = New ContextManagerController(File, Key)
        Assert.Equal("BF-1", controller.GetDefaultBillingCode())
        ' The fifth argument is a folder, so the MySQL copy goes to the temp folder and the file
        ' in the working folder stays PostgreSQL.
        ContextManagerController.SaveConfigurationFile(controller.ConnectionStringObject, BackendTypeEnum.MySql, File, Key, Path.GetTempPath())
        Dim read = controller.GetContextManagerConnectionFile(Path.Combine(Path.GetTempPath(), File))
        Assert.Equal("MySQL", read.BackendServer)
        Assert.Equal(Db.Name, read.Connection.DataBase)
        Dim cipher = ContextManagerController.GenerateConnectionString(read.Connection, Key), other = Path.GetTempFileName()
        Dim content = controller.CreateFileContent(cipher, "")
        ' An empty backend name gives SQL here too, as it does in CreateXMLBackendFile.
        Assert.Equal("SQL", controller.GetContextManagerConnectionFileFromContent(content).BackendServer)
        Assert.True(controller.CreateFile(other, "ConnectionString", cipher))
        Dim serialized = controller.ReadDefaultFile(File, Key).SerializedServerInfo
        ' The file says PostgreSQL and the content says SQL, yet the serialized info matches, so
        ' it does not depend on the backend name.
        Assert.Equal(serialized, controller.ReadBackendFileFromContent(content, Key).SerializedServerInfo)
        Assert.Equal(serialized, controller.ReadFile(other, "ConnectionString", Key))
    End Sub

    <Fact>
    Public Sub BadFilesAreRefused()
        Assert.ThrowsAny(Of Exception)(Function() New ContextManagerController(File, "another-key"))
        Dim controller = New ContextManagerController(Key)
        Assert.Throws(Of FileNotFoundException)(Function() controller.ReadDefaultFile("missing-backendfiletests.xml", Key))
        ' An empty string, not only Nothing, is refused with ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() controller.ReadBackendFileFromContent("", Key))
    End Sub

    <Fact>
    Public Sub BillingCertificateIsValidated()
        Direct.AddCompany(New CompanyDto With {.Name = "Billed", .BillingIdentifier = "BF-2", .AesHash = "hash", .Active = True})
        Dim controller = New ContextManagerController(File, Key)
        Assert.True(controller.ValidateBillingCertificate("BF-2", "hash"))
        Assert.False(controller.ValidateBillingCertificate("BF-2", "other"))
        Dim validator = New ACT3UsernamePasswordValidator(File, Key)
        validator.Validate("BF-2", "hash")
        ' Validate reports a bad password by throwing FaultException rather than by returning a
        ' value.
        Assert.Throws(Of FaultException)(Sub() validator.Validate("BF-2", "other"))
        Assert.Throws(Of ArgumentNullException)(Sub() validator.Validate("", ""))
        IO.File.Delete(File)
        ' This still passes with the file deleted, so the validator does not reread the file on
        ' each call; the next test's constructor writes the file again.
        validator.Validate("BF-2", "hash")
        Dim configurator = New ACT3ServiceConfiguratorPasswordValidator(Key)
        Assert.Throws(Of FaultException)(Sub() configurator.Validate("Tier3UserServiceConfigurator", "wrong"))
        configurator.Validate("Tier3UserServiceConfigurator", "<SERVICE_CONFIGURATOR_PASSWORD>")
    End Sub
End Class
