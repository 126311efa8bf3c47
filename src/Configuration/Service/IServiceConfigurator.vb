Imports System.ServiceModel


Namespace Configuration.Service

    ''' <summary>
    ''' Describes one service endpoint as a name, a contract type and a binding. It is visible only
    ''' inside this assembly.
    ''' </summary>
    Friend Interface IEndpointObject

        Property EndpointName() As String
        Property Contract() As System.Type
        Property Binding() As System.ServiceModel.Channels.Binding

    End Interface

    Public Enum BindingType
        Http
        Https
        SSLOnly
        Tcp
    End Enum

    ''' <summary>
    ''' Builds a WCF ServiceConfiguration from a configuration passed in, using the contract type
    ''' given for the main endpoint.
    ''' </summary>
    Public Interface IServiceConfigurator

        ''' <summary>
        ''' The streaming and updater endpoints are optional and default to Nothing, so a caller can
        ''' pass just the configuration and the main contract type.
        ''' </summary>
        Function GetConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration,
                                  ByVal wsHttpEndpoint As System.Type,
                                  Optional ByVal streamingEndpoint As EndpointObject = Nothing,
                                  Optional ByVal updaterEndpoint As EndpointObject = Nothing) As System.ServiceModel.ServiceConfiguration

        ''' <summary>
        ''' Has the same parameters as GetContextManagerServiceConfiguration; the two differ only by
        ''' name.
        ''' </summary>
        Function GetDefaultConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration,
                                         ByVal wsHttpEndpoint As System.Type) As System.ServiceModel.ServiceConfiguration


        Function GetContextManagerServiceConfiguration(ByVal config As System.ServiceModel.ServiceConfiguration,
                                         ByVal wsHttpEndpoint As System.Type) As System.ServiceModel.ServiceConfiguration

    End Interface
End Namespace
