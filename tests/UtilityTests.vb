''' <summary>
''' Checks the helpers around the backend: ACT3ChilkatEncryption, node encryption and plain node
''' editing in XML files, Base64 of a certificate file, machine and service names, and
''' ConnectionStringUtil. ConnectionStringUtil reads stored connection information with a key and
''' formats it for each database provider. The tests that encrypt set the shared
''' Chilkat.Crypt2.OpenedByTest flag themselves, because encryption returns an empty string while it
''' is False and tests may run in any order. Info builds a DataServerDto whose ConnectionInfo comes
''' from GenerateConnectionString with the same Key, so ConnectionStringUtil(Key) can read it back.
''' </summary>
Public Class UtilityTests
    Private Const Key = "utility-master-key"

    Private Shared Function Info(provider As DataBaseProviderEnum, cs As ConnectionString) As DataServerDto
        Return New DataServerDto With {.FK_DataBaseProvider = provider, .ConnectionInfo = ContextManagerController.GenerateConnectionString(cs, Key)}
    End Function

    <Fact>
    Public Sub EncryptionIsClosedAsShipped()
        Chilkat.Crypt2.OpenedByTest = False
        ' With the flag False, Encrypt returns an empty string instead of cipher text.
        Assert.Equal("", ACT3ChilkatEncryption.Encrypt("text", Key))
    End Sub

    <Fact>
    Public Sub EncryptedTextDecryptsWithItsKey()
        Chilkat.Crypt2.OpenedByTest = True
        Dim cipher = ACT3ChilkatEncryption.Encrypt("text é", Key)
        Assert.NotEqual("text é", cipher)
        Assert.Equal("text é", ACT3ChilkatEncryption.Decrypt(cipher, Key))
    End Sub

    <Fact>
    Public Sub NodeHelperEncryptsNodeInFile()
        Chilkat.Crypt2.OpenedByTest = True
        Dim file = Path.GetTempFileName()
        ACT3XMLManager.CreateXMLBackendFile(file, "secret", "SQL")
        ' EncryptNode returns the cipher text and also writes it into the node, and DecryptNode
        ' reads it back to the original value.
        Dim cipher = New ACT3NodeHelper().EncryptNode(file, "ConnectionString", Key)
        Assert.Equal(cipher, ACT3XMLManager.GetElementValue(file, "ConnectionString"))
        Assert.Equal("secret", New ACT3NodeHelper().DecryptNode(file, "ConnectionString", Key))
        ' A node missing from the file gives an empty string.
        Assert.Equal("", New ACT3NodeHelper().EncryptNode(file, "Missing", Key))
    End Sub

    <Fact>
    Public Sub XmlManagerCreatesAddsReadsAndUpdatesNodes()
        Dim file = Path.GetTempFileName()
        Assert.True(ACT3XMLManager.CreateXMLFile(file, "Node", "a"))
        ' AddValueInNode appends to the node text, so a then b gives ab, whereas UpdateNodeValue
        ' replaces the text.
        Assert.True(ACT3XMLManager.AddValueInNode(file, "Node", "b"))
        Assert.Equal("ab", ACT3XMLManager.GetElementValue(file, "Node"))
        ACT3XMLManager.UpdateNodeValue(file, "Node", "c")
        Assert.Equal("c", ACT3XMLManager.GetElementValue(file, "Node"))
        ' A missing file or node gives False from AddValueInNode and Nothing from UpdateNodeValue,
        ' and the stored value is left unchanged.
        Assert.False(ACT3XMLManager.AddValueInNode(file & ".none", "Node", "d"))
        Assert.False(ACT3XMLManager.AddValueInNode(file, "Missing", "d"))
        Assert.Null(ACT3XMLManager.UpdateNodeValue(file, "Missing", "d"))
        Assert.Equal("c", ACT3XMLManager.GetElementValue(file, "Node"))
    End Sub

    <Fact>
    Public Sub Base64OfCertificateFile()
        Dim file = Path.GetTempFileName()
        Dim pair = RSA.Create()
        ' Builds a self-signed certificate with a throwaway RSA key, so the file holds real
        ' certificate bytes.
        Dim raw = New Mono.Security.X509.X509CertificateBuilder With {.SerialNumber = {1}, .IssuerName = "CN=test", .SubjectName = "CN=test",
            .NotBefore = Date.Now, .NotAfter = Date.Now.AddDays(1), .SubjectPublicKey = pair}.Sign(pair)
        IO.File.WriteAllBytes(file, raw)
        Assert.Equal(Convert.ToBase64String(raw), ACT3Base64.GetEncodedValue(file))
        ' A missing file yields this message text rather than an exception.
        Assert.Equal("The certificate file doesn't exist", ACT3Base64.GetEncodedValue(file & ".none"))
    End Sub

    <Fact>
    Public Sub ServiceProcessHelperNamesComputerAndNoService()
        Assert.Equal(Environment.MachineName, ServiceProcessHelper.GetComputerName())
        ' The test process is not a service, so the name comes back null or empty.
        Assert.True(String.IsNullOrEmpty(ServiceProcessHelper.GetServiceName()))
    End Sub

    <Fact>
    Public Sub ConnectionStringsForEachProvider()
        Chilkat.Crypt2.OpenedByTest = True
        Dim cs = New ConnectionString With {.Host = "h", .DataBase = "d", .UserName = "u", .Password = "p", .Port = "1", .ConnectionTimeOut = "30"}
        Dim util = New ConnectionStringUtil(Key) With {.ApplicationName = "App"}
        ' The SQL Server text includes the timeout from ConnectionTimeOut, fixed security,
        ' encryption and certificate settings, and the ApplicationName given to the util.
        Assert.Equal("data source=h;initial catalog=d;user id=u;password=p;Connection Timeout=30; integrated security=False; encrypt=False;trustServerCertificate=False;Application Name=App",
                     util.GetConnectionStringFromEntity(cs, DataBaseProviderEnum.SqlServer))
        Dim server = Info(DataBaseProviderEnum.PostgreSql, cs)
        server.ReportingConnectionInfo = ContextManagerController.GenerateConnectionString(New ConnectionString With {.Host = "r", .DataBase = "d", .UserName = "u", .Password = "p", .Port = "1"}, Key)
        ' The Reporting type reads ReportingConnectionInfo instead of ConnectionInfo, so only the
        ' host changes from h to r.
        Assert.Equal("user id=u;password=p;host=h;port=1;database=d", util.GetConnectionStringFromDataServer(server, ConnectionTypeEnum.Default))
        Assert.Equal("user id=u;password=p;host=r;port=1;database=d", util.GetConnectionStringFromDataServer(server, ConnectionTypeEnum.Reporting))
        ' An image server on MySql uses uid and pwd keys and adds persistsecurityinfo and SslMode.
        Assert.Equal("uid=u;pwd=p;server=h;port=1;database=d;persistsecurityinfo=True;SslMode=none",
                     util.GetConnectionStringFromImageServer(New ImageServerDto With {.FK_DataBaseProvider = DataBaseProviderEnum.MySql, .ConnectionInfo = server.ConnectionInfo}, ConnectionTypeEnum.Default))
        Assert.StartsWith("data source=h;", util.GetConnectionStringFromInternetServer(New InternetServerDto With {.FK_DataBaseProvider = DataBaseProviderEnum.Azure, .ConnectionInfo = server.ConnectionInfo}, ConnectionTypeEnum.Default))
    End Sub

    <Fact>
    Public Sub ConnectionStringsAreEmptyWhenAPartIsMissing()
        Chilkat.Crypt2.OpenedByTest = True
        Dim noPort = New ConnectionString With {.Host = "h", .DataBase = "d", .UserName = "u", .Password = "p", .ConnectionTimeOut = "30"}
        Dim util = New ConnectionStringUtil(Key)
        ' PostgreSql needs a port, so noPort gives an empty string. SQL Server also gives an empty
        ' string when the database and credentials are absent.
        Assert.Equal("", util.GetConnectionStringFromEntity(noPort, DataBaseProviderEnum.PostgreSql))
        Assert.Equal("", util.GetConnectionStringFromEntity(New ConnectionString With {.Host = "h", .Port = "1"}, DataBaseProviderEnum.SqlServer))
        Assert.Equal("", util.GetConnectionStringFromDataServer(Info(DataBaseProviderEnum.MySql, noPort), ConnectionTypeEnum.Default))
        ' This server has no ReportingConnectionInfo, so the Reporting text is empty.
        Assert.Equal("", util.GetConnectionStringFromDataServer(Info(DataBaseProviderEnum.SqlServer, noPort), ConnectionTypeEnum.Reporting))
        ' A util built with an empty key gives an empty string for ConnectionInfo written with
        ' Key.
        Assert.Equal("", New ConnectionStringUtil("").GetConnectionStringFromDataServer(Info(DataBaseProviderEnum.SqlServer, noPort), ConnectionTypeEnum.Default))
        ' The SQL Server text needs no port, so the same noPort data gives a non-empty string with
        ' the right key.
        Assert.NotEqual("", util.GetConnectionStringFromDataServer(Info(DataBaseProviderEnum.SqlServer, noPort), ConnectionTypeEnum.Default))
    End Sub
End Class
