' Stand-in for System.ServiceModel.ServiceConfiguration, which Mono's WCF lacks. The WCF host
' hands it in around its ServiceHost; it carries only the members that ACT3ServiceConfigurator
' calls, handed on to that host.
Namespace System.ServiceModel
    Public Class ServiceConfiguration

        Private ReadOnly Host As ServiceHostBase

        Public Sub New(host As ServiceHostBase)
            Me.Host = host
        End Sub

        Public ReadOnly Property Description As Description.ServiceDescription
            Get
                Return Host.Description
            End Get
        End Property

        Public ReadOnly Property Credentials As Description.ServiceCredentials
            Get
                Return Host.Credentials
            End Get
        End Property

        ''' <summary>
        ''' Adds an endpoint for the contract at an address relative to the host's base addresses.
        ''' </summary>
        Public Function AddServiceEndpoint(contractType As Type, binding As Channels.Binding, address As String) As Description.ServiceEndpoint
            Return Host.AddServiceEndpoint(Global.System.ServiceModel.Description.ContractDescription.GetContract(contractType).ConfigurationName, binding, address)
        End Function

    End Class
End Namespace
