Namespace Configuration

    ''' <summary>
    ''' What a service needs to open a ContextManagerController from its backend file.
    ''' </summary>
    Public Class ContextManagerConfig

        Public Property XmlConfigName As String

        Public Property MasterKey As String

        Public Property ApplicationName As String

    End Class

End Namespace
