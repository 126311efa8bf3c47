' The tests share the Shared ContextManagerConnectionContext, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh database for a test class, with the schema of db/ laid on it. The servers are read
''' from CM_PG_HOST, CM_PG_PORT, CM_PG_USER, CM_PG_PASSWORD (and CM_MYSQL_... for MariaDB).
''' </summary>
Public MustInherit Class Database
    Implements IDisposable

    ''' <summary>
    ''' Twelve lowercase hex digits of a GUID with no hyphens keep the name unique per fixture and
    ''' usable unquoted in CREATE DATABASE; lowercase also matches how PostgreSQL folds unquoted
    ''' names.
    ''' </summary>
    Public ReadOnly Name As String = "cm_test_" & Guid.NewGuid().ToString("N").Substring(0, 12)
    Public ReadOnly Backend As BackendTypeEnum
    Public ReadOnly Host, Port, User, Password As String

    Protected Sub New(backend As BackendTypeEnum, prefix As String, defaultPort As String, script As String)
        Me.Backend = backend
        Host = Setting(prefix & "HOST", "127.0.0.1")
        Port = Setting(prefix & "PORT", defaultPort)
        User = Setting(prefix & "USER", "cmtest")
        Password = Setting(prefix & "PASSWORD", "cmtest")
        ' The database is created through the server connection because it does not exist yet; the
        ' schema script then runs against it as one command.
        Execute(ServerConnection(), "CREATE DATABASE " & Name)
        Execute(ConnectionString, File.ReadAllText(Path.Combine(FindFolder("db"), script)))
    End Sub

    Private Shared Function Setting(name As String, defaultValue As String) As String
        ' Only an unset variable falls back to the default; a variable set to an empty string
        ' stays empty.
        Return If(Environment.GetEnvironmentVariable(name), defaultValue)
    End Function

    ''' <summary>
    ''' A folder of the checkout, found from the test's working folder upwards.
    ''' </summary>
    Public Shared Function FindFolder(name As String) As String
        Dim folder = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' If no ancestor has the folder, Parent becomes Nothing at the root and the next FullName
        ' throws NullReferenceException.
        While Not Directory.Exists(Path.Combine(folder.FullName, name))
            folder = folder.Parent
        End While
        Return Path.Combine(folder.FullName, name)
    End Function

    Public MustOverride ReadOnly Property ConnectionString As String
    Protected MustOverride Function ServerConnection() As String
    Protected MustOverride Sub Execute(connectionString As String, sql As String)

    ''' <summary>
    ''' Points the repositories at this database, as the controller does from a backend file.
    ''' </summary>
    Public Function Use() As String
        ' Backend and connection string are set together so they always agree; tests that open
        ' other backends call Use again to restore both.
        ContextManagerConnectionContext.ConnectionContext.ConnectionBackend = Backend
        ContextManagerConnectionContext.ConnectionContext.ConnectionString = ConnectionString
        Return ConnectionString
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled open connections to the database would stop DROP DATABASE, so both libraries'
        ' pools are emptied first.
        NpgsqlConnection.ClearAllPools()
        MySqlConnection.ClearAllPools()
        Execute(ServerConnection(), "DROP DATABASE " & Name)
    End Sub
End Class

Public Class PostgreSqlDatabase
    Inherits Database

    Public Sub New()
        MyBase.New(BackendTypeEnum.PostgreSQL, "CM_PG_", "5432", "postgresql.sql")
    End Sub

    Public Overrides ReadOnly Property ConnectionString As String
        Get
            Return String.Format("user id={0};password={1};host={2};port={3};database={4}", User, Password, Host, Port, Name)
        End Get
    End Property

    Protected Overrides Function ServerConnection() As String
        ' Switches to the postgres maintenance database, because the test database cannot be
        ' dropped while connected to it and does not exist before it is created.
        Return ConnectionString.Replace("database=" & Name, "database=postgres")
    End Function

    Protected Overrides Sub Execute(connectionString As String, sql As String)
        Using connection As New NpgsqlConnection(connectionString), command As New NpgsqlCommand(sql, connection)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub
End Class

Public Class MySqlDatabase
    Inherits Database

    Public Sub New()
        MyBase.New(BackendTypeEnum.MySql, "CM_MYSQL_", "3306", "mysql.sql")
    End Sub

    Public Overrides ReadOnly Property ConnectionString As String
        Get
            ' The server connection carries no database, so appending one gives the test
            ' database's string, while CREATE and DROP run on the server form alone.
            Return ServerConnection() & ";database=" & Name
        End Get
    End Property

    Protected Overrides Function ServerConnection() As String
        Return String.Format("uid={0};pwd={1};server={2};port={3};SslMode=none", User, Password, Host, Port)
    End Function

    Protected Overrides Sub Execute(connectionString As String, sql As String)
        Using connection As New MySqlConnection(connectionString), command As New MySqlCommand(sql, connection)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub
End Class
