' Implements IConfigurationFile over XML configuration files that hold a plain Backend node and a
' ConnectionString node encrypted with a master key. File creation and node reads go through
' ACT3XMLManager. The encrypted node is decrypted either through ACT3NodeHelper or directly with
' ACT3ChilkatEncryption. ReadBackendFile, ReadBackendFileFromContent and ReadDefaultFile each
' build a BackendFileContent from the decrypted connection string and the backend name. They
' differ only in where the XML comes from.
Imports System.Linq
Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Security.Encryption

Namespace Utilities
    Public Class ACT3XMLConfigurationFile : Implements IConfigurationFile

#Region "Public Methods"

        ' Create a configuration file
        Public Function CreateFile(ByVal strFilePath As String, ByVal strNode As String, ByVal strNodeValue As String) As Boolean Implements IConfigurationFile.CreateFile

            Dim blnResult As Boolean = False

            Try
                ' The result comes straight from ACT3XMLManager. Exceptions are rethrown, so False
                ' is returned only when the manager itself reports False.
                blnResult = ACT3XMLManager.CreateXMLFile(strFilePath, strNode, strNodeValue)
            Catch ex As Exception
                blnResult = False
                Throw ex
            End Try

            Return blnResult

        End Function


        ' Create Backend File 
        Public Function CreateXMLBackendFile(ByVal xmlFilePath As String, ByVal strConnectionString As String, ByVal strBackend As String) As System.Boolean Implements BusinessLogic.Utilities.IConfigurationFile.CreateXMLBackendFile

            Dim blnResult As Boolean = False

            Try
                blnResult = ACT3XMLManager.CreateXMLBackendFile(xmlFilePath, strConnectionString, strBackend)
            Catch ex As Exception
                blnResult = False
                Throw ex
            End Try

            Return blnResult

        End Function


        ' Read the configuration file
        Public Function ReadFile(ByVal strFilePath As String, ByVal strNode As String, ByVal MasterKey As String) As String Implements IConfigurationFile.ReadFile

            ' Decrypts the node with MasterKey. Unlike the two-argument overload, read and
            ' decryption errors propagate to the caller.
            Dim strResult As String = String.Empty

            Try
                Dim nodeHelper As New ACT3NodeHelper
                strResult = nodeHelper.DecryptNode(strFilePath, strNode, MasterKey)
            Catch ex As Exception
                Throw ex
            End Try

            Return strResult

        End Function

        ' Read the configuration file
        Public Function ReadFile(ByVal strFilePath As String, ByVal strNode As String) As String

            ' Returns the node's raw value without decryption. Any exception from the read becomes
            ' an empty string instead.
            Dim strResult As String = String.Empty

            Try

                Try
                    strResult = ACT3XMLManager.GetElementValue(strFilePath, strNode)
                Catch ex As Exception
                    strResult = String.Empty
                End Try


            Catch ex As Exception
                Throw ex
            End Try

            Return strResult

        End Function


        ' Read the configuration file based on the name 
        Public Function ReadBackendFile(strFileName As String, ByVal nMasterKey As String) As BackendFileContent Implements BusinessLogic.Utilities.IConfigurationFile.ReadBackendFile

            Dim strConnectionStringNode As String = String.Empty
            Dim strBackendNode As String = String.Empty
            Dim output As New BackendFileContent
            strConnectionStringNode = "ConnectionString"
            strBackendNode = "Backend"

            Try
                ' The existence check throws FileNotFoundException before any read. Throw on its
                ' own rethrows with the original stack trace.
                If Not File.Exists(strFileName) Then Throw New FileNotFoundException("Configuration file does not exist.")
                ' The ConnectionString node is decrypted, while the Backend node is returned
                ' exactly as stored.
                output.SerializedServerInfo = Me.ReadFile(strFileName, strConnectionStringNode, nMasterKey)
                output.BackendServer = Me.ReadFile(strFileName, strBackendNode)
            Catch ex As Exception
                Throw
            End Try


            Return output
        End Function


        ' Read the backend file from a given content 
        Public Function ReadBackendFileFromContent(fileContent As String, nMasterKey As String) As BackendFileContent Implements BusinessLogic.Utilities.IConfigurationFile.ReadBackendFileFromContent

            Dim strConnectionStringNode As String = String.Empty
            Dim strBackendNode As String = String.Empty
            Dim output As New BackendFileContent
            strConnectionStringNode = "ConnectionString"
            strBackendNode = "Backend"
            ' Both outputs start empty, so a missing or empty node yields an empty string rather
            ' than Nothing.
            output.BackendServer = String.Empty
            output.SerializedServerInfo = String.Empty

            Try
                If String.IsNullOrEmpty(fileContent) Then
                    Throw New ArgumentNullException("Empty file content")
                End If

                Dim xmlDoc As XDocument = XDocument.Parse(fileContent)

                Dim elt As XElement
                ' SingleOrDefault returns Nothing when no element has this name at any depth. It
                ' throws InvalidOperationException when more than one element does.
                elt = xmlDoc.Descendants(strBackendNode).SingleOrDefault()

                If Not elt Is Nothing AndAlso Not String.IsNullOrEmpty(elt.Value) Then
                    output.BackendServer = elt.Value.Trim
                End If

                elt = xmlDoc.Descendants(strConnectionStringNode).SingleOrDefault()

                If Not elt Is Nothing AndAlso Not String.IsNullOrEmpty(elt.Value) Then
                    ' The value is trimmed before decryption, so whitespace or line breaks around
                    ' the ciphertext in the XML do not reach Decrypt.
                    Dim encryptedValue As String = elt.Value.Trim
                    encryptedValue = ACT3ChilkatEncryption.Decrypt(encryptedValue, nMasterKey)
                    output.SerializedServerInfo = encryptedValue
                End If
            Catch ex As Exception
                Throw
            End Try


            Return output
        End Function

        ' Read the default configurationd file 
        Public Function ReadDefaultFile(ByVal strFileName As String, ByVal MasterKey As String) As BackendFileContent Implements IConfigurationFile.ReadDefaultFile

            Dim strFilePath As String = String.Empty
            Dim strConnectionStringNode As String = String.Empty
            Dim strBackendNode As String = String.Empty


            Dim output As New BackendFileContent

            strConnectionStringNode = "ConnectionString"
            strBackendNode = "Backend"

            ' Outside ASP.NET hosting the physical path is Nothing, so the file is looked up in
            ' the process's current directory. Otherwise it is looked up in the application's
            ' App_Data folder.
            If HostingEnvironment.ApplicationPhysicalPath Is Nothing Then
                strFilePath = Path.Combine(System.Environment.CurrentDirectory, strFileName)
            Else
                ' Example: an application root of C:\site\ and the name backend.xml give
                ' C:\site\App_Data\backend.xml.
                strFilePath = Path.Combine(HostingEnvironment.ApplicationPhysicalPath, "App_Data", strFileName)
            End If

            ' This check sits outside the Try, so its FileNotFoundException reaches the caller
            ' directly.
            If Not File.Exists(strFilePath) Then Throw New FileNotFoundException("Configuration file does not exist.")
            Try
                output.SerializedServerInfo = Me.ReadFile(strFilePath, strConnectionStringNode, MasterKey)
                output.BackendServer = Me.ReadFile(strFilePath, strBackendNode)
            Catch ex As Exception
                Throw ex
            End Try


            Return output
        End Function

        Public Function CreateFileContent(connectionString As String, backendType As String) As String Implements BusinessLogic.Utilities.IConfigurationFile.CreateFileContent
            ' Builds the content string without writing a file and delegates entirely to
            ' ACT3XMLManager.
            Return ACT3XMLManager.CreateXMLBackendFileContent(connectionString, backendType)
        End Function

#End Region

    End Class
End Namespace
