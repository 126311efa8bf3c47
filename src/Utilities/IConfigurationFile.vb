' Declares configuration file handling: the read members take a file name, path or raw content
' plus a master key string and return BackendFileContent or a node's string value. CreateFile and
' CreateXMLBackendFile return a Boolean, while CreateFileContent returns content built from a
' connection string and backend type as a String.
Namespace Utilities

    Public Interface IConfigurationFile

        Function ReadDefaultFile(ByVal strFileName As String, ByVal MasterKey As String) As BackendFileContent

        Function ReadBackendFile(ByVal strFileName As String, ByVal nMasterKey As String) As BackendFileContent

        Function ReadBackendFileFromContent(ByVal fileContent As String, ByVal nMasterKey As String) As BackendFileContent

        Function ReadFile(ByVal strFilePath As String, ByVal strNode As String, ByVal MasterKey As String) As String

        Function CreateFile(ByVal strFilePath As String, ByVal strNode As String, ByVal strNodeValue As String) As Boolean

        Function CreateXMLBackendFile(ByVal xmlFilePath As String, ByVal strConnectionString As String, ByVal strBackend As String) As Boolean

        Function CreateFileContent(ByVal connectionString As String, ByVal backendType As String) As String

    End Interface

End Namespace
