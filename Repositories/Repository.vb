''' <summary>
''' Shared behaviour of the repositories over one table, named like TEntity, whose key is
''' PK_ and the table name. Reads load the rows and filter them in memory with the caller's
''' predicate. Create, Update and Delete queue their write; SaveChanges runs the queue in one
''' transaction and sets generated keys on the created entities.
''' </summary>
Public Class Repository(Of TEntity As {Class, New}, TDto As {Class, New})
    Implements IDisposable

    Protected Shared ReadOnly TableName As String = GetType(TEntity).Name
    Protected Shared ReadOnly KeyProperty As PropertyInfo = GetType(TEntity).GetProperty("PK_" & TableName)
    ' The columns are the properties of a plain type; navigation properties are left out.
    Private Shared ReadOnly Columns As PropertyInfo() = GetType(TEntity).GetProperties().Where(Function(p) IsColumn(p.PropertyType)).ToArray()

    Protected ReadOnly ConnectionString As String
    Private ReadOnly Backend As BackendTypeEnum
    Private ReadOnly Pending As New List(Of Action(Of IDbConnection, IDbTransaction))

    ''' <summary>
    ''' The backend is the one set in ContextManagerConnectionContext.
    ''' </summary>
    Public Sub New(connectionString As String)
        Me.ConnectionString = connectionString
        Backend = ContextManagerConnectionContext.ConnectionContext.ConnectionBackend
    End Sub

    Private Shared Function IsColumn(type As Type) As Boolean
        type = If(Nullable.GetUnderlyingType(type), type)
        Return type.IsPrimitive OrElse type Is GetType(String) OrElse type Is GetType(Date) OrElse type Is GetType(Decimal) OrElse type Is GetType(Byte())
    End Function

    Public Shared Function GetDto(entity As TEntity) As TDto
        Return Map(Of TDto)(entity)
    End Function

    ''' <summary>
    ''' Copies the properties that source and target share by name and type.
    ''' </summary>
    Public Shared Function Map(Of TTarget As New)(source As Object) As TTarget
        If source Is Nothing Then Return Nothing
        Dim target As New TTarget
        For Each prop In GetType(TTarget).GetProperties()
            Dim sourceProp = source.GetType().GetProperty(prop.Name)
            If sourceProp IsNot Nothing AndAlso prop.CanWrite AndAlso prop.PropertyType.IsAssignableFrom(sourceProp.PropertyType) Then
                prop.SetValue(target, sourceProp.GetValue(source))
            End If
        Next
        Return target
    End Function

    Protected Function OpenConnection() As IDbConnection
        Dim connection As IDbConnection
        Select Case Backend
            Case BackendTypeEnum.PostgreSQL
                connection = New NpgsqlConnection(ConnectionString)
            Case BackendTypeEnum.MySql
                connection = New MySqlConnection(ConnectionString)
            Case Else
                connection = New SqlConnection(ConnectionString)
        End Select
        connection.Open()
        Return connection
    End Function

    ''' <summary>
    ''' Every row of the table. A repository whose entity has navigation properties fills them here.
    ''' </summary>
    Protected Friend Overridable Function Load() As List(Of TEntity)
        Using connection = OpenConnection()
            Return connection.Query(Of TEntity)("SELECT * FROM " & TableName & " ORDER BY " & KeyProperty.Name).ToList()
        End Using
    End Function

    ''' <summary>
    ''' The entity written for a DTO.
    ''' </summary>
    Protected Overridable Function ToEntity(dto As TDto) As TEntity
        Return Map(Of TEntity)(dto)
    End Function

    Protected Function FindEntities(predicate As Func(Of TEntity, Boolean)) As List(Of TEntity)
        Dim rows = Load()
        If predicate Is Nothing Then Return rows
        Return rows.Where(predicate).ToList()
    End Function

    ''' <summary>
    ''' The rows that match the predicate; Nothing gives every row.
    ''' </summary>
    Public Function Find(predicate As Func(Of TEntity, Boolean)) As List(Of TDto)
        Return FindEntities(predicate).Select(Function(e) GetDto(e)).ToList()
    End Function

    Public Function FindSingle(predicate As Func(Of TEntity, Boolean)) As TDto
        Return Find(predicate).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The rows that meet every condition of the expression; Nothing gives every row.
    ''' </summary>
    Public Function Search(expression As FindExpression) As List(Of TDto)
        Return Find(Function(e) expression Is Nothing OrElse expression.Conditions.All(Function(c) Matches(e, c)))
    End Function

    Private Shared Function Matches(entity As TEntity, condition As Criterion) As Boolean
        Dim value As Object = GetType(TEntity).GetProperty(condition.FieldName).GetValue(entity)
        If condition.Operator = CriterionOperator.Contains Then
            Return value IsNot Nothing AndAlso CStr(value).IndexOf(CStr(condition.Value), StringComparison.OrdinalIgnoreCase) >= 0
        End If
        Dim wanted As Object = condition.Value
        If value IsNot Nothing AndAlso wanted IsNot Nothing Then wanted = Convert.ChangeType(wanted, value.GetType())
        Select Case condition.Operator
            Case CriterionOperator.Equal
                Return Equals(value, wanted)
            Case CriterionOperator.NotEqual
                Return Not Equals(value, wanted)
            Case CriterionOperator.GreaterThan
                Return value IsNot Nothing AndAlso Comparer.Default.Compare(value, wanted) > 0
            Case Else
                Return value IsNot Nothing AndAlso Comparer.Default.Compare(value, wanted) < 0
        End Select
    End Function

    ''' <summary>
    ''' Queues the insert. A key set on the DTO is inserted as given; else the database makes it
    ''' and SaveChanges sets it on the returned entity.
    ''' </summary>
    Public Function Create(dto As TDto) As TEntity
        Dim entity = ToEntity(dto)
        Pending.Add(Sub(connection, transaction) Insert(connection, transaction, entity))
        Return entity
    End Function

    ''' <summary>
    ''' Queues the update of every column. A DTO whose key is 0 is inserted instead.
    ''' </summary>
    Public Function Update(dto As TDto) As TEntity
        Dim entity = ToEntity(dto)
        If CLng(KeyProperty.GetValue(entity)) = 0 Then
            Pending.Add(Sub(connection, transaction) Insert(connection, transaction, entity))
        Else
            Dim assignments = Columns.Where(Function(c) c.Name <> KeyProperty.Name).Select(Function(c) c.Name & " = @" & c.Name)
            Dim sql = "UPDATE " & TableName & " SET " & String.Join(", ", assignments) & " WHERE " & KeyProperty.Name & " = @" & KeyProperty.Name
            Pending.Add(Sub(connection, transaction) connection.Execute(sql, Parameters(entity), transaction))
        End If
        Return entity
    End Function

    Public Sub Delete(dto As TDto)
        Dim entity = ToEntity(dto)
        Dim sql = "DELETE FROM " & TableName & " WHERE " & KeyProperty.Name & " = @" & KeyProperty.Name
        Pending.Add(Sub(connection, transaction) connection.Execute(sql, Parameters(entity), transaction))
    End Sub

    Public Sub SaveChanges()
        If Pending.Count = 0 Then Return
        Using connection = OpenConnection(), transaction = connection.BeginTransaction()
            For Each work In Pending
                work(connection, transaction)
            Next
            transaction.Commit()
        End Using
        Pending.Clear()
    End Sub

    Private Sub Insert(connection As IDbConnection, transaction As IDbTransaction, entity As TEntity)
        Dim generated = CLng(KeyProperty.GetValue(entity)) = 0
        Dim names = Columns.Where(Function(c) Not generated OrElse c.Name <> KeyProperty.Name).Select(Function(c) c.Name).ToList()
        Dim sql = "INSERT INTO " & TableName & " (" & String.Join(", ", names) & ") VALUES (@" & String.Join(", @", names) & ")"
        If Not generated Then
            connection.Execute(sql, Parameters(entity), transaction)
            Return
        End If

        Dim key As Object
        Select Case Backend
            Case BackendTypeEnum.PostgreSQL
                key = connection.ExecuteScalar(sql & " RETURNING " & KeyProperty.Name, Parameters(entity), transaction)
            Case BackendTypeEnum.MySql
                connection.Execute(sql, Parameters(entity), transaction)
                key = connection.ExecuteScalar("SELECT LAST_INSERT_ID()", Nothing, transaction)
            Case Else
                key = connection.ExecuteScalar(sql & "; SELECT CAST(SCOPE_IDENTITY() AS BIGINT)", Parameters(entity), transaction)
        End Select
        KeyProperty.SetValue(entity, Convert.ToInt64(key))
    End Sub

    Private Shared Function Parameters(entity As TEntity) As DynamicParameters
        Dim values As New DynamicParameters()
        For Each column In Columns
            ' A null binary value keeps its type, so SQL Server does not read it as text.
            values.Add(column.Name, column.GetValue(entity), If(column.PropertyType Is GetType(Byte()), DbType.Binary, CType(Nothing, DbType?)))
        Next
        Return values
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Pending.Clear()
    End Sub

End Class
