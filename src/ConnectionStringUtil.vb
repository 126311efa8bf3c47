' Turns encrypted, DataContract-serialized connection details into provider-specific connection
' strings. Each public entry point decrypts a stored value with the master key given to the
' constructor and deserializes it into a ConnectionString entity through ACT3Serializer. It then
' passes the entity, with the server's database provider, to ConvertToConnectionString, which
' picks the SQL Server, PostgreSQL or MySQL format. The format methods return an empty string
' whenever a required field is missing. An empty result can therefore mean missing input, an
' unread connection type or an incomplete entity. Errors from decryption or deserialization
' propagate to the caller.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Security.Encryption

Public Class ConnectionStringUtil


    ''' <summary>
    ''' This key is passed to every decryption. When it is null or empty, the three server methods
    ''' return an empty string without decrypting anything.
    ''' </summary>
    Private _masterKey As String

    ''' <summary>
    ''' Placeholders 0 to 8 map, in order, to host, database, user, password, timeout, integrated
    ''' security, encrypt, trust-server-certificate and ApplicationName.
    ''' </summary>
    Const SQL_CONN_FORMAT = "data source={0};initial catalog={1};user id={2};password={3};Connection Timeout={4}; integrated security={5}; encrypt={6};trustServerCertificate={7};Application Name={8}"
    ''' <summary>
    ''' Example: user u, password p, host db1, port 5432 and database Sales give user
    ''' id=u;password=p;host=db1;port=5432;database=Sales.
    ''' </summary>
    Const POSTGRESQL_CONN_FORMAT = "user id={0};password={1};host={2};port={3};database={4}"
    Const MYSQL_CONN_FORMAT = "uid={0};pwd={1};server={2};port={3};database={4};persistsecurityinfo=True;SslMode=none"

    ''' <summary>
    ''' Only the SQL Server format uses this value. It defaults to Tier3 and can be changed before a
    ''' conversion method is called.
    ''' </summary>
    Public Property ApplicationName As String

    Public Sub New(ByVal MasterKey As String)
        _masterKey = MasterKey
        Me.ApplicationName = "Tier3"
    End Sub

    ''' <summary>
    ''' The result starts as a new empty ConnectionString, so blank input or a blank decryption
    ''' result returns that empty entity rather than Nothing. Unlike the server methods, this one
    ''' does not check the master key before decrypting.
    ''' </summary>
    Public Function GetConnectionObjectFromConnectionString(ByVal nConnectionString As String) As BusinessEntities.ConnectionString
        Dim output As New ConnectionString
        Dim dConnectionString As String = ""

        Try

            If Not String.IsNullOrWhiteSpace(nConnectionString) Then
                dConnectionString = ACT3ChilkatEncryption.Decrypt(nConnectionString, _masterKey)
            End If

            If Not String.IsNullOrWhiteSpace(dConnectionString) Then
                output = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(dConnectionString)
            End If


        Catch ex As Exception
            Throw ex
        End Try

        Return output
    End Function

    ''' <summary>
    ''' Only the Default connection type is read here. Any other type leaves connObject as Nothing,
    ''' so the format step returns an empty string. FK_DataBaseProvider must have a value, because
    ''' reading Value of an empty nullable throws InvalidOperationException.
    ''' </summary>
    Public Function GetConnectionStringFromInternetServer(ByVal dataServer As InternetServerDto, connectionType As Controller.ConnectionTypeEnum) As String

        If Not dataServer Is Nothing AndAlso Not String.IsNullOrEmpty(_masterKey) Then

            Try
                Dim dConnstring As String = Nothing
                Dim connObject As BusinessEntities.ConnectionString = Nothing

                Select Case connectionType
                    Case Controller.ConnectionTypeEnum.Default
                        If Not String.IsNullOrEmpty(dataServer.ConnectionInfo) Then
                            dConnstring = ACT3ChilkatEncryption.Decrypt(dataServer.ConnectionInfo, _masterKey)
                            connObject = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(dConnstring)
                        End If
                    Case Else
                End Select


                Return ConvertToConnectionString(connObject, CType(dataServer.FK_DataBaseProvider.Value, BusinessEntities.DataBaseProviderEnum))


            Catch ex As Exception
                Throw ex
            End Try

        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Default reads ConnectionInfo and Reporting reads ReportingConnectionInfo, and each field is
    ''' decrypted separately. A type other than these two, or an empty field, produces an empty
    ''' string.
    ''' </summary>
    Public Function GetConnectionStringFromDataServer(ByVal dataServer As DataServerDto, connectionType As Controller.ConnectionTypeEnum) As String

        If Not dataServer Is Nothing AndAlso Not String.IsNullOrEmpty(_masterKey) Then

            Try
                Dim dConnstring As String = Nothing
                Dim connObject As BusinessEntities.ConnectionString = Nothing

                Select Case connectionType
                    Case Controller.ConnectionTypeEnum.Default
                        If Not String.IsNullOrEmpty(dataServer.ConnectionInfo) Then
                            dConnstring = ACT3ChilkatEncryption.Decrypt(dataServer.ConnectionInfo, _masterKey)
                            connObject = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(dConnstring)
                        End If
                    Case Controller.ConnectionTypeEnum.Reporting
                        If Not String.IsNullOrEmpty(dataServer.ReportingConnectionInfo) Then
                            dConnstring = ACT3ChilkatEncryption.Decrypt(dataServer.ReportingConnectionInfo, _masterKey)
                            connObject = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(dConnstring)
                        End If
                End Select


                Return ConvertToConnectionString(connObject, CType(dataServer.FK_DataBaseProvider.Value, BusinessEntities.DataBaseProviderEnum))


            Catch ex As Exception
                Throw ex
            End Try

        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Follows the same flow as GetConnectionStringFromDataServer, applied to the image server's
    ''' two encrypted fields.
    ''' </summary>
    Public Function GetConnectionStringFromImageServer(ByVal imageServer As ImageServerDto, connectionType As Controller.ConnectionTypeEnum) As String

        If Not imageServer Is Nothing AndAlso Not String.IsNullOrEmpty(_masterKey) Then

            Try
                Dim dConnstring As String = Nothing
                Dim connObject As BusinessEntities.ConnectionString = Nothing

                Select Case connectionType
                    Case Controller.ConnectionTypeEnum.Default
                        If Not String.IsNullOrEmpty(imageServer.ConnectionInfo) Then
                            dConnstring = ACT3ChilkatEncryption.Decrypt(imageServer.ConnectionInfo, _masterKey)
                            connObject = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(dConnstring)
                        End If
                    Case Controller.ConnectionTypeEnum.Reporting
                        If Not String.IsNullOrEmpty(imageServer.ReportingConnectionInfo) Then
                            dConnstring = ACT3ChilkatEncryption.Decrypt(imageServer.ReportingConnectionInfo, _masterKey)
                            connObject = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(dConnstring)
                        End If
                End Select


                Return ConvertToConnectionString(connObject, CType(imageServer.FK_DataBaseProvider.Value, BusinessEntities.DataBaseProviderEnum))


            Catch ex As Exception
                Throw ex
            End Try

        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Skips decryption because the entity is already in memory. A Nothing entity returns an empty
    ''' string before any provider is considered.
    ''' </summary>
    Public Function GetConnectionStringFromEntity(ByVal entity As ConnectionString, dbProvider As BusinessEntities.DataBaseProviderEnum) As String

        If Not entity Is Nothing Then

            Try
                Return ConvertToConnectionString(entity, dbProvider)
            Catch ex As Exception
                Throw ex
            End Try

        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' SqlServer and Datawarehouse share the SQL Server format. Any provider value not listed here
    ''' also falls back to that format.
    ''' </summary>
    Private Function ConvertToConnectionString(connsting As ConnectionString, dbProvider As BusinessEntities.DataBaseProviderEnum) As String

        Select Case dbProvider
            Case BusinessEntities.DataBaseProviderEnum.SqlServer, BusinessEntities.DataBaseProviderEnum.Datawarehouse
                Return ConvertToSqlConnectionString(connsting)
            Case BusinessEntities.DataBaseProviderEnum.PostgreSql
                Return ConvertToPostgreSqlConnectionString(connsting)
            Case BusinessEntities.DataBaseProviderEnum.MySql
                Return ConvertToMySqlConnectionString(connsting)
            Case Else
                Return ConvertToSqlConnectionString(connsting)
        End Select
    End Function

    ''' <summary>
    ''' Host, database, user, password and timeout must all be non-empty. Port is neither checked
    ''' nor used in this format. The three security flags are written in their own string forms.
    ''' </summary>
    Private Function ConvertToSqlConnectionString(connsting As ConnectionString) As String

        If Not connsting Is Nothing AndAlso
            Not String.IsNullOrEmpty(connsting.Host) AndAlso
            Not String.IsNullOrEmpty(connsting.DataBase) AndAlso
            Not String.IsNullOrEmpty(connsting.UserName) AndAlso
            Not String.IsNullOrEmpty(connsting.Password) AndAlso
            Not String.IsNullOrEmpty(connsting.ConnectionTimeOut) Then


            Return String.Format(
                SQL_CONN_FORMAT,
                connsting.Host,
                connsting.DataBase,
                connsting.UserName,
                connsting.Password,
                connsting.ConnectionTimeOut,
                connsting.IntegratedSecurity,
                connsting.Encrypt,
                connsting.TrustServerCertificate,
                Me.ApplicationName)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Requires a port instead of a timeout. The resulting string carries no timeout and no
    ''' application name.
    ''' </summary>
    Private Function ConvertToPostgreSqlConnectionString(connsting As ConnectionString) As String

        If Not connsting Is Nothing AndAlso
            Not String.IsNullOrEmpty(connsting.Host) AndAlso
            Not String.IsNullOrEmpty(connsting.DataBase) AndAlso
            Not String.IsNullOrEmpty(connsting.UserName) AndAlso
            Not String.IsNullOrEmpty(connsting.Password) AndAlso
            Not String.IsNullOrEmpty(connsting.Port) Then


            Return String.Format(
                POSTGRESQL_CONN_FORMAT,
                connsting.UserName,
                connsting.Password,
                connsting.Host,
                connsting.Port,
                connsting.DataBase)
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Requires the same fields as PostgreSQL. The values persistsecurityinfo=True and SslMode=none
    ''' are fixed in the format and are not taken from the entity's Encrypt flag.
    ''' </summary>
    Private Function ConvertToMySqlConnectionString(connsting As ConnectionString) As String

        If Not connsting Is Nothing AndAlso
            Not String.IsNullOrEmpty(connsting.Host) AndAlso
            Not String.IsNullOrEmpty(connsting.DataBase) AndAlso
            Not String.IsNullOrEmpty(connsting.UserName) AndAlso
            Not String.IsNullOrEmpty(connsting.Password) AndAlso
            Not String.IsNullOrEmpty(connsting.Port) Then


            Return String.Format(
                MYSQL_CONN_FORMAT,
                connsting.UserName,
                connsting.Password,
                connsting.Host,
                connsting.Port,
                connsting.DataBase)
        Else
            Return String.Empty
        End If

    End Function


End Class
