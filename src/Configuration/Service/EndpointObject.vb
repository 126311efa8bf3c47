Namespace Configuration.Service

    ''' <summary>
    ''' An extra endpoint of a service: its address name, contract and binding.
    ''' </summary>
    Public Class EndpointObject
        Implements IEndpointObject

        Public Property EndpointName As String Implements IEndpointObject.EndpointName

        Public Property Contract As System.Type Implements IEndpointObject.Contract

        Public Property Binding As System.ServiceModel.Channels.Binding Implements IEndpointObject.Binding

    End Class

End Namespace
