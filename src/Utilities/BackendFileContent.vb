' Carries the decrypted connection string and the plain backend name read from configuration.
Namespace Utilities

    Public Class BackendFileContent

        Public Property SerializedServerInfo As String

        Public Property BackendServer As String

    End Class

End Namespace
