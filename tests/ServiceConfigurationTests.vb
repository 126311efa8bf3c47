''' <summary>
''' Checks how ContextManagerController builds a WCF ServiceHost from service settings that
''' ManagerServiceConfiguration keeps in a backend file opened with a key. IEchoService and
''' EchoService are a minimal contract and implementation to host. Each test stores a
''' ServiceConfigurationEntity through Manager, passes a ServiceConfiguration wrapping Host to one
''' of the controller's Get methods, and then inspects the endpoints, bindings, behaviors and
''' validator left on Host. The constructor must write the backend file before Controller is
''' created, because Controller opens it by name and key. Manager and Controller share that file, so
''' settings saved by one are read by the other.
''' </summary>
<ServiceContract>
Public Interface IEchoService
    <OperationContract>
    Function Echo(text As String) As String
End Interface

Public Class EchoService
    Implements IEchoService

    Public Function Echo(text As String) As String Implements IEchoService.Echo
        Return text
    End Function
End Class

''' <summary>
''' The tests play the WCF host, a Mono ServiceHost for IEchoService handed in through a
''' ServiceConfiguration, with the controller opened from a backend file.
''' </summary>
Public Class ServiceConfigurationTests
    Implements IClassFixture(Of PostgreSqlDatabase)

    ''' <summary>
    ''' Both Manager and Controller open this file with Key, and the tests store their settings in
    ''' it.
    ''' </summary>
    Private Const FileName As String = "service-configuration-tests.xml"
    Private Const Key As String = "service-master-key"
    Private ReadOnly Controller As ContextManagerController
    Private ReadOnly Manager As New ManagerServiceConfiguration(FileName, Key)
    ''' <summary>
    ''' Each test gets a fresh host with an http and a net.tcp base address, and the endpoint paths
    ''' the tests check come from these addresses.
    ''' </summary>
    Private ReadOnly Host As New ServiceHost(GetType(EchoService), New Uri("http://localhost:8731/echo"), New Uri("net.tcp://localhost:8732/echo"))

    Public Sub New(database As PostgreSqlDatabase)
        ' This flag is shared by all tests, and while it is False ACT3ChilkatEncryption.Encrypt
        ' returns an empty string, so it is set before the file is saved with Key.
        Chilkat.Crypt2.OpenedByTest = True
        ' Points the backend file at the fixture's PostgreSQL database, so the controller calls
        ' below reach it.
        ContextManagerController.SaveConfigurationFile(New ConnectionString With {.Host = database.Host, .Port = database.Port, .UserName = database.User, .Password = database.Password, .DataBase = database.Name}, BackendTypeEnum.PostgreSQL, FileName, Key)
        Controller = New ContextManagerController(FileName, Key)
    End Sub

    ''' <summary>
    ''' Saves the entity under name and fails the test unless the save reports success. The fixed
    ''' timeouts of 2, 3 and 4 minutes let tests tell the receive, send and inactivity settings
    ''' apart on the binding.
    ''' </summary>
    Private Function Store(name As String, showMetadata As Boolean, debugMode As Boolean, Optional binding As BindingType = BindingType.Http) As ServiceConfigurationEntity
        Dim entity As New ServiceConfigurationEntity With {.ServiceDescription = name, .ShowMetadata = showMetadata, .DebugMode = debugMode, .BindingType = binding,
            .ReceiveTimeOut = TimeSpan.FromMinutes(2), .SendTimeOut = TimeSpan.FromMinutes(3), .InactivitySessionTimeOut = TimeSpan.FromMinutes(4)}
        Assert.True(Manager.SaveServiceConfiguration(entity, name))
        Return entity
    End Function

    ''' <summary>
    ''' Typed Object because the validator class differs between the default and the context manager
    ''' configurations.
    ''' </summary>
    Private Function Validator() As Object
        Return Host.Credentials.UserNameAuthentication.CustomUserNamePasswordValidator
    End Function

    <Fact>
    Public Sub DefaultConfigurationAppliesStoredEntityToHost()
        Store(ManagerServiceConfiguration.DefaultConfigurationName, True, True)

        ' With BindingType.Http the stored entity gives one WSHttpBinding endpoint with message
        ' security. Its receive, send and reliable-session inactivity timeouts come from the
        ' entity, ShowMetadata and DebugMode set the metadata and debug behaviors, and user name
        ' validation is custom.
        Controller.GetDefaultConfiguration(New ServiceConfiguration(Host), GetType(IEchoService))

        Dim endpoint = Assert.Single(Host.Description.Endpoints)
        Assert.Equal(GetType(IEchoService), endpoint.Contract.ContractType)
        Dim binding = Assert.IsType(Of WSHttpBinding)(endpoint.Binding)
        Assert.Equal(SecurityMode.Message, binding.Security.Mode)
        Assert.Equal(TimeSpan.FromMinutes(2), binding.ReceiveTimeout)
        Assert.Equal(TimeSpan.FromMinutes(3), binding.SendTimeout)
        Assert.Equal(TimeSpan.FromMinutes(4), binding.ReliableSession.InactivityTimeout)
        Assert.True(Host.Description.Behaviors.Find(Of ServiceMetadataBehavior)().HttpGetEnabled)
        Assert.True(Host.Description.Behaviors.Find(Of ServiceDebugBehavior)().IncludeExceptionDetailInFaults)
        Assert.Equal(Security.UserNamePasswordValidationMode.Custom, Host.Credentials.UserNameAuthentication.UserNamePasswordValidationMode)
        Assert.IsType(Of BusinessLogic.Security.Authentication.ACT3UsernamePasswordValidator)(Validator())
    End Sub

    <Fact>
    Public Sub ConfigurationAddsStreamingAndUpdaterEndpointsWhenGiven()
        Store(ManagerServiceConfiguration.DefaultConfigurationName, True, True)
        Dim streaming As New EndpointObject With {.EndpointName = "streaming", .Contract = GetType(IEchoService), .Binding = New BasicHttpBinding With {.TransferMode = TransferMode.Streamed}}
        Dim updater As New EndpointObject With {.EndpointName = "updater", .Contract = GetType(IEchoService), .Binding = New BasicHttpBinding}

        ' The streaming and updater endpoints are added after the main one, in that order, at
        ' their EndpointName under the base address, and they keep the given binding objects
        ' themselves.
        Controller.GetConfiguration(New ServiceConfiguration(Host), GetType(IEchoService), streaming, updater)

        Assert.Equal({"/echo", "/echo/streaming", "/echo/updater"}, Host.Description.Endpoints.Select(Function(e) e.Address.Uri.AbsolutePath).ToArray())
        Assert.Same(streaming.Binding, Host.Description.Endpoints(1).Binding)
        Assert.Same(updater.Binding, Host.Description.Endpoints(2).Binding)
    End Sub

    <Fact>
    Public Sub ContextManagerConfigurationFollowsFlagsAndUsesConfiguratorValidator()
        Store(ManagerServiceConfiguration.DefaultConfigurationName, False, False, BindingType.Tcp)

        ' This variant follows the same entity flags but installs
        ' ACT3ServiceConfiguratorPasswordValidator. BindingType.Tcp gives a NetTcpBinding.
        Controller.GetContextManagerConfiguration(New ServiceConfiguration(Host), GetType(IEchoService))

        Dim binding = Assert.IsType(Of NetTcpBinding)(Assert.Single(Host.Description.Endpoints).Binding)
        Assert.Equal(TimeSpan.FromMinutes(2), binding.ReceiveTimeout)
        Assert.False(Host.Description.Behaviors.Find(Of ServiceMetadataBehavior)().HttpGetEnabled)
        Assert.False(Host.Description.Behaviors.Find(Of ServiceDebugBehavior)().IncludeExceptionDetailInFaults)
        Assert.IsType(Of BusinessLogic.Security.Authentication.ACT3ServiceConfiguratorPasswordValidator)(Validator())
    End Sub

    <Fact>
    Public Sub SavedConfigurationIsReadBackByNameAndUnknownNameGivesNothing()
        Store("OtherService", False, True)
        ' A second save under the same name replaces the first, so one entry remains and the
        ' values read back are those of this save.
        Dim saved = Store("OtherService", True, False, BindingType.Https)

        ' GetServiceConfiguration both returns the named entity and applies it to Host, and
        ' BindingType.Https turns on HttpsGetEnabled.
        Dim read = Controller.GetServiceConfiguration(New ServiceConfiguration(Host), "OtherService")

        Assert.Equal(1, Controller.GetAllConfigurationService().Where(Function(c) c.Name = "OtherService").Count())
        Assert.Equal(saved.ShowMetadata, read.ShowMetadata)
        Assert.Equal(saved.DebugMode, read.DebugMode)
        Assert.Equal(saved.BindingType, read.BindingType)
        Assert.Equal(saved.SendTimeOut, read.SendTimeOut)
        Assert.Equal(saved.InactivitySessionTimeOut, read.InactivitySessionTimeOut)
        Assert.True(Host.Description.Behaviors.Find(Of ServiceMetadataBehavior)().HttpsGetEnabled)
        Assert.IsType(Of BusinessLogic.Security.Authentication.ACT3UsernamePasswordValidator)(Validator())
        ' An unknown name gives Nothing from both the controller and the manager.
        Assert.Null(Controller.GetServiceConfiguration(New ServiceConfiguration(Host), "NoSuchService"))
        Assert.Null(Manager.GetServiceConfiguration("NoSuchService"))
    End Sub

    <Fact>
    Public Sub SaveConfigurationStoresDefaultEntityAndDataServer()
        Dim company = Controller.AddCompany(New CompanyDto With {.Name = "Acme", .BillingIdentifier = "SC-1", .Active = True})
        Dim repository As New Repositories.DataServerRepository(Controller.ConnString)
        ' The row starts without ConnectionInfo, and SaveConfiguration fills it in, as read back
        ' below.
        repository.Create(New DataServerDto With {.PK_DataServer = 6, .FK_Company = company.PK_Company, .Active = True})
        repository.SaveChanges()

        Controller.SaveConfiguration()

        Dim entity = Manager.GetDefaultServiceConfiguration()
        Assert.Equal("ACT3Service", entity.ServiceDescription)
        Assert.True(entity.ShowMetadata AndAlso entity.DebugMode)
        Assert.Equal(TimeSpan.FromMinutes(5), entity.ReceiveTimeOut)
        ' The stored ConnectionInfo decrypts with the same key used for the backend file.
        Dim info = BusinessLogic.Security.Encryption.ACT3ChilkatEncryption.Decrypt(Controller.GetDataServer(6).ConnectionInfo, Key)
        Assert.Contains("db-server.example", info)
        ' Its certificate is looked up, and it is not installed here.
        Assert.ThrowsAny(Of Exception)(Function() Controller.GetDefaultConfiguration(New ServiceConfiguration(Host), GetType(IEchoService)))
    End Sub
End Class
