Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Controller

Namespace Configuration.Service

    Public Class ACT3ServiceConfigurator
        Implements IServiceConfigurator

        Private ConfigFileName As String
        Private MasterKey As String

        Public Sub New(ByVal configFileName As String, ByVal masterKey As String)
            Me.ConfigFileName = configFileName
            Me.MasterKey = masterKey
        End Sub

        Public Function GetConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration, ByVal wsHttpEndpoint As System.Type, Optional ByVal streamingEndpoint As EndpointObject = Nothing, Optional ByVal updaterEndpoint As EndpointObject = Nothing) As System.ServiceModel.ServiceConfiguration Implements IServiceConfigurator.GetConfiguration
            Throw New NotImplementedException()
        End Function

        Public Function GetDefaultConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration, ByVal wsHttpEndpoint As System.Type) As System.ServiceModel.ServiceConfiguration Implements IServiceConfigurator.GetDefaultConfiguration
            Throw New NotImplementedException()
        End Function

        Public Function GetContextManagerServiceConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration, ByVal wsHttpEndpoint As System.Type) As System.ServiceModel.ServiceConfiguration Implements IServiceConfigurator.GetContextManagerServiceConfiguration
            Throw New NotImplementedException()
        End Function

        Public Function GetServiceConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration, ByVal configurationName As String, ByVal controller As ContextManagerController) As ServiceConfigurationEntity
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
