Imports System
Imports System.Collections.Generic
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.Repositories
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.BusinessEntities.Criteria
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Utilities
Imports System.ServiceModel
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Managers
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Configuration.Service
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Configuration

Namespace Controller
    ''' <summary>
    ''' Gives callers one object for the context-manager store. It resolves its own connection
    ''' string from an encrypted backend file or from a given string. It wraps per-entity
    ''' repositories for companies, data servers, image servers, release notes, configuration
    ''' services and back-door users. It builds per-billing-code connection contexts held in a
    ''' shared cache. Every repository method opens a fresh repository on _ConnectionString, so they
    ''' all depend on a constructor having set that field.
    ''' </summary>
    Public Class ContextManagerController
        Implements IContextManagerController

        ''' <summary>
        ''' Name of the XML configuration file. The file-based constructors read it, and each
        ''' ACT3ServiceConfigurator and ManagerServiceConfiguration created here receives it. It
        ''' stays Nothing after the master-key-only and connection-string constructors.
        ''' </summary>
        Private DefaultConfigurationFile As String
        Private DefaultNode As String = "ConnectionString"

        ''' <summary>
        ''' Key handed to the file reader and to ConnectionStringUtil to decrypt stored connection
        ''' data. GetConnectionContext also uses it to decrypt each company's own master key.
        ''' </summary>
        Private MasterKey As String
        ''' <summary>
        ''' Plain connection string to the context-manager database. Every repository is opened with
        ''' it, and GetConnectionContext copies it into each context. It stays Nothing until a
        ''' constructor fills it.
        ''' </summary>
        Private _ConnectionString As String = Nothing
        ''' <summary>
        ''' Reader and writer for the encrypted XML files. All IO File methods delegate to it, and
        ''' GetDefaultBillingCode replaces it with a new instance.
        ''' </summary>
        Dim FileReader As Utilities.IConfigurationFile

        ''' <summary>
        ''' Server info deserialized from the last backend file that GetContextManagerCs processed.
        ''' </summary>
        Public ConnectionStringObject As BusinessEntities.ConnectionString
        ''' <summary>
        ''' Backend chosen by GetContextManagerCs from the file's BackendServer text. It keeps the
        ''' enum default when the connection-string constructor is used or the name matches no
        ''' branch.
        ''' </summary>
        Public BackendType As SOLNEVAN.ContextManager.Services.DataAccess.BackendTypeEnum

        ''' <summary>
        ''' Copied into every ConnectionStringUtil this class creates. The ContextManagerConfig
        ''' constructor overwrites it before the connection string is built.
        ''' </summary>
        Public ApplicationName As String = "Tier3"

        ''' <summary>
        ''' Shared by all instances and keyed by billing code, so a context built by one controller
        ''' is served to later ones until RemoveCache drops it. Values are the processed contexts
        ''' from GetConnectionContext and can be Nothing.
        ''' </summary>
        Private Shared ConnectionCache As New Dictionary(Of String, ConnectionContext)
        ''' <summary>
        ''' Single lock object guarding every read and write of ConnectionCache, since a Dictionary
        ''' is not made for concurrent writers.
        ''' </summary>
        Private Shared ReadOnly syncObject As New Object

        ''' <summary>
        ''' Sets only the key and the file reader. No file is read and _ConnectionString stays
        ''' Nothing, so repository methods and GetConnectionContext receive Nothing as their
        ''' connection string.
        ''' </summary>
        Public Sub New(ByVal masterKey As String)
            Me.MasterKey = masterKey
            FileReader = New ACT3XMLConfigurationFile
        End Sub

        ''' <summary>
        ''' Reads the default configuration file with the master key and turns its backend content
        ''' into _ConnectionString. GetContextManagerCs also sets ConnectionStringObject,
        ''' BackendType and the global ContextManagerConnectionContext values as it goes. Errors
        ''' from reading or deserializing reach the caller.
        ''' </summary>
        Public Sub New(ByVal xmlconfigname As String, ByVal MasterKey As String)
            Try

                DefaultConfigurationFile = xmlconfigname
                Me.MasterKey = MasterKey
                FileReader = New ACT3XMLConfigurationFile()
                ' The BackendFileContent overload of GetContextManagerCs is chosen here because
                ' ReadDefaultFile returns that type.
                _ConnectionString = GetContextManagerCs(FileReader.ReadDefaultFile(DefaultConfigurationFile, MasterKey))

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Reads the backend file at xmlpath joined with configfilename, so "C:\cfg" and "cm.xml"
        ''' give "C:\cfg\cm.xml". Only the bare file name is kept in DefaultConfigurationFile, so
        ''' later configurator calls receive the name, not the joined path.
        ''' </summary>
        Public Sub New(ByVal xmlpath As String, ByVal configfilename As String, ByVal masterKey As String)
            Try
                DefaultConfigurationFile = configfilename
                Me.MasterKey = masterKey
                Dim path As String = System.IO.Path.Combine(xmlpath, DefaultConfigurationFile)
                FileReader = New ACT3XMLConfigurationFile()
                ' Uses ReadBackendFile on an explicit path, while the other file-based
                ' constructors use ReadDefaultFile with a file name.
                _ConnectionString = GetContextManagerCs(FileReader.ReadBackendFile(path, MasterKey))
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Takes the connection string as given. No file is read, BackendType and
        ''' ConnectionStringObject stay unset, and the global connection context is left untouched.
        ''' </summary>
        Public Sub New(ConnectionString As String, MasterKey As String, Company As CompanyDto)
            Me._ConnectionString = ConnectionString
            Me.MasterKey = MasterKey
            FileReader = New ACT3XMLConfigurationFile
        End Sub

        ''' <summary>
        ''' Follows the same steps as the two-argument file constructor, but takes file name, key
        ''' and application name from one config object.
        ''' </summary>
        Public Sub New(ByVal contextManagerConfig As ContextManagerConfig)
            Try
                DefaultConfigurationFile = contextManagerConfig.XmlConfigName
                MasterKey = contextManagerConfig.MasterKey
                ' Must be assigned before GetContextManagerCs runs, because that method copies
                ' ApplicationName into the ConnectionStringUtil that builds the string.
                ApplicationName = contextManagerConfig.ApplicationName
                FileReader = New ACT3XMLConfigurationFile()
                _ConnectionString = GetContextManagerCs(FileReader.ReadDefaultFile(DefaultConfigurationFile, MasterKey))
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Turns a decrypted backend file into a provider-specific connection string. The server
        ''' info is deserialized once, then the BackendServer text picks the provider. "SQL" or an
        ''' empty value mean SQL Server, while "PostgreSQL", "MySQL" and "Azure" must match exactly,
        ''' case included. For a matched name the string and backend type are also written to the
        ''' global ContextManagerConnectionContext, and BackendType is set here. Any other name
        ''' returns an empty string and changes neither.
        ''' </summary>
        Private Function GetContextManagerCs(ByVal backendFile As BackendFileContent) As String

            Dim cs As BusinessEntities.ConnectionString = Nothing
            Dim csValue As String = String.Empty
            Dim csUtil As ConnectionStringUtil = Nothing

            Try
                ' Built from the instance MasterKey, so the key must already be set. Every
                ' constructor that calls this method assigns MasterKey first.
                csUtil = New ConnectionStringUtil(MasterKey)
                csUtil.ApplicationName = ApplicationName
                cs = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(backendFile.SerializedServerInfo)
                ' Stored before the backend check, so ConnectionStringObject is filled even when
                ' the backend name is not recognized.
                Me.ConnectionStringObject = cs
                ' An empty BackendServer counts as SQL Server, so files without a backend name
                ' still load. GetContextManagerConnectionFile applies the same default.
                If backendFile.BackendServer = "SQL" OrElse
                    String.IsNullOrEmpty(backendFile.BackendServer) Then
                    csValue = csUtil.GetConnectionStringFromEntity(cs, BusinessEntities.DataBaseProviderEnum.SQLServer)
                    ' ContextManagerConnectionContext.ConnectionContext is reached through its
                    ' type path, not through this instance. The last controller to run this method
                    ' therefore decides what other code reads there.
                    Services.DataAccess.ContextManagerConnectionContext.ConnectionContext.ConnectionString = csValue
                    Services.DataAccess.ContextManagerConnectionContext.ConnectionContext.ConnectionBackend = BackendTypeEnum.SQL
                    Me.BackendType = BackendTypeEnum.SQL
                ElseIf backendFile.BackendServer = "PostgreSQL" Then
                    csValue = csUtil.GetConnectionStringFromEntity(cs, BusinessEntities.DataBaseProviderEnum.PostgreSQL)
                    Services.DataAccess.ContextManagerConnectionContext.ConnectionContext.ConnectionString = csValue
                    Services.DataAccess.ContextManagerConnectionContext.ConnectionContext.ConnectionBackend = BackendTypeEnum.PostgreSQL
                    Me.BackendType = BackendTypeEnum.PostgreSQL
                ElseIf backendFile.BackendServer = "MySQL" Then
                    csValue = csUtil.GetConnectionStringFromEntity(cs, BusinessEntities.DataBaseProviderEnum.MySql)
                    Services.DataAccess.ContextManagerConnectionContext.ConnectionContext.ConnectionString = csValue
                    Services.DataAccess.ContextManagerConnectionContext.ConnectionContext.ConnectionBackend = BackendTypeEnum.MySql
                    Me.BackendType = BackendTypeEnum.MySql
                ElseIf backendFile.BackendServer = "Azure" Then
                    csValue = csUtil.GetConnectionStringFromEntity(cs, BusinessEntities.DataBaseProviderEnum.Azure)
                    Services.DataAccess.ContextManagerConnectionContext.ConnectionContext.ConnectionString = csValue
                    Services.DataAccess.ContextManagerConnectionContext.ConnectionContext.ConnectionBackend = BackendTypeEnum.Azure
                    Me.BackendType = BackendTypeEnum.Azure

                End If
            Catch ex As Exception
                Throw ex
            End Try
            Return csValue
        End Function

        ''' <summary>
        ''' Reads an encrypted backend file and rebuilds it as a ContextManagerConnectionFile
        ''' holding the backend name and the deserialized ConnectionString. It returns Nothing when
        ''' the reader returns Nothing or the file has no server info. The bare Throw keeps the
        ''' original stack of reader or deserialization errors.
        ''' </summary>
        Public Function GetContextManagerConnectionFile(ByVal fileName As String) As ContextManagerConnectionFile
            Dim connectionFile As ContextManagerConnectionFile = Nothing, backendFile As BackendFileContent

            Try
                ' Read the client config file
                backendFile = Me.FileReader.ReadBackendFile(fileName, Me.MasterKey)

                If backendFile IsNot Nothing AndAlso Not String.IsNullOrEmpty(backendFile?.SerializedServerInfo) Then
                    ' Reassemble it
                    connectionFile = New ContextManagerConnectionFile() With {.BackendServer = backendFile.BackendServer}

                    ' A missing backend name becomes "SQL", the text of BackendTypeEnum.SQL,
                    ' matching how GetContextManagerCs treats an empty name.
                    If String.IsNullOrEmpty(connectionFile.BackendServer) Then
                        connectionFile.BackendServer = BackendTypeEnum.SQL.ToString()
                    End If

                    connectionFile.Connection = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(backendFile.SerializedServerInfo)
                End If
            Catch ex As Exception
                ' Errors are going to mean it isn't formatted appropriately
                Throw
            End Try

            Return connectionFile
        End Function
        ''' <summary>
        ''' Same steps as GetContextManagerConnectionFile, but the encrypted XML arrives as text
        ''' instead of a file. A result without server info again yields Nothing.
        ''' </summary>
        Public Function GetContextManagerConnectionFileFromContent(ByVal fileContent As String) As ContextManagerConnectionFile
            Dim connectionFile As ContextManagerConnectionFile = Nothing, backendFile As BackendFileContent

            Try
                ' Read the client config file
                backendFile = Me.FileReader.ReadBackendFileFromContent(fileContent, Me.MasterKey)

                If backendFile IsNot Nothing AndAlso Not String.IsNullOrEmpty(backendFile?.SerializedServerInfo) Then
                    ' Reassemble it
                    connectionFile = New ContextManagerConnectionFile() With {.BackendServer = backendFile.BackendServer}

                    If String.IsNullOrEmpty(connectionFile.BackendServer) Then
                        connectionFile.BackendServer = BackendTypeEnum.SQL.ToString()
                    End If

                    connectionFile.Connection = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(backendFile.SerializedServerInfo)
                End If
            Catch ex As Exception
                ' Errors are going to mean it isn't formatted appropriately
                Throw
            End Try

            Return connectionFile
        End Function
        ''' <summary>
        ''' Picks the folder for the configuration file and delegates to the five-argument overload.
        ''' Outside an ASP.NET host ApplicationPhysicalPath is Nothing, so the process's current
        ''' directory is used. Inside a hosted application the file goes to App_Data under the
        ''' application root.
        ''' </summary>
        Public Shared Sub SaveConfigurationFile(pConnString As BusinessEntities.ConnectionString, pBackendType As DataAccess.BackendTypeEnum, pFileName As String, pMasterKey As String)
            Dim pFileDirPath As String = String.Empty

            Try

                If Web.Hosting.HostingEnvironment.ApplicationPhysicalPath Is Nothing Then
                    pFileDirPath = Environment.CurrentDirectory
                Else
                    pFileDirPath = IO.Path.Combine(Web.Hosting.HostingEnvironment.ApplicationPhysicalPath, "App_Data")
                End If

                SaveConfigurationFile(pConnString, pBackendType, pFileName, pMasterKey, pFileDirPath)

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Writes a ConnectionString as an encrypted backend file at pFileDirPath joined with
        ''' pFileName. An existing file is deleted first; a failed delete is swallowed and the write
        ''' is still attempted. The object is serialized, encrypted with pMasterKey and written with
        ''' a backend name that GetContextManagerCs can read back.
        ''' </summary>
        Public Shared Sub SaveConfigurationFile(pConnString As BusinessEntities.ConnectionString, ByVal pBackendType As DataAccess.BackendTypeEnum, ByVal pFileName As String, ByVal pMasterKey As String, pFileDirPath As String)
            Dim fileService As ACT3XMLConfigurationFile = New ACT3XMLConfigurationFile()
            Dim strEncryptedValue As String
            ' Default for any enum value the Select Case does not list, so an unlisted backend is
            ' written as "SQL".
            Dim strBackend As String = "SQL"
            Dim pFullPath As String = String.Empty

            Try
                pFullPath = System.IO.Path.Combine(pFileDirPath, pFileName)
                If System.IO.File.Exists(pFullPath) Then

                    Try
                        System.IO.File.Delete(pFullPath)
                    Catch ex As Exception
                        ' Do nothing here
                    End Try

                End If
                ' Serialization comes before encryption, so whoever reads the file must decrypt
                ' with the same key before deserializing.
                strEncryptedValue = Security.Encryption.ACT3ChilkatEncryption.Encrypt(ACT3Serializer.SerializeObject(Of BusinessEntities.ConnectionString)(pConnString), pMasterKey)

                ' The text must match the names GetContextManagerCs compares against. For example,
                ' BackendTypeEnum.MySql is written as "MySQL" and read back as
                ' DataBaseProviderEnum.MySql.
                Select Case (pBackendType)
                    Case BackendTypeEnum.SQL
                        strBackend = "SQL"
                    Case BackendTypeEnum.PostgreSQL
                        strBackend = "PostgreSQL"
                    Case BackendTypeEnum.Azure
                        strBackend = "Azure"
                    Case BackendTypeEnum.MySql
                        strBackend = "MySQL"

                End Select

                fileService.CreateXMLBackendFile(pFullPath, strEncryptedValue, strBackend)

            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        ''' <summary>
        ''' Serializes and encrypts a ConnectionString with nMasterKey, the same steps
        ''' SaveConfigurationFile uses. It returns that encrypted text, not a provider connection
        ''' string. A blank encryption result comes back as an empty string.
        ''' </summary>
        Public Shared Function GenerateConnectionString(nConnectionStringObj As BusinessEntities.ConnectionString, ByVal nMasterKey As String) As String
            Dim strEncryptedValue As String = ""
            Dim strConnectionString As String = ""

            Try

                strEncryptedValue = Security.Encryption.ACT3ChilkatEncryption.Encrypt(ACT3Serializer.SerializeObject(Of BusinessEntities.ConnectionString)(nConnectionStringObj), nMasterKey)

            Catch ex As Exception
                Throw ex
            End Try

            If Not String.IsNullOrWhiteSpace(strEncryptedValue) Then
                strConnectionString = strEncryptedValue
            End If

            Return strConnectionString

        End Function
        ''' <summary>
        ''' Deserializes a raw serialized ConnectionString and always builds a SQL Server connection
        ''' string from it. Unlike the BackendFileContent overload it sets no fields and leaves the
        ''' global connection context alone. It is declared without As, so its result is typed
        ''' Object holding the string.
        ''' </summary>
        Private Function GetContextManagerCs(ByVal raw As String)

            Dim cs As BusinessEntities.ConnectionString = Nothing
            Dim csUtil As ConnectionStringUtil = New ConnectionStringUtil(MasterKey)
            Dim csValue As String = Nothing

            Try
                csUtil.ApplicationName = ApplicationName
                cs = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(raw)
                csValue = csUtil.GetConnectionStringFromEntity(cs, DataBaseProviderEnum.SQLServer)
            Catch ex As Exception
                Throw ex
            End Try
            Return csValue
        End Function
        ''' <summary>
        ''' Read-only view of the connection string a constructor produced.
        ''' </summary>
        Public ReadOnly Property ConnString As String
            Get
                Return _ConnectionString
            End Get
        End Property

#Region "Company"

        ''' <summary>
        ''' Creates a company through a repository opened for this call only. The DTO is mapped from
        ''' the entity after SaveChanges, so values set on the entity during the save appear in the
        ''' result.
        ''' </summary>
        Public Function AddCompany(objCompany As Services.BusinessEntities.CompanyDto) As Services.BusinessEntities.CompanyDto Implements IContextManagerController.AddCompany

            Dim companyRepo As CompanyRepository = New CompanyRepository(_ConnectionString)

            Dim companyEntity As DataAccess.Company = Nothing, companyItem As Services.BusinessEntities.CompanyDto = Nothing

            Try
                companyEntity = companyRepo.Create(objCompany)
                companyRepo.SaveChanges()
                companyItem = CompanyRepository.GetDto(companyEntity)

            Catch ex As Exception
                Throw ex
            End Try

            Return companyItem

        End Function
        ''' <summary>
        ''' Looks up one company by primary key through FindSingle. What comes back for an unknown
        ''' key is up to the repository.
        ''' </summary>
        Public Function GetCompany(idCompany As Long) As Services.BusinessEntities.CompanyDto Implements IContextManagerController.GetCompany
            Dim companyRepo As CompanyRepository = New CompanyRepository(_ConnectionString)
            Dim companyItem As BusinessEntities.CompanyDto = Nothing
            Try

                companyItem = companyRepo.FindSingle(Function(f) f.PK_Company = idCompany)

            Catch ex As Exception
                Throw ex
            End Try

            Return companyItem
        End Function

        ''' <summary>
        ''' Find gets no filter predicate, and its list is returned as the repository gives it,
        ''' possibly Nothing.
        ''' </summary>
        Public Function GetAllCompanies() As System.Collections.Generic.List(Of Services.BusinessEntities.CompanyDto) Implements IContextManagerController.GetAllCompanies
            Dim companyRepo As CompanyRepository = New CompanyRepository(_ConnectionString)
            Dim companyList As List(Of Services.BusinessEntities.CompanyDto) = Nothing
            Try
                companyList = companyRepo.Find(Nothing)
            Catch ex As Exception
                Throw ex
            End Try
            Return companyList
        End Function
        ''' <summary>
        ''' Projects companies to ID and Name pairs sorted by name. Companies "Beta" (ID 1) and
        ''' "Alpha" (ID 2) come back as Alpha/2, then Beta/1. If GetAllCompanies returns Nothing,
        ''' the initial empty list is returned.
        ''' </summary>
        Public Function GetAllCompaniesCMWP() As List(Of Services.BusinessEntities.CompanyCMWP) Implements IContextManagerController.GetAllCompaniesCMWP
            Dim companyDtoLst As List(Of Services.BusinessEntities.CompanyDto) = Nothing
            Dim companyCustomLst As New List(Of Services.BusinessEntities.CompanyCMWP)

            Try
                companyDtoLst = Me.GetAllCompanies()

                If Not companyDtoLst Is Nothing Then
                    companyCustomLst = companyDtoLst.[Select](Function(c) New Services.BusinessEntities.CompanyCMWP() With {.ID = c.PK_Company, .Name = c.Name}).OrderBy(Function(x) x.Name).ToList()
                End If

            Catch ex As Exception
                Throw ex
            End Try
            Return companyCustomLst
        End Function
        ''' <summary>
        ''' Soft-deletes a company: the record is loaded, marked inactive and updated, never
        ''' removed. The result is mapped from the updated entity before SaveChanges commits it. If
        ''' FindSingle gives Nothing, setting Active raises NullReferenceException, which is
        ''' rethrown.
        ''' </summary>
        Public Function DeactivateCompany(idCompany As Long) As BusinessEntities.CompanyDto Implements IContextManagerController.DeactivateCompany
            Dim companyRepo As CompanyRepository = New CompanyRepository(_ConnectionString)
            Dim companyItem As New BusinessEntities.CompanyDto
            Dim result As BusinessEntities.CompanyDto = Nothing
            Try
                companyItem = companyRepo.FindSingle(Function(f) f.PK_Company = idCompany)
                companyItem.Active = False
                result = CompanyRepository.GetDto(companyRepo.Update(companyItem))
                companyRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try
            Return result

        End Function

        ''' <summary>
        ''' Updates from the caller's DTO as given. The returned DTO is mapped from Update's entity
        ''' before SaveChanges, not reloaded afterwards.
        ''' </summary>
        Public Function UpdateCompany(objCompany As Services.BusinessEntities.CompanyDto) As Services.BusinessEntities.CompanyDto Implements IContextManagerController.UpdateCompany
            Dim companyRepo As CompanyRepository = New CompanyRepository(_ConnectionString)
            Dim result As BusinessEntities.CompanyDto = Nothing
            Try
                result = CompanyRepository.GetDto(companyRepo.Update(objCompany))
                companyRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Hands the FindExpression to the repository's own search. The later SaveChanges commits
        ''' anything still pending in that repository.
        ''' </summary>
        Public Function SearchCompany(expression As BusinessEntities.FindExpression) As System.Collections.Generic.List(Of Services.BusinessEntities.CompanyDto) Implements IContextManagerController.SearchCompany
            Dim companyRepo As CompanyRepository = New CompanyRepository(_ConnectionString)
            Dim companyList As List(Of BusinessEntities.CompanyDto) = Nothing
            Try
                companyList = companyRepo.SearchCompany(expression)
                companyRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try
            Return companyList
        End Function

#End Region

#Region "DataServer"

        ''' <summary>
        ''' Same create, save, then map order as AddCompany, applied to data servers.
        ''' </summary>
        Public Function AddDataServer(objDataServer As Services.BusinessEntities.DataServerDto) As Services.BusinessEntities.DataServerDto Implements IContextManagerController.AddDataServer

            Dim dataServerRepo As DataServerRepository = New DataServerRepository(_ConnectionString)

            Dim dataServerEntity As DataAccess.DataServer = Nothing, dataServerItem As Services.BusinessEntities.DataServerDto = Nothing

            Try
                dataServerEntity = dataServerRepo.Create(objDataServer)
                dataServerRepo.SaveChanges()
                dataServerItem = DataServerRepository.GetDto(dataServerEntity)
            Catch ex As Exception
                Throw ex
            End Try

            Return dataServerItem

        End Function

        ''' <summary>
        ''' Single data server by primary key through FindSingle.
        ''' </summary>
        Public Function GetDataServer(idDataServer As Long) As Services.BusinessEntities.DataServerDto Implements IContextManagerController.GetDataServer
            Dim dataServerItem As BusinessEntities.DataServerDto = Nothing
            Dim dataServerRepo As DataServerRepository = New DataServerRepository(_ConnectionString)
            Try

                dataServerItem = dataServerRepo.FindSingle(Function(f) f.PK_DataServer = idDataServer)

            Catch ex As Exception
                Throw ex
            End Try
            Return dataServerItem
        End Function
        ''' <summary>
        ''' All data servers, fetched through Find with no filter.
        ''' </summary>
        Public Function GetAllDataServers() As List(Of Services.BusinessEntities.DataServerDto) Implements IContextManagerController.GetAllDataServers
            Dim dataServerDtoLst As List(Of BusinessEntities.DataServerDto) = Nothing
            Dim dataServerRepo As DataServerRepository = New DataServerRepository(_ConnectionString)
            Try
                dataServerDtoLst = dataServerRepo.Find(Nothing)
            Catch ex As Exception
                Throw ex
            End Try
            Return dataServerDtoLst
        End Function
        ''' <summary>
        ''' Marks the data server inactive instead of deleting it, with the same order and Nothing
        ''' behavior as DeactivateCompany.
        ''' </summary>
        Public Function DeactivateDataServer(idDataServer As Long) As Services.BusinessEntities.DataServerDto Implements IContextManagerController.DeactivateDataServer
            Dim dataServerRepo As DataServerRepository = New DataServerRepository(_ConnectionString)
            Dim dataServerItem As New BusinessEntities.DataServerDto
            Dim result As BusinessEntities.DataServerDto = Nothing

            Try
                dataServerItem = dataServerRepo.FindSingle(Function(f) f.PK_DataServer = idDataServer)
                dataServerItem.Active = False
                result = DataServerRepository.GetDto(dataServerRepo.Update(dataServerItem))
                dataServerRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try

            Return result
        End Function
        ''' <summary>
        ''' Updates a data server like UpdateCompany, mapping the result before SaveChanges.
        ''' </summary>
        Public Function UpdateDataServer(objDataServer As Services.BusinessEntities.DataServerDto) As Services.BusinessEntities.DataServerDto Implements IContextManagerController.UpdateDataServer
            Dim dataServerRepo As DataServerRepository = New DataServerRepository(_ConnectionString)
            Dim result As BusinessEntities.DataServerDto = Nothing

            Try
                result = DataServerRepository.GetDto(dataServerRepo.Update(objDataServer))
                dataServerRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try
            Return result

        End Function
        ''' <summary>
        ''' Takes the first data server linked to the company, in the order Find returns them,
        ''' without checking any default flag. GetDataServerByCompany asks FindSingle for the same
        ''' match.
        ''' </summary>
        Public Function GetDefaultDataServer(objCompany As Services.BusinessEntities.CompanyDto) As Services.BusinessEntities.DataServerDto Implements IContextManagerController.GetDefaultDataServer
            Dim defaultDataServerDtoList As List(Of BusinessEntities.DataServerDto) = New List(Of BusinessEntities.DataServerDto)
            Dim dataServerRepo As DataServerRepository = New DataServerRepository(_ConnectionString)
            Dim defaultDataServerDto As BusinessEntities.DataServerDto = Nothing
            Try

                defaultDataServerDtoList = dataServerRepo.Find(Function(x) x.FK_Company = objCompany.PK_Company)
                ' FirstOrDefault yields Nothing when the company has no data server.
                defaultDataServerDto = defaultDataServerDtoList.FirstOrDefault

            Catch ex As Exception
                Throw ex
            End Try

            Return defaultDataServerDto
        End Function


#End Region

#Region "ImageServer"
        ''' <summary>
        ''' Creates an image server with the same create, save, then map order. The ImageServer made
        ''' on the declaration line is replaced by Create's result.
        ''' </summary>
        Public Function AddImageServer(objImageServer As Services.BusinessEntities.ImageServerDto) As Services.BusinessEntities.ImageServerDto Implements IContextManagerController.AddImageServer
            Dim imageServerRepo As ImageServerRepository = New ImageServerRepository(_ConnectionString)
            Dim imageServerEntity As DataAccess.ImageServer = New DataAccess.ImageServer
            Dim imageServerItem As ImageServerDto = Nothing
            Try
                imageServerEntity = imageServerRepo.Create(objImageServer)
                imageServerRepo.SaveChanges()
                imageServerItem = ImageServerRepository.GetDto(imageServerEntity)
            Catch ex As Exception
                Throw ex
            End Try

            Return imageServerItem
        End Function

        ''' <summary>
        ''' Image server by primary key; the Return inside Try hands back whatever FindSingle gives.
        ''' </summary>
        Public Function GetImageServer(idImageServer As Long) As Services.BusinessEntities.ImageServerDto Implements IContextManagerController.GetImageServer
            Dim imageServerItem As BusinessEntities.ImageServerDto = Nothing
            Dim imageServerRepo As ImageServerRepository = New ImageServerRepository(_ConnectionString)
            Try

                imageServerItem = imageServerRepo.FindSingle(Function(f) f.PK_ImageServer = idImageServer)
                Return imageServerItem

            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' All image servers, fetched with no filter.
        ''' </summary>
        Public Function GetAllImageServers() As List(Of Services.BusinessEntities.ImageServerDto) Implements IContextManagerController.GetAllImageServers
            Dim imageServerDtoLst As List(Of BusinessEntities.ImageServerDto) = Nothing
            Dim imageServerRepo As ImageServerRepository = New ImageServerRepository(_ConnectionString)
            Try
                imageServerDtoLst = imageServerRepo.Find(Nothing)
            Catch ex As Exception
                Throw ex
            End Try

            Return imageServerDtoLst
        End Function
        ''' <summary>
        ''' Returns the repository's ImageServerEntity list. The Using block disposes the repository
        ''' once the list is fetched.
        ''' </summary>
        Public Function GetAllImageServerEntity() As List(Of Services.BusinessEntities.ImageServerEntity) Implements IContextManagerController.GetAllImageServerEntity
            Dim imageServerEntityList As List(Of Services.BusinessEntities.ImageServerEntity) = Nothing
            Try
                Using imageServerRepo As ImageServerRepository = New ImageServerRepository(_ConnectionString)
                    imageServerEntityList = imageServerRepo.GetAllImageServerEntity()
                End Using
            Catch ex As Exception
                Throw ex
            End Try
            Return imageServerEntityList
        End Function
        ''' <summary>
        ''' Updates an image server and maps the result before SaveChanges, as UpdateCompany does.
        ''' </summary>
        Public Function UpdateImageServer(objImageServer As Services.BusinessEntities.ImageServerDto) As Services.BusinessEntities.ImageServerDto Implements IContextManagerController.UpdateImageServer
            Dim imageServerRepo As ImageServerRepository = New ImageServerRepository(_ConnectionString)
            Dim result As BusinessEntities.ImageServerDto = Nothing

            Try
                result = ImageServerRepository.GetDto(imageServerRepo.Update(objImageServer))
                imageServerRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try
            Return result
        End Function
        ''' <summary>
        ''' Soft-deletes an image server by clearing Active. An unknown key fails at that assignment
        ''' if FindSingle returns Nothing.
        ''' </summary>
        Public Function DeactiveImageServer(idImageServer As Long) As Services.BusinessEntities.ImageServerDto Implements IContextManagerController.DeactiveImageServer

            Dim imageServerRepo As ImageServerRepository = New ImageServerRepository(_ConnectionString)
            Dim imageServerItem As BusinessEntities.ImageServerDto = Nothing
            Dim result As BusinessEntities.ImageServerDto = Nothing
            Try
                imageServerItem = imageServerRepo.FindSingle(Function(f) f.PK_ImageServer = idImageServer)
                imageServerItem.Active = False
                result = ImageServerRepository.GetDto(imageServerRepo.Update(imageServerItem))
                imageServerRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Unlike GetDefaultDataServer, this requires the _Default flag. Only the company's image
        ''' server with _Default set to True qualifies.
        ''' </summary>
        Public Function GetDefaultImageServer(objCompany As Services.BusinessEntities.CompanyDto) As Services.BusinessEntities.ImageServerDto Implements IContextManagerController.GetDefaultImageServer

            Dim imageServerRepo As ImageServerRepository = New ImageServerRepository(_ConnectionString)
            Dim imageServerItem As BusinessEntities.ImageServerDto = Nothing
            Try

                imageServerItem = imageServerRepo.FindSingle(Function(f) f.FK_Company = objCompany.PK_Company AndAlso f._Default = True)

            Catch ex As Exception
                Throw ex
            End Try
            Return imageServerItem
        End Function


#End Region

#Region "ApplicationVersion"

        ''' <summary>
        ''' Returns the version record linked to the application key through FindSingle. It is not
        ''' part of IContextManagerController.
        ''' </summary>
        Public Function CurrentVersion(idApplication As Long) As Services.BusinessEntities.ApplicationVersionDto
            Dim versionDto As BusinessEntities.ApplicationVersionDto = Nothing

            Dim appVersionRepository As ApplicationVersionRepository = New ApplicationVersionRepository(_ConnectionString)
            Try
                versionDto = appVersionRepository.FindSingle(Function(f) f.FK_Application = idApplication)
                Return versionDto

            Catch ex As Exception
                Throw ex
            End Try
        End Function

#End Region

#Region "ApplicationVersionReleaseNote"

        ''' <summary>
        ''' Creates or updates a release note depending on its key: a key above zero means update,
        ''' zero or less means create. A Nothing argument does nothing and returns Nothing. Both
        ''' paths stamp LastModifiedDate with local DateTime.Now.
        ''' </summary>
        Public Function SaveApplicationVersionReleaseNote(ApplicationVersionReleaseNote As ApplicationVersionReleaseNoteDto) As ApplicationVersionReleaseNoteDto Implements IContextManagerController.SaveApplicationVersionReleaseNote
            Dim Response As ApplicationVersionReleaseNoteDto = Nothing

            Try
                If ApplicationVersionReleaseNote IsNot Nothing Then
                    Using mApplicationVersionReleaseNoteRepository As ApplicationVersionReleaseNoteRepository = New ApplicationVersionReleaseNoteRepository(_ConnectionString)
                        ' A key of 12 loads note 12 and updates it, while a key of 0 inserts a new
                        ' note.
                        If ApplicationVersionReleaseNote.PK_ApplicationVersionReleaseNote > 0 Then

                            'Update
                            Dim mApplicationVersionReleaseNote = mApplicationVersionReleaseNoteRepository.FindSingle(Function(x) x.PK_ApplicationVersionReleaseNote = ApplicationVersionReleaseNote.PK_ApplicationVersionReleaseNote)
                            ' Copies CreatedDate from the stored row, so an update keeps it
                            ' whatever the caller sent. If no row has that key, reading
                            ' CreatedDate raises NullReferenceException.
                            ApplicationVersionReleaseNote.CreatedDate = mApplicationVersionReleaseNote.CreatedDate
                            ApplicationVersionReleaseNote.LastModifiedDate = DateTime.Now
                            Response = ApplicationVersionReleaseNoteRepository.GetDto(mApplicationVersionReleaseNoteRepository.Update(ApplicationVersionReleaseNote))
                            mApplicationVersionReleaseNoteRepository.SaveChanges()
                        Else
                            'Create
                            ApplicationVersionReleaseNote.CreatedDate = DateTime.Now
                            ApplicationVersionReleaseNote.LastModifiedDate = DateTime.Now
                            ' The create path maps after SaveChanges, like AddCompany. The update
                            ' path above maps before it.
                            Dim created = mApplicationVersionReleaseNoteRepository.Create(ApplicationVersionReleaseNote)
                            mApplicationVersionReleaseNoteRepository.SaveChanges()
                            Response = ApplicationVersionReleaseNoteRepository.GetDto(created)
                        End If
                    End Using

                End If
            Catch ex As Exception
                Throw ex
            End Try
            Return Response
        End Function

        ''' <summary>
        ''' Passes the FindExpression to the repository search inside Using, so the repository is
        ''' disposed afterwards.
        ''' </summary>
        Public Function SearchApplicationVersionReleaseNotes(Expression As FindExpression) As System.Collections.Generic.List(Of Services.BusinessEntities.ApplicationVersionReleaseNoteDto) Implements IContextManagerController.SearchApplicationVersionReleaseNotes
            Dim releaseNoteList As List(Of BusinessEntities.ApplicationVersionReleaseNoteDto) = Nothing
            Try
                Using mApplicationVersionReleaseNoteRepository As ApplicationVersionReleaseNoteRepository = New ApplicationVersionReleaseNoteRepository(_ConnectionString)
                    releaseNoteList = mApplicationVersionReleaseNoteRepository.SearchApplicationVersionReleaseNote(Expression)
                End Using
            Catch ex As Exception
                Throw ex
            End Try
            Return releaseNoteList
        End Function
#End Region

#Region "ConfigurationService"
        ''' <summary>
        ''' Creates a configuration service, saves, then maps the entity, as AddCompany does.
        ''' </summary>
        Public Function AddConfigurationService(objConfigurationService As Services.BusinessEntities.ConfigurationServiceDto) As Services.BusinessEntities.ConfigurationServiceDto Implements IContextManagerController.AddConfigurationService
            Dim configServiceRepo As ConfigurationServiceRepository = New ConfigurationServiceRepository(_ConnectionString)
            Dim configServiceEntity As DataAccess.ConfigurationService = Nothing, configServiceItem As Services.BusinessEntities.ConfigurationServiceDto = Nothing

            Try
                configServiceEntity = configServiceRepo.Create(objConfigurationService)
                configServiceRepo.SaveChanges()
                configServiceItem = ConfigurationServiceRepository.GetDto(configServiceEntity)

            Catch ex As Exception
                Throw ex
            End Try

            Return configServiceItem

        End Function

        ''' <summary>
        ''' Configuration service by primary key.
        ''' </summary>
        Public Function GetConfigurationService(idConfigurationService As Long) As Services.BusinessEntities.ConfigurationServiceDto Implements IContextManagerController.GetConfigurationService
            Dim configServiceRepo As ConfigurationServiceRepository = New ConfigurationServiceRepository(_ConnectionString)
            Dim configServiceItem As BusinessEntities.ConfigurationServiceDto = Nothing
            Try

                configServiceItem = configServiceRepo.FindSingle(Function(f) f.PK_ConfigurationService = idConfigurationService)

            Catch ex As Exception
                Throw ex
            End Try

            Return configServiceItem
        End Function

        ''' <summary>
        ''' All configuration services, fetched with no filter.
        ''' </summary>
        Public Function GetAllConfigurationService() As List(Of Services.BusinessEntities.ConfigurationServiceDto) Implements IContextManagerController.GetAllConfigurationService
            Dim configServiceRepo As ConfigurationServiceRepository = New ConfigurationServiceRepository(_ConnectionString)
            Dim ConfigurationServiceList As List(Of BusinessEntities.ConfigurationServiceDto) = Nothing
            Try
                ConfigurationServiceList = configServiceRepo.Find(Nothing)
            Catch ex As Exception
                Throw ex
            End Try
            Return ConfigurationServiceList
        End Function

        ''' <summary>
        ''' Updates a configuration service from the caller's DTO and maps the result before
        ''' SaveChanges.
        ''' </summary>
        Public Function UpdateConfigurationService(objConfigurationService As Services.BusinessEntities.ConfigurationServiceDto) As Services.BusinessEntities.ConfigurationServiceDto Implements IContextManagerController.UpdateConfigurationService
            Dim configServiceRepo As ConfigurationServiceRepository = New ConfigurationServiceRepository(_ConnectionString)
            Dim result As BusinessEntities.ConfigurationServiceDto = Nothing
            Try
                result = ConfigurationServiceRepository.GetDto(configServiceRepo.Update(objConfigurationService))
                configServiceRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Delegates the FindExpression to the repository search, then calls SaveChanges on that
        ''' repository.
        ''' </summary>
        Public Function SearchConfigurationService(expression As BusinessEntities.FindExpression) As System.Collections.Generic.List(Of Services.BusinessEntities.ConfigurationServiceDto) Implements IContextManagerController.SearchConfigurationService
            Dim configServiceRepo As ConfigurationServiceRepository = New ConfigurationServiceRepository(_ConnectionString)
            Dim ConfigurationServiceList As List(Of BusinessEntities.ConfigurationServiceDto) = Nothing
            Try
                ConfigurationServiceList = configServiceRepo.SearchConfigurationService(expression)
                configServiceRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try
            Return ConfigurationServiceList
        End Function
#End Region

#Region "BackDoor"

        ''' <summary>
        ''' Stores a back-door user after replacing Password with DataHasher.GetMD5Hash of the given
        ''' value. The caller's DTO is changed as well, and the store holds only the hash.
        ''' </summary>
        Public Function AddBackDoor(objBackDoor As Services.BusinessEntities.BackDoorDto) As Services.BusinessEntities.BackDoorDto Implements IContextManagerController.AddBackDoor

            Dim backDoorRepo As BackDoorRepository = New BackDoorRepository(_ConnectionString)
            Dim backDoorEntity As DataAccess.BackDoor = Nothing, backDoorItem As Services.BusinessEntities.BackDoorDto = Nothing

            Try

                ' encrypt info
                objBackDoor.Password = DataHasher.GetMD5Hash(objBackDoor.Password)

                backDoorEntity = backDoorRepo.Create(objBackDoor)
                backDoorRepo.SaveChanges()
                backDoorItem = BackDoorRepository.GetDto(backDoorEntity)

            Catch ex As Exception
                Throw ex
            End Try

            Return backDoorItem

        End Function

        ''' <summary>
        ''' All back-door users with no filter, each carrying its stored hash.
        ''' </summary>
        Public Function GetAllBackDoors() As List(Of BusinessEntities.BackDoorDto) Implements IContextManagerController.GetAllBackDoors
            Dim backDoorRepo As BackDoorRepository = New BackDoorRepository(_ConnectionString)
            Dim backDoors As List(Of BusinessEntities.BackDoorDto) = Nothing
            Try
                backDoors = backDoorRepo.Find(Nothing)
            Catch ex As Exception
                Throw ex
            End Try
            Return backDoors
        End Function

        ''' <summary>
        ''' Single back-door user by primary key.
        ''' </summary>
        Public Function GetBackDoor(idBackDoor As Long) As Services.BusinessEntities.BackDoorDto Implements IContextManagerController.GetBackDoor
            Dim backDoorRepo As BackDoorRepository = New BackDoorRepository(_ConnectionString)
            Dim backDoorItem As BusinessEntities.BackDoorDto = Nothing
            Try

                backDoorItem = backDoorRepo.FindSingle(Function(f) f.PK_BackDoor = idBackDoor)

            Catch ex As Exception
                Throw ex
            End Try

            Return backDoorItem
        End Function

        ''' <summary>
        ''' Hashes objBackDoor.Password on every call, so the DTO must carry the plain password.
        ''' Passing the hash read back from GetBackDoor would store a hash of that hash.
        ''' </summary>
        Public Function UpdateBackDoor(objBackDoor As Services.BusinessEntities.BackDoorDto) As Services.BusinessEntities.BackDoorDto Implements IContextManagerController.UpdateBackDoor
            Dim backDoorRepo As BackDoorRepository = New BackDoorRepository(_ConnectionString)
            Dim result As BusinessEntities.BackDoorDto = Nothing
            Try


                ' encrypt info
                objBackDoor.Password = DataHasher.GetMD5Hash(objBackDoor.Password)

                result = BackDoorRepository.GetDto(backDoorRepo.Update(objBackDoor))
                backDoorRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Delegates the FindExpression to the back-door repository's search, then calls
        ''' SaveChanges.
        ''' </summary>
        Public Function SearchBackDoor(expression As BusinessEntities.FindExpression) As System.Collections.Generic.List(Of Services.BusinessEntities.BackDoorDto) Implements IContextManagerController.SearchBackDoor
            Dim backDoorRepo As BackDoorRepository = New BackDoorRepository(_ConnectionString)
            Dim backDoorList As List(Of BusinessEntities.BackDoorDto) = Nothing
            Try
                backDoorList = backDoorRepo.SearchBackDoor(expression)
                backDoorRepo.SaveChanges()
            Catch ex As Exception
                Throw ex
            End Try
            Return backDoorList
        End Function

#End Region

#Region "Business Logic"

        ''' <summary>
        ''' Company whose BillingIdentifier equals billingCode exactly. GetDataServerByBillingCode
        ''' and GetImageServerByBillingCode both start from this lookup.
        ''' </summary>
        Public Function GetCompanyByBillingCode(billingCode As String) As Services.BusinessEntities.CompanyDto Implements IContextManagerController.GetCompanyByBillingCode
            Dim cRepository As CompanyRepository = Nothing
            Dim companyItem As BusinessEntities.CompanyDto = Nothing

            Try

                cRepository = New CompanyRepository(_ConnectionString)

                companyItem = cRepository.FindSingle(Function(f) f.BillingIdentifier = billingCode)

            Catch ex As Exception
                Throw ex
            End Try
            Return companyItem
        End Function
        ''' <summary>
        ''' Data server of a company, found by FindSingle on FK_Company.
        ''' </summary>
        Public Function GetDataServerByCompany(objCompany As Services.BusinessEntities.CompanyDto) As Services.BusinessEntities.DataServerDto Implements IContextManagerController.GetDataServerByCompany
            Dim dataServerRepo As DataServerRepository = New DataServerRepository(_ConnectionString)
            Dim dataServerItem As BusinessEntities.DataServerDto = Nothing
            Try

                dataServerItem = dataServerRepo.FindSingle(Function(f) f.FK_Company = objCompany.PK_Company)

            Catch ex As Exception
                Throw ex
            End Try
            Return dataServerItem
        End Function
        ''' <summary>
        ''' All image servers of one company in repository order. The Using block disposes the
        ''' repository afterwards.
        ''' </summary>
        Public Function GetAllImageServersByCompany(CompanyID As Long) As List(Of Services.BusinessEntities.ImageServerDto) Implements IContextManagerController.GetAllImageServersByCompany
            Dim ImageServerList As List(Of Services.BusinessEntities.ImageServerDto) = Nothing
            Try
                Using mImageServerRepository As ImageServerRepository = New ImageServerRepository(_ConnectionString)
                    ImageServerList = mImageServerRepository.Find(Function(x) x.FK_Company = CompanyID)
                End Using

            Catch ex As Exception
                Throw ex
            End Try
            Return ImageServerList
        End Function

        ''' <summary>
        ''' Configuration service whose Name equals configname exactly.
        ''' </summary>
        Public Function GetServiceConfigurationByName(configname As String) As Services.BusinessEntities.ConfigurationServiceDto Implements IContextManagerController.GetServiceConfigurationByName
            Dim configurationRepository As ConfigurationServiceRepository = New ConfigurationServiceRepository(_ConnectionString)
            Dim configurationDto As BusinessEntities.ConfigurationServiceDto = Nothing
            Try
                configurationDto = configurationRepository.FindSingle(Function(f) f.Name = configname)
            Catch ex As Exception
                Throw ex
            End Try
            Return configurationDto
        End Function


        ''' <summary>
        ''' Returns True only when one company matches both the billing identifier and the AES hash.
        ''' A match on just one of them, or on neither, gives False.
        ''' </summary>
        Public Function ValidateBillingCertificate(billingCode As String, aesHash As String) As Boolean Implements IContextManagerController.ValidateBillingCertificate

            Dim iValidation As Boolean = False
            Dim companyRepo As CompanyRepository = Nothing
            Dim companyItem As BusinessEntities.CompanyDto = Nothing

            Try

                companyRepo = New CompanyRepository(_ConnectionString)

                companyItem = companyRepo.FindSingle(Function(c) c.BillingIdentifier = billingCode AndAlso
                                                                c.AesHash = aesHash)

                If companyItem IsNot Nothing Then iValidation = True

            Catch ex As Exception
                Throw ex
            End Try

            Return iValidation

        End Function
        ''' <summary>
        ''' Each configuration method builds a new ACT3ServiceConfigurator from
        ''' DefaultConfigurationFile and MasterKey. They rely on a file-based constructor having set
        ''' the file name; the other constructors leave it Nothing.
        ''' </summary>
        Public Function GetConfiguration(config As ServiceConfiguration, wsHttpEndpoint As Type, Optional streamedEndpoint As EndpointObject = Nothing, Optional updaterEndpoint As EndpointObject = Nothing) As ServiceConfiguration Implements IContextManagerController.GetConfiguration

            Dim configurator As ACT3ServiceConfigurator = New ACT3ServiceConfigurator(DefaultConfigurationFile, MasterKey)

            Try
                Return configurator.GetConfiguration(config, wsHttpEndpoint, streamedEndpoint, updaterEndpoint)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Also hands this controller to the configurator along with the configuration name.
        ''' </summary>
        Public Function GetServiceConfiguration(config As ServiceConfiguration, configurationName As String) As Services.BusinessEntities.ServiceConfigurationEntity Implements IContextManagerController.GetServiceConfiguration

            Dim configurator As ACT3ServiceConfigurator = New ACT3ServiceConfigurator(DefaultConfigurationFile, MasterKey)
            Try
                Return configurator.GetServiceConfiguration(config, configurationName, Me)
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Builds the context manager's own service configuration through a fresh configurator.
        ''' </summary>
        Public Function GetContextManagerConfiguration(config As ServiceConfiguration, wsHttpEndpoint As Type) As ServiceConfiguration Implements IContextManagerController.GetContextManagerConfiguration

            Dim configurator As ACT3ServiceConfigurator = New ACT3ServiceConfigurator(DefaultConfigurationFile, MasterKey)

            Try
                Return configurator.GetContextManagerServiceConfiguration(config, wsHttpEndpoint)
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Builds the default service configuration through a fresh configurator.
        ''' </summary>
        Public Function GetDefaultConfiguration(config As ServiceConfiguration, wsHttpEndpoint As Type) As ServiceConfiguration Implements IContextManagerController.GetDefaultConfiguration

            Dim configurator As ACT3ServiceConfigurator = New ACT3ServiceConfigurator(DefaultConfigurationFile, MasterKey)

            Try
                Return configurator.GetDefaultConfiguration(config, wsHttpEndpoint)
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Resolves billing code to company, then company to data server through
        ''' GetDataServerByCompany. Nothing at either step returns Nothing.
        ''' </summary>
        Public Function GetDataServerByBillingCode(billingCode As String) As BusinessEntities.DataServerDto Implements IContextManagerController.GetDataServerByBillingCode
            Dim iCompanyDto As BusinessEntities.CompanyDto = Nothing
            Dim iDataServerDto As BusinessEntities.DataServerDto = Nothing

            Try

                iCompanyDto = Me.GetCompanyByBillingCode(billingCode)

                If iCompanyDto Is Nothing Then Return Nothing
                iDataServerDto = GetDataServerByCompany(iCompanyDto)
                If iDataServerDto Is Nothing Then Return Nothing

                Return iDataServerDto

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Same chain as GetDataServerByBillingCode, but ends at the company's image server flagged
        ''' _Default.
        ''' </summary>
        Public Function GetImageServerByBillingCode(billingCode As String) As BusinessEntities.ImageServerDto Implements IContextManagerController.GetImageServerByBillingCode
            Dim iImageServerDto As BusinessEntities.ImageServerDto = Nothing
            Dim iCompanyDto As BusinessEntities.CompanyDto = Nothing

            Try

                iCompanyDto = Me.GetCompanyByBillingCode(billingCode)

                If iCompanyDto Is Nothing Then Return Nothing

                iImageServerDto = GetDefaultImageServer(iCompanyDto)
                If iImageServerDto Is Nothing Then Return Nothing

                Return iImageServerDto

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Loads every back-door user and filters in memory on exact user name and password. Stored
        ''' passwords are the DataHasher.GetMD5Hash values written by AddBackDoor and
        ''' UpdateBackDoor, so password must be hashed the same way to match.
        ''' </summary>
        Public Function IsUserBackDoor(username As String, password As String) As Boolean Implements IContextManagerController.IsUserBackDoor
            Dim backDoorList As List(Of BusinessEntities.BackDoorDto) = Nothing
            Dim backDoorRepo As BackDoorRepository = New BackDoorRepository(_ConnectionString)
            Dim IsBackDoor As Boolean = False

            Try
                ' Find(Nothing) reads all rows before filtering, so the work grows with the number
                ' of back-door users.
                backDoorList = backDoorRepo.Find(Nothing).Where(Function(d) d.UserName = username AndAlso d.Password = password).ToList()
                If backDoorList.Count > 0 Then

                    IsBackDoor = True
                End If

            Catch ex As Exception
                Throw ex
            End Try
            Return IsBackDoor
        End Function

        ''' <summary>
        ''' Same match as IsUserBackDoor, but through FindSingle, returning the user instead of a
        ''' flag. The password again has to be the stored hash.
        ''' </summary>
        Public Function GetUserBackDoor(username As String, password As String) As BusinessEntities.BackDoorDto Implements IContextManagerController.GetUserBackDoor
            Dim backDoorRepo As BackDoorRepository = New BackDoorRepository(_ConnectionString)
            Dim backDoorItem As BusinessEntities.BackDoorDto = Nothing

            Try
                backDoorItem = backDoorRepo.FindSingle(Function(b) b.UserName = username AndAlso b.Password = password)

            Catch ex As Exception
                Throw ex
            End Try
            Return backDoorItem
        End Function

        ''' <summary>
        ''' Writes fixed settings. It serializes a ConnectionString built from constant values,
        ''' encrypts it with MasterKey and stores it as ConnectionInfo of the data server with key
        ''' 6. It then saves a service configuration with fixed values under
        ''' "ACT3ServiceConfigurationDefault". There is no Try block, so failures reach the caller
        ''' with their original stack.
        ''' </summary>
        Public Sub SaveConfiguration()
            Dim dataServerItem As BusinessEntities.DataServerDto
            Dim dataServerRepo As DataServerRepository = New DataServerRepository(_ConnectionString)

            Dim connStringObj As BusinessEntities.ConnectionString = New BusinessEntities.ConnectionString

            Dim serializedValue As String

            Dim startup As BusinessEntities.ServiceConfigurationEntity, configurationManager As ManagerServiceConfiguration

            With connStringObj
                .Host = "db-server.example"
                .DataBase = "DEV.SOLNEVAN.Client"
                .UserName = "sa"
                .Password = "YOUR_PASSWORD"
            End With

            ' If FindSingle returns Nothing for this key, the ConnectionInfo assignment below
            ' raises NullReferenceException.
            dataServerItem = dataServerRepo.FindSingle(Function(x) x.PK_DataServer = 6)
            serializedValue = ACT3Serializer.SerializeObject(Of BusinessEntities.ConnectionString)(connStringObj)

            dataServerItem.ConnectionInfo = Security.Encryption.ACT3ChilkatEncryption.Encrypt(serializedValue, MasterKey)
            dataServerRepo.Update(dataServerItem)
            dataServerRepo.SaveChanges()

            '=========================================================================================================================
            '=========== CREATE SERVICE CONFIGURATION 
            startup = New BusinessEntities.ServiceConfigurationEntity
            startup.ServiceDescription = "ACT3Service"
            startup.CertificateSerialNumber = ChrW(&H200E) & ChrW(&H200E) & ChrW(&H200E) & "cfb8e8b13a135a854eaadbf2803218b5"
            startup.ShowMetadata = True
            startup.DebugMode = True

            ' Receive, send and inactivity timeouts are all five minutes.
            startup.ReceiveTimeOut = TimeSpan.FromMinutes(5)
            startup.SendTimeOut = TimeSpan.FromMinutes(5)
            startup.InactivitySessionTimeOut = TimeSpan.FromMinutes(5)
            ' Saved through ManagerServiceConfiguration against DefaultConfigurationFile, so a
            ' constructor must have set the file name.
            configurationManager = New ManagerServiceConfiguration(DefaultConfigurationFile, MasterKey)
            configurationManager.SaveServiceConfiguration(startup, "ACT3ServiceConfigurationDefault")

        End Sub
        ''' <summary>
        ''' Reads the default configuration file again on each call and returns the BillingCode from
        ''' its server info. It returns an empty string when deserialization gives Nothing.
        ''' </summary>
        Public Function GetDefaultBillingCode() As String
            Dim cs As BusinessEntities.ConnectionString = Nothing
            Dim _billingcode As String = String.Empty

            Try
                ' Replaces the FileReader field with a fresh reader, so later IO File calls use
                ' this new instance.
                FileReader = New ACT3XMLConfigurationFile()
                Dim backendFile As BackendFileContent = FileReader.ReadDefaultFile(DefaultConfigurationFile, MasterKey)

                cs = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(backendFile.SerializedServerInfo)


                If cs IsNot Nothing Then
                    _billingcode = cs.BillingCode
                End If

            Catch ex As Exception
                Throw ex
            End Try
            Return _billingcode
        End Function
        ''' <summary>
        ''' Fills only Companies, with the sorted ID and name list from GetAllCompaniesCMWP. Other
        ''' members keep their defaults, and errors are not caught.
        ''' </summary>
        Public Function GetContextManagerResource() As ContextManagerResourceCMWP Implements IContextManagerController.GetContextManagerResource
            Dim response As New ContextManagerResourceCMWP

            With response
                .Companies = GetAllCompaniesCMWP()
            End With
            Return response
        End Function


#End Region

#Region "IO File"


        ''' <summary>
        ''' Forwards to FileReader; the catch only rethrows, and the Boolean result is the reader's.
        ''' </summary>
        Public Function CreateXMLBackendFile(xmlFilePath As String, strConnectionString As String, strBackend As String) As Boolean Implements IContextManagerController.CreateXMLBackendFile
            Dim response As Boolean = False

            Try
                response = FileReader.CreateXMLBackendFile(xmlFilePath, strConnectionString, strBackend)
            Catch ex As Exception
                Throw ex
            End Try
            Return response
        End Function

        ''' <summary>
        ''' Writes one node value to a file through FileReader and returns its result.
        ''' </summary>
        Public Function CreateFile(strFilePath As String, strNode As String, strNodeValue As String) As Boolean Implements IContextManagerController.CreateFile
            Dim response As Boolean = False
            Try
                response = FileReader.CreateFile(strFilePath, strNode, strNodeValue)
            Catch ex As Exception
                Throw ex
            End Try

            Return response
        End Function

        ''' <summary>
        ''' The MasterKey parameter shadows the field, so the caller's key decrypts the file, not
        ''' the controller's.
        ''' </summary>
        Public Function ReadDefaultFile(strFileName As String, MasterKey As String) As Services.BusinessLogic.Utilities.BackendFileContent Implements IContextManagerController.ReadDefaultFile
            Dim response As Services.BusinessLogic.Utilities.BackendFileContent = Nothing
            Try
                response = FileReader.ReadDefaultFile(strFileName, MasterKey)
            Catch ex As Exception
                Throw ex
            End Try
            Return response
        End Function


        ''' <summary>
        ''' The same shadowing applies: the caller's MasterKey, not the field, is used to read the
        ''' node.
        ''' </summary>
        Public Function ReadFile(strFilePath As String, strNode As String, MasterKey As String) As String Implements IContextManagerController.ReadFile
            Dim response As String = String.Empty
            Try
                response = FileReader.ReadFile(strFilePath, strNode, MasterKey)
            Catch ex As Exception
                Throw ex
            End Try

            Return response
        End Function
        ''' <summary>
        ''' Uses nMasterKey from the caller, independent of the controller's own key.
        ''' </summary>
        Public Function ReadBackendFile(strFileName As String, nMasterKey As String) As Services.BusinessLogic.Utilities.BackendFileContent Implements IContextManagerController.ReadBackendFile
            Dim response As Services.BusinessLogic.Utilities.BackendFileContent = Nothing
            Try
                response = FileReader.ReadBackendFile(strFileName, nMasterKey)
            Catch ex As Exception
                Throw ex
            End Try
            Return response
        End Function

        ''' <summary>
        ''' Builds file content text from a connection string and backend name. With no Try, errors
        ''' pass straight through.
        ''' </summary>
        Public Function CreateFileContent(ByVal connectionString As String, ByVal backendType As String) As String Implements IContextManagerController.CreateFileContent
            Return FileReader.CreateFileContent(connectionString, backendType)
        End Function

        ''' <summary>
        ''' Text-based counterpart of ReadBackendFile, which
        ''' GetContextManagerConnectionFileFromContent also relies on.
        ''' </summary>
        Public Function ReadBackendFileFromContent(fileContent As String, nMasterKey As String) As Services.BusinessLogic.Utilities.BackendFileContent Implements IContextManagerController.ReadBackendFileFromContent
            Return FileReader.ReadBackendFileFromContent(fileContent, nMasterKey)
        End Function

#End Region


#Region "Connection Context"
        ''' <summary>
        ''' Looks up a cached context under the lock and returns a copy made by CloneDto, not the
        ''' cached instance. The copy is shallow, so reference fields such as Company or
        ''' ImageServers still point at the cached objects. A key stored with a Nothing value reads
        ''' the same as a missing key. A Nothing billing code makes TryGetValue throw
        ''' ArgumentNullException.
        ''' </summary>
        Protected Function GetCache(BillingCode As String) As ConnectionContext
            SyncLock syncObject
                Dim outContext As ConnectionContext = Nothing
                Dim CachedContext As ConnectionContext = Nothing
                ConnectionCache.TryGetValue(BillingCode, CachedContext)
                If CachedContext IsNot Nothing Then

                    outContext = CloneDto(CachedContext)
                    Return outContext
                Else
                    outContext = Nothing
                    Return outContext
                End If
            End SyncLock
        End Function

        ''' <summary>
        ''' Dictionary.Add throws when the key exists, and the empty catch ignores that. The first
        ''' context stored for a billing code therefore stays until RemoveCache; if two threads
        ''' build the same code, the one that adds first wins.
        ''' </summary>
        Protected Sub AddCache(BillingCode As String, nContext As ConnectionContext)
            SyncLock syncObject
                Try
                    ConnectionCache.Add(BillingCode, nContext)
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removing an absent key is a no-op, and the empty catch also hides the
        ''' ArgumentNullException a Nothing key would raise.
        ''' </summary>
        Public Sub RemoveCache(BillingCode As String)
            SyncLock syncObject
                Try
                    ConnectionCache.Remove(BillingCode)
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Creates a connection context based on a billing code
        ''' </summary>
        ''' <param name="BillingCode">Billing code to create the context</param>
        ''' <returns>Context with the related servers when available</returns>
        ''' <remarks>
        ''' Notes: if an Exception occurs while building one of the connections, that connection
        ''' is left empty
        ''' </remarks>
        Public Function GetConnectionContext(ByVal BillingCode As String) As ConnectionContext
            ' Replaced at once by GetCache's result, so this new instance is never returned.
            Dim outContext As New BusinessEntities.ConnectionContext
            Dim companyMasterKey As String = ""

            Try

                ' Created before the cache check, though only the rebuild path below uses it.
                Dim util As New ConnectionStringUtil(Me.MasterKey)
                util.ApplicationName = ApplicationName
                ' A hit returns a shallow copy straight away. It already holds the decrypted
                ' company key and connection strings, because only contexts that went through the
                ' steps below are stored.
                outContext = GetCache(BillingCode)
                If outContext Is Nothing Then
                    ' On a miss the context is loaded from the repository, and the Using block
                    ' disposes it before the connection strings are built.
                    Using connRepo As ConnectionRepository = New ConnectionRepository(_ConnectionString)
                        outContext = connRepo.GetConnectionContext(BillingCode)
                    End Using
                Else
                    Return outContext
                End If

                If outContext IsNot Nothing Then
                    If outContext.Company IsNot Nothing Then
                        ' The company key is stored encrypted with the controller's master key. If
                        ' decrypting yields blank text, a blank stored key falls back to the
                        ' controller's key. A non-blank stored key is then kept as is, as plain
                        ' text.
                        companyMasterKey = Security.Encryption.ACT3ChilkatEncryption.Decrypt(outContext.Company.MasterKey, Me.MasterKey)
                        If String.IsNullOrWhiteSpace(companyMasterKey) Then
                            If String.IsNullOrWhiteSpace(outContext.Company.MasterKey) Then
                                companyMasterKey = Me.MasterKey
                            Else
                                companyMasterKey = outContext.Company.MasterKey
                            End If
                        End If

                        ' Overwrites the key on the context itself, so the cached instance and its
                        ' later clones hold the resolved key.
                        outContext.Company.MasterKey = companyMasterKey
                    End If
                    ' Puts the context-manager connection string alongside the company's own
                    ' connections.
                    outContext.ContextManagerConnection = _ConnectionString
                    ' Each connection is built in its own Try, so a failure leaves only that field
                    ' as an empty string and the rest are still built.
                    Try
                        outContext.DataConnection = util.GetConnectionStringFromDataServer(outContext.DataServer, ConnectionTypeEnum.Default)
                    Catch ex As Exception
                        outContext.DataConnection = ""
                    End Try

                    Try
                        outContext.ReportingConnection = util.GetConnectionStringFromDataServer(outContext.DataServer, ConnectionTypeEnum.Reporting)
                    Catch ex As Exception
                        outContext.ReportingConnection = ""
                    End Try

                    Try
                        outContext.InternetDataConnection = util.GetConnectionStringFromInternetServer(outContext.InternetServer, ConnectionTypeEnum.Default)
                    Catch ex As Exception
                        outContext.InternetDataConnection = ""
                    End Try

                    ' Skipped when the list is Nothing or empty, leaving DefaultImageServer and
                    ' both image connections as the repository set them.
                    If outContext.ImageServers IsNot Nothing AndAlso outContext.ImageServers.Count > 0 Then
                        For Each Item In outContext.ImageServers
                            Try
                                ' A failure for one server blanks only that server's string, and
                                ' the loop moves on to the next server.
                                Item.ConnectionInfo = util.GetConnectionStringFromImageServer(Item, ConnectionTypeEnum.Default)
                            Catch ex As Exception
                                Item.ConnectionInfo = ""
                            End Try
                            Try
                                Item.ReportingConnectionInfo = util.GetConnectionStringFromImageServer(Item, ConnectionTypeEnum.Reporting)
                            Catch ex As Exception
                                Item.ReportingConnectionInfo = ""
                            End Try
                        Next

                        ' The first image server in list order becomes the default, not one chosen
                        ' by the _Default flag that GetDefaultImageServer checks.
                        outContext.DefaultImageServer = outContext.ImageServers.FirstOrDefault()
                        Try
                            If outContext.DefaultImageServer IsNot Nothing Then
                                outContext.ImageConnection = outContext.DefaultImageServer.ConnectionInfo
                            End If
                        Catch ex As Exception
                            outContext.ImageConnection = ""
                        End Try

                        Try
                            If outContext.DefaultImageServer IsNot Nothing Then
                                outContext.ReportingImageConnection = outContext.DefaultImageServer.ReportingConnectionInfo
                            End If
                        Catch ex As Exception
                            outContext.ReportingImageConnection = ""
                        End Try
                    End If

                End If

                ' Stores this same instance, not a copy, so changes the first caller makes to the
                ' result show in later cache hits. A Nothing result is cached too. GetCache treats
                ' it as a miss, so later calls reload from the repository, and AddCache cannot
                ' replace that entry because the key already exists.
                AddCache(BillingCode, outContext)
            Catch ex As Exception
                Throw ex
            End Try

            Return outContext
        End Function
#End Region


#Region "Clone Object"

        ''' <summary>
        ''' Makes a shallow copy by reflection. A new instance of the runtime type is made with
        ''' Activator.CreateInstance, which needs a public parameterless constructor, then each
        ''' instance field, public or not, is copied. Reference fields end up shared between copy
        ''' and original. A Nothing input returns Nothing.
        ''' </summary>
        Public Function CloneDto(Of TDto)(ByVal toClone As TDto) As TDto
            If toClone Is Nothing Then
                Return Nothing
            End If

            Dim fields() As System.Reflection.FieldInfo
            Dim oType As System.Type
            Dim newObject As TDto

            oType = toClone.GetType()

            ' GetFields on the runtime type leaves out private fields declared in base classes, so
            ' those keep whatever the constructor set.
            fields = oType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            newObject = CType(Activator.CreateInstance(oType), TDto)

            If newObject Is Nothing Then
                Return Nothing
            End If

            For Each fld As System.Reflection.FieldInfo In fields
                ' Copying fields instead of properties also copies auto-property backing fields,
                ' so property values carry over without running any setter.
                fld.SetValue(newObject, fld.GetValue(toClone))
            Next

            Return newObject
        End Function
#End Region

    End Class
End Namespace
