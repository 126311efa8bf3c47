' Stand-in for System.ServiceModel.ServiceConfiguration, which Mono's WCF lacks. The WCF host
' hands it in around its ServiceHost; it carries only the members that ACT3ServiceConfigurator
' calls, handed on to that host.
Namespace System.ServiceModel
    Public Class ServiceConfiguration

        Private ReadOnly Host As ServiceHostBase

        Public Sub New(host As ServiceHostBase)
            Me.Host = host
        End Sub

    End Class
End Namespace
