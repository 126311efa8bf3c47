Namespace Configuration

    ''' <summary>
    ''' A backend file read back: the backend server and its decrypted connection details.
    ''' </summary>
    Public Class ContextManagerConnectionFile

        Public Property BackendServer As String

        Public Property Connection As BusinessEntities.ConnectionString

    End Class

End Namespace
