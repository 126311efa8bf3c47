Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Controller

Namespace Configuration.Service

    ''' <summary>
    ''' Applies a stored ServiceConfigurationEntity to the ServiceConfiguration a WCF host hands in.
    ''' </summary>
    Public Class ACT3ServiceConfigurator
        Implements IServiceConfigurator

        ''' <summary>
        ''' The config file name and master key are passed to every ManagerServiceConfiguration
        ''' built here, and to the validators.
        ''' </summary>
        Private ConfigFileName As String
        Private MasterKey As String

        Public Sub New(ByVal configFileName As String, ByVal masterKey As String)
            Me.ConfigFileName = configFileName
            Me.MasterKey = masterKey
        End Sub

#Region "Public Methods"

        ''' <summary>
        ''' The default configuration, checked by ACT3UsernamePasswordValidator, with the streaming and
        ''' updater endpoints when given.
        ''' </summary>
        Public Function GetConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration, ByVal wsHttpEndpoint As System.Type, Optional ByVal streamingEndpoint As EndpointObject = Nothing, Optional ByVal updaterEndpoint As EndpointObject = Nothing) As System.ServiceModel.ServiceConfiguration Implements IServiceConfigurator.GetConfiguration

            Dim manager As Managers.ManagerServiceConfiguration = Nothing
            Dim serviceConfig As ServiceConfigurationEntity = Nothing

            Try

                ' A new manager is built on each call, so the stored default configuration is read
                ' again every time.
                manager = New Managers.ManagerServiceConfiguration(ConfigFileName, MasterKey)
                serviceConfig = manager.GetDefaultServiceConfiguration()

                ApplyConfiguration(config, serviceConfig, wsHttpEndpoint, New Security.Authentication.ACT3UsernamePasswordValidator(ConfigFileName, MasterKey))

                ' The extra endpoints are added after ApplyConfiguration. They keep their own
                ' Binding objects but share the behaviours and credentials set there, and each
                ' endpoint's address is its EndpointName.
                If streamingEndpoint IsNot Nothing Then config.AddServiceEndpoint(streamingEndpoint.Contract, streamingEndpoint.Binding, streamingEndpoint.EndpointName)
                If updaterEndpoint IsNot Nothing Then config.AddServiceEndpoint(updaterEndpoint.Contract, updaterEndpoint.Binding, updaterEndpoint.EndpointName)

            Catch ex As Exception
                Throw ex
            End Try

            ' The same ServiceConfiguration that was handed in is returned, now changed in place.
            Return config
        End Function

        Public Function GetDefaultConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration, ByVal wsHttpEndpoint As System.Type) As System.ServiceModel.ServiceConfiguration Implements IServiceConfigurator.GetDefaultConfiguration
            ' Same as GetConfiguration with no streaming or updater endpoint.
            Return GetConfiguration(config, wsHttpEndpoint)
        End Function

        ''' <summary>
        ''' The default configuration, checked by ACT3ServiceConfiguratorPasswordValidator.
        ''' </summary>
        Public Function GetContextManagerServiceConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration, ByVal wsHttpEndpoint As System.Type) As System.ServiceModel.ServiceConfiguration Implements IServiceConfigurator.GetContextManagerServiceConfiguration

            Dim manager As Managers.ManagerServiceConfiguration = Nothing
            Dim serviceConfig As ServiceConfigurationEntity = Nothing

            Try

                manager = New Managers.ManagerServiceConfiguration(ConfigFileName, MasterKey)
                serviceConfig = manager.GetDefaultServiceConfiguration()

                ' Differs from GetConfiguration only in the validator, which is built from the
                ' master key alone. No extra endpoints are added.
                ApplyConfiguration(config, serviceConfig, wsHttpEndpoint, New Security.Authentication.ACT3ServiceConfiguratorPasswordValidator(MasterKey))

            Catch ex As Exception
                Throw ex
            End Try

            Return config
        End Function

        ''' <summary>
        ''' Applies the named configuration (behaviours and credentials; no endpoint, as no contract is
        ''' given) and returns it; Nothing when no configuration has that name.
        ''' </summary>
        Public Function GetServiceConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration, ByVal configurationName As String, ByVal controller As ContextManagerController) As ServiceConfigurationEntity

            Dim manager As Managers.ManagerServiceConfiguration = Nothing
            Dim serviceConfig As ServiceConfigurationEntity = Nothing

            Try

                ' This manager also gets the caller's controller, unlike the two methods above.
                manager = New Managers.ManagerServiceConfiguration(ConfigFileName, MasterKey, controller)
                serviceConfig = manager.GetServiceConfiguration(configurationName)
                ' An unknown name returns before anything is applied, so config is left untouched.
                If serviceConfig Is Nothing Then Return Nothing

                ' Nothing is passed as the contract, so ApplyConfiguration adds no endpoint and
                ' sets only behaviours and credentials.
                ApplyConfiguration(config, serviceConfig, Nothing, New Security.Authentication.ACT3UsernamePasswordValidator(ConfigFileName, MasterKey))

            Catch ex As Exception
                Throw ex
            End Try

            Return serviceConfig
        End Function

#End Region

#Region "Private Methods"

        Private Sub ApplyConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration, ByVal serviceConfig As ServiceConfigurationEntity, ByVal wsHttpEndpoint As System.Type, ByVal validator As System.IdentityModel.Selectors.UserNamePasswordValidator)

            ' The stored number is cast to BindingType. A value outside the enum falls to Case
            ' Else in CreateBinding and in GetSecurityMode, giving a WSHttpBinding with message
            ' security.
            Dim bindingKind As BindingType = CType(serviceConfig.BindingType, BindingType)
            Dim metadata As System.ServiceModel.Description.ServiceMetadataBehavior
            Dim debug As System.ServiceModel.Description.ServiceDebugBehavior

            ' An empty address puts the endpoint at the host's base address.
            If wsHttpEndpoint IsNot Nothing Then config.AddServiceEndpoint(wsHttpEndpoint, CreateBinding(bindingKind, serviceConfig), String.Empty)

            ' An existing behaviour is reused rather than added again, since the description's
            ' behaviour collection rejects a second behaviour of the same type.
            metadata = config.Description.Behaviors.Find(Of System.ServiceModel.Description.ServiceMetadataBehavior)()
            If metadata Is Nothing Then
                metadata = New System.ServiceModel.Description.ServiceMetadataBehavior()
                config.Description.Behaviors.Add(metadata)
            End If
            ' Metadata is published over HTTP GET for Http and Tcp, and over HTTPS GET for Https
            ' and SSLOnly. For example, Tcp with ShowMetadata true gives HttpGetEnabled true and
            ' HttpsGetEnabled false. ShowMetadata false turns both off.
            metadata.HttpGetEnabled = serviceConfig.ShowMetadata AndAlso (bindingKind = BindingType.Http OrElse bindingKind = BindingType.Tcp)
            metadata.HttpsGetEnabled = serviceConfig.ShowMetadata AndAlso (bindingKind = BindingType.Https OrElse bindingKind = BindingType.SSLOnly)

            debug = config.Description.Behaviors.Find(Of System.ServiceModel.Description.ServiceDebugBehavior)()
            If debug Is Nothing Then
                debug = New System.ServiceModel.Description.ServiceDebugBehavior()
                config.Description.Behaviors.Add(debug)
            End If
            ' When DebugMode is set, exception details are sent to clients inside faults.
            debug.IncludeExceptionDetailInFaults = serviceConfig.DebugMode

            ' Custom mode makes WCF check user names and passwords with the validator given here.
            config.Credentials.UserNameAuthentication.UserNamePasswordValidationMode = System.ServiceModel.Security.UserNamePasswordValidationMode.Custom
            config.Credentials.UserNameAuthentication.CustomUserNamePasswordValidator = validator

            ' A certificate is set only when a serial number is stored. It is looked up by that
            ' serial number in the local machine's personal store.
            If Not String.IsNullOrEmpty(serviceConfig.CertificateSerialNumber) Then
                config.Credentials.ServiceCertificate.SetCertificate(System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine,
                                                                     System.Security.Cryptography.X509Certificates.StoreName.My,
                                                                     System.Security.Cryptography.X509Certificates.X509FindType.FindBySerialNumber,
                                                                     serviceConfig.CertificateSerialNumber)
            End If

        End Sub

        ''' <summary>
        ''' Http: message security; Https: transport with message credential; SSLOnly: transport only;
        ''' Tcp: a NetTcpBinding with transport and message credential. Clients sign in by user name.
        ''' </summary>
        Private Function CreateBinding(ByVal bindingKind As BindingType, ByVal serviceConfig As ServiceConfigurationEntity) As System.ServiceModel.Channels.Binding

            Dim binding As System.ServiceModel.Channels.Binding = Nothing

            Select Case bindingKind
                Case BindingType.Tcp
                    ' Tcp always uses TransportWithMessageCredential; GetSecurityMode is not
                    ' consulted for it.
                    Dim tcpBinding As New System.ServiceModel.NetTcpBinding(System.ServiceModel.SecurityMode.TransportWithMessageCredential)
                    tcpBinding.Security.Message.ClientCredentialType = System.ServiceModel.MessageCredentialType.UserName
                    ' Mono's NetTcpBinding has no ReliableSession.
                    If tcpBinding.ReliableSession IsNot Nothing Then tcpBinding.ReliableSession.InactivityTimeout = serviceConfig.InactivitySessionTimeOut
                    binding = tcpBinding
                Case Else
                    Dim wsBinding As New System.ServiceModel.WSHttpBinding(GetSecurityMode(bindingKind))
                    wsBinding.Security.Message.ClientCredentialType = System.ServiceModel.MessageCredentialType.UserName
                    ' The inactivity timeout comes from the stored entity for both binding kinds.
                    wsBinding.ReliableSession.InactivityTimeout = serviceConfig.InactivitySessionTimeOut
                    binding = wsBinding
            End Select

            ' The receive and send timeouts are set through the common Binding base, so they apply
            ' to whichever binding was built.
            binding.ReceiveTimeout = serviceConfig.ReceiveTimeOut
            binding.SendTimeout = serviceConfig.SendTimeOut

            Return binding
        End Function

        ''' <summary>
        ''' Http, and any value not listed, maps to message security.
        ''' </summary>
        Private Function GetSecurityMode(ByVal bindingKind As BindingType) As System.ServiceModel.SecurityMode
            Select Case bindingKind
                Case BindingType.Https
                    Return System.ServiceModel.SecurityMode.TransportWithMessageCredential
                Case BindingType.SSLOnly
                    Return System.ServiceModel.SecurityMode.Transport
                Case Else
                    Return System.ServiceModel.SecurityMode.Message
            End Select
        End Function

#End Region

    End Class

End Namespace
