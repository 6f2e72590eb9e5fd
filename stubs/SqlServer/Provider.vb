' Stand-in for SQL Server's ADO.NET provider (System.Data.SqlClient): a DbProviderFactory with its
' connection, command, parameter, data reader and data adapter. The database is a SQLite file
' (Mono.Data.Sqlite); each command's T-SQL batch is run by Engine.vb. Registered in web.config
' as the invariant name "SqlServer".
Imports System.Data
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public NotInheritable Class SqlServerFactory
    Inherits DbProviderFactory
    Public Shared ReadOnly Instance As New SqlServerFactory()

    Public Overrides Function CreateConnection() As DbConnection
        Return New SqlServerConnection()
    End Function
    Public Overrides Function CreateCommand() As DbCommand
        Return New SqlServerCommand()
    End Function
    Public Overrides Function CreateParameter() As DbParameter
        Return New SqlServerParameter()
    End Function
    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New SqlServerDataAdapter()
    End Function
    Public Overrides Function CreateConnectionStringBuilder() As DbConnectionStringBuilder
        Return New DbConnectionStringBuilder()
    End Function
End Class

Public Class SqlServerException
    Inherits DbException
    Public Sub New(message As String, Optional inner As Exception = Nothing)
        MyBase.New(message, inner)
    End Sub
End Class

''' <summary>Connection string "Data Source=file"; |DataDirectory| is the AppDomain's DataDirectory (ASP.NET: App_Data), else BaseDirectory\App_Data.</summary>
Public Class SqlServerConnection
    Inherits DbConnection
    Private _cs As String = ""
    Private _state As ConnectionState = ConnectionState.Closed
    Friend Sqlite As SqliteConnection
    Friend FilePath As String

    Public Sub New()
    End Sub
    Public Sub New(connectionString As String)
        _cs = connectionString
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return _cs
        End Get
        Set(value As String)
            _cs = If(value, "")
        End Set
    End Property
    Public Overrides ReadOnly Property Database As String
        Get
            Return IO.Path.GetFileNameWithoutExtension(If(FilePath, ResolvePath(_cs)))
        End Get
    End Property
    Public Overrides ReadOnly Property DataSource As String
        Get
            Return If(FilePath, ResolvePath(_cs))
        End Get
    End Property
    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return "11.00.0000"
        End Get
    End Property
    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return _state
        End Get
    End Property
    Protected Overrides ReadOnly Property DbProviderFactory As DbProviderFactory
        Get
            Return SqlServerFactory.Instance
        End Get
    End Property

    Public Shared Function ResolvePath(cs As String) As String
        Dim b As New DbConnectionStringBuilder()
        b.ConnectionString = cs
        Dim file As String = Nothing
        For Each k In {"Data Source", "DataSource", "Database", "Initial Catalog"}
            If b.ContainsKey(k) Then file = Convert.ToString(b(k)) : Exit For
        Next
        If String.IsNullOrEmpty(file) Then Throw New ArgumentException("The connection string needs Data Source=<file>.")
        Dim marker = "|DataDirectory|"
        Dim p = file.IndexOf(marker, StringComparison.OrdinalIgnoreCase)
        If p >= 0 Then
            Dim dir = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
            If String.IsNullOrEmpty(dir) Then dir = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data")
            file = IO.Path.Combine(dir, file.Substring(p + marker.Length).TrimStart("\"c, "/"c))
        End If
        Return IO.Path.GetFullPath(file)
    End Function

    Public Overrides Sub Open()
        If _state = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
        Fns.RegisterAll()
        FilePath = ResolvePath(_cs)
        Dim dir = IO.Path.GetDirectoryName(FilePath)
        If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
        Sqlite = New SqliteConnection("Data Source=" & FilePath & ";Version=3")
        Sqlite.Open()
        Using cmd = Sqlite.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=30000; PRAGMA journal_mode=WAL; PRAGMA synchronous=NORMAL;"
            cmd.ExecuteNonQuery()
        End Using
        _state = ConnectionState.Open
    End Sub

    Public Overrides Sub Close()
        If Sqlite IsNot Nothing Then Sqlite.Dispose() : Sqlite = Nothing
        _state = ConnectionState.Closed
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Throw New NotSupportedException("ChangeDatabase is not supported by the SQL Server stand-in.")
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        If _state <> ConnectionState.Open Then Throw New InvalidOperationException("The connection is not open.")
        Return New SqlServerTransaction(Me, Sqlite.BeginTransaction())
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New SqlServerCommand() With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Close()
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class SqlServerTransaction
    Inherits DbTransaction
    Private ReadOnly _conn As SqlServerConnection
    Private ReadOnly _tx As SqliteTransaction
    Friend Sub New(conn As SqlServerConnection, tx As SqliteTransaction)
        _conn = conn : _tx = tx
    End Sub
    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _conn
        End Get
    End Property
    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return IsolationLevel.Serializable
        End Get
    End Property
    Public Overrides Sub Commit()
        _tx.Commit()
    End Sub
    Public Overrides Sub Rollback()
        _tx.Rollback()
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _tx.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>CommandText is a T-SQL batch (or, with CommandType.StoredProcedure, a procedure name); parameters are its @variables.</summary>
Public Class SqlServerCommand
    Inherits DbCommand
    Private ReadOnly _params As New SqlServerParameterCollection()
    Private _text As String = ""

    Public Sub New()
    End Sub
    Public Sub New(commandText As String, Optional connection As SqlServerConnection = Nothing)
        _text = commandText : DbConnection = connection
    End Sub

    Public Overrides Property CommandText As String
        Get
            Return _text
        End Get
        Set(value As String)
            _text = If(value, "")
        End Set
    End Property
    Public Overrides Property CommandTimeout As Integer = 30
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource
    Protected Overrides Property DbConnection As DbConnection
    Protected Overrides Property DbTransaction As DbTransaction
    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _params
        End Get
    End Property
    Public Shadows ReadOnly Property Parameters As SqlServerParameterCollection
        Get
            Return _params
        End Get
    End Property

    Public Overrides Sub Cancel()
    End Sub
    Public Overrides Sub Prepare()
    End Sub
    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New SqlServerParameter()
    End Function

    Private Function Run() As Session
        Dim conn = TryCast(DbConnection, SqlServerConnection)
        If conn Is Nothing OrElse conn.State <> ConnectionState.Open Then Throw New InvalidOperationException("The command needs an open SqlServerConnection.")
        Dim sql = _text
        If CommandType = CommandType.StoredProcedure Then
            sql = "EXEC " & _text & " " & String.Join(", ", _params.Items.Where(Function(p) p.Direction <> ParameterDirection.ReturnValue).Select(
                Function(p) "@" & p.Key & " = @" & p.Key & If(p.Direction = ParameterDirection.Input, "", " OUTPUT")))
        End If
        Dim s As New Session(conn.Sqlite, conn.FilePath)
        s.Run(sql, _params.Items.Select(Function(p) New KeyValuePair(Of String, Object)(p.Key, p.Value)))
        For Each p In _params.Items
            If p.Direction <> ParameterDirection.Input AndAlso s.TopScope.Vars.ContainsKey(p.Key.ToLowerInvariant()) Then
                p.Value = If(s.TopScope.Vars(p.Key.ToLowerInvariant()), DBNull.Value)
            End If
        Next
        Return s
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Dim s = Run()
        Return New SqlServerDataReader(s.Results, s.RecordsAffected, If((behavior And CommandBehavior.CloseConnection) <> 0, DbConnection, Nothing))
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Run().RecordsAffected
    End Function

    ''' <summary>First column of the first row of the first result set; Nothing when there is none.</summary>
    Public Overrides Function ExecuteScalar() As Object
        Dim s = Run()
        If s.Results.Count = 0 OrElse s.Results(0).Rows.Count = 0 Then Return Nothing
        Return s.Results(0).Rows(0)(0)
    End Function
End Class

Public Class SqlServerParameter
    Inherits DbParameter
    Private _name As String = ""
    Public Sub New()
    End Sub
    Public Sub New(name As String, value As Object)
        ParameterName = name : Me.Value = value
    End Sub
    Public Overrides Property DbType As DbType = DbType.String
    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean = True
    Public Overrides Property ParameterName As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = If(value, "")
        End Set
    End Property
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String = ""
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
    Public Overrides Property Value As Object
    Public Overrides Sub ResetDbType()
        DbType = DbType.String
    End Sub
    ''' <summary>The variable name: ParameterName without its @.</summary>
    Friend ReadOnly Property Key As String
        Get
            Return If(_name.StartsWith("@"), _name.Substring(1), _name)
        End Get
    End Property
End Class

Public Class SqlServerParameterCollection
    Inherits DbParameterCollection
    Friend ReadOnly Items As New List(Of SqlServerParameter)
    Private ReadOnly _sync As New Object

    Public Function AddWithValue(name As String, value As Object) As SqlServerParameter
        Dim p As New SqlServerParameter(name, value)
        Items.Add(p)
        Return p
    End Function
    Public Overrides Function Add(value As Object) As Integer
        Items.Add(DirectCast(value, SqlServerParameter))
        Return Items.Count - 1
    End Function
    Public Overrides Sub AddRange(values As Array)
        For Each v In values : Add(v) : Next
    End Sub
    Public Overrides Sub Clear()
        Items.Clear()
    End Sub
    Public Overrides Function Contains(value As Object) As Boolean
        Return Items.Contains(TryCast(value, SqlServerParameter))
    End Function
    Public Overrides Function Contains(value As String) As Boolean
        Return IndexOf(value) >= 0
    End Function
    Public Overrides Sub CopyTo(array As Array, index As Integer)
        CType(Items, ICollection).CopyTo(array, index)
    End Sub
    Public Overrides ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property
    Public Overrides Function GetEnumerator() As IEnumerator
        Return Items.GetEnumerator()
    End Function
    Protected Overrides Function GetParameter(index As Integer) As DbParameter
        Return Items(index)
    End Function
    Protected Overrides Function GetParameter(parameterName As String) As DbParameter
        Dim i = IndexOf(parameterName)
        If i < 0 Then Throw New IndexOutOfRangeException("No parameter " & parameterName)
        Return Items(i)
    End Function
    Public Overrides Function IndexOf(value As Object) As Integer
        Return Items.IndexOf(TryCast(value, SqlServerParameter))
    End Function
    Public Overrides Function IndexOf(parameterName As String) As Integer
        Dim key = If(parameterName, "").TrimStart("@"c)
        Return Items.FindIndex(Function(p) String.Equals(p.Key, key, StringComparison.OrdinalIgnoreCase))
    End Function
    Public Overrides Sub Insert(index As Integer, value As Object)
        Items.Insert(index, DirectCast(value, SqlServerParameter))
    End Sub
    Public Overrides ReadOnly Property IsFixedSize As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property IsSynchronized As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Sub Remove(value As Object)
        Items.Remove(TryCast(value, SqlServerParameter))
    End Sub
    Public Overrides Sub RemoveAt(index As Integer)
        Items.RemoveAt(index)
    End Sub
    Public Overrides Sub RemoveAt(parameterName As String)
        Items.RemoveAt(IndexOf(parameterName))
    End Sub
    Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
        Items(index) = DirectCast(value, SqlServerParameter)
    End Sub
    Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
        Items(IndexOf(parameterName)) = DirectCast(value, SqlServerParameter)
    End Sub
    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return _sync
        End Get
    End Property
End Class

Public Class SqlServerDataAdapter
    Inherits DbDataAdapter
    Public Sub New()
    End Sub
    Public Sub New(selectCommand As DbCommand)
        Me.SelectCommand = selectCommand
    End Sub
End Class

''' <summary>Serves the batch's result sets in order (NextResult), already read in full.</summary>
Public Class SqlServerDataReader
    Inherits DbDataReader
    Private ReadOnly _sets As List(Of ResultSet)
    Private ReadOnly _affected As Integer
    Private ReadOnly _closeConn As DbConnection
    Private _set As Integer
    Private _row As Integer = -1
    Private _closed As Boolean

    Friend Sub New(sets As List(Of ResultSet), affected As Integer, closeConn As DbConnection)
        _sets = sets : _affected = affected : _closeConn = closeConn
    End Sub

    Private ReadOnly Property Cur As ResultSet
        Get
            Return If(_set < _sets.Count, _sets(_set), Nothing)
        End Get
    End Property
    Private ReadOnly Property Row As Object()
        Get
            If Cur Is Nothing OrElse _row < 0 OrElse _row >= Cur.Rows.Count Then Throw New InvalidOperationException("Invalid attempt to read when no data is present.")
            Return Cur.Rows(_row)
        End Get
    End Property

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return 0
        End Get
    End Property
    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return If(Cur Is Nothing, 0, Cur.Names.Count)
        End Get
    End Property
    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return Cur IsNot Nothing AndAlso Cur.Rows.Count > 0
        End Get
    End Property
    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return _closed
        End Get
    End Property
    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return _affected
        End Get
    End Property
    Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return GetValue(ordinal)
        End Get
    End Property
    Default Public Overrides ReadOnly Property Item(name As String) As Object
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property

    Public Overrides Function Read() As Boolean
        If Cur Is Nothing Then Return False
        _row += 1
        Return _row < Cur.Rows.Count
    End Function
    Public Overrides Function NextResult() As Boolean
        _set += 1 : _row = -1
        Return _set < _sets.Count
    End Function
    Public Overrides Sub Close()
        _closed = True
        If _closeConn IsNot Nothing Then _closeConn.Close()
    End Sub

    Public Overrides Function GetName(ordinal As Integer) As String
        Return Cur.Names(ordinal)
    End Function
    Public Overrides Function GetOrdinal(name As String) As Integer
        Dim i = Cur.Names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        If i < 0 Then Throw New IndexOutOfRangeException(name)
        Return i
    End Function
    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        Return Cur.Types(ordinal)
    End Function
    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Dim t = Cur.Types(ordinal)
        If t Is GetType(Integer) Then Return "int"
        If t Is GetType(Long) Then Return "bigint"
        If t Is GetType(Boolean) Then Return "bit"
        If t Is GetType(DateTime) Then Return "datetime"
        If t Is GetType(Decimal) Then Return "decimal"
        If t Is GetType(Double) Then Return "float"
        If t Is GetType(Byte()) Then Return "varbinary"
        Return "nvarchar"
    End Function
    Public Overrides Function GetValue(ordinal As Integer) As Object
        Return Row(ordinal)
    End Function
    Public Overrides Function GetValues(values() As Object) As Integer
        Dim n = Math.Min(values.Length, FieldCount)
        Array.Copy(Row, values, n)
        Return n
    End Function
    Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
        Return Row(ordinal) Is DBNull.Value
    End Function
    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        Return Convert.ToBoolean(Row(ordinal))
    End Function
    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Return Convert.ToByte(Row(ordinal))
    End Function
    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
        Dim b = DirectCast(Row(ordinal), Byte())
        If buffer Is Nothing Then Return b.Length
        Dim n = CInt(Math.Max(0, Math.Min(length, b.Length - dataOffset)))
        Array.Copy(b, dataOffset, buffer, bufferOffset, n)
        Return n
    End Function
    Public Overrides Function GetChar(ordinal As Integer) As Char
        Return Convert.ToString(Row(ordinal))(0)
    End Function
    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
        Dim s = Convert.ToString(Row(ordinal))
        If buffer Is Nothing Then Return s.Length
        Dim n = CInt(Math.Max(0, Math.Min(length, s.Length - dataOffset)))
        s.CopyTo(CInt(dataOffset), buffer, bufferOffset, n)
        Return n
    End Function
    Public Overrides Function GetDateTime(ordinal As Integer) As DateTime
        Return Convert.ToDateTime(Row(ordinal))
    End Function
    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Return Convert.ToDecimal(Row(ordinal))
    End Function
    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Return Convert.ToDouble(Row(ordinal))
    End Function
    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Return Convert.ToSingle(Row(ordinal))
    End Function
    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        Return New Guid(Convert.ToString(Row(ordinal)))
    End Function
    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Return Convert.ToInt16(Row(ordinal))
    End Function
    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Return Convert.ToInt32(Row(ordinal))
    End Function
    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Return Convert.ToInt64(Row(ordinal))
    End Function
    Public Overrides Function GetString(ordinal As Integer) As String
        Return Convert.ToString(Row(ordinal))
    End Function
    Public Overrides Function GetEnumerator() As IEnumerator
        Return New DbEnumerator(Me, False)
    End Function

    Public Overrides Function GetSchemaTable() As DataTable
        If Cur Is Nothing Then Return Nothing
        Dim t As New DataTable("SchemaTable")
        t.Columns.Add("ColumnName", GetType(String))
        t.Columns.Add("ColumnOrdinal", GetType(Integer))
        t.Columns.Add("ColumnSize", GetType(Integer))
        t.Columns.Add("NumericPrecision", GetType(Short))
        t.Columns.Add("NumericScale", GetType(Short))
        t.Columns.Add("DataType", GetType(Type))
        t.Columns.Add("ProviderType", GetType(Integer))
        t.Columns.Add("IsLong", GetType(Boolean))
        t.Columns.Add("AllowDBNull", GetType(Boolean))
        t.Columns.Add("IsReadOnly", GetType(Boolean))
        t.Columns.Add("IsRowVersion", GetType(Boolean))
        t.Columns.Add("IsUnique", GetType(Boolean))
        t.Columns.Add("IsKey", GetType(Boolean))
        t.Columns.Add("IsAutoIncrement", GetType(Boolean))
        t.Columns.Add("BaseSchemaName", GetType(String))
        t.Columns.Add("BaseCatalogName", GetType(String))
        t.Columns.Add("BaseTableName", GetType(String))
        t.Columns.Add("BaseColumnName", GetType(String))
        t.Columns.Add("DataTypeName", GetType(String))
        For i = 0 To FieldCount - 1
            t.Rows.Add(GetName(i), i, -1, CShort(255), CShort(255), GetFieldType(i), 0, False, True, False, False, False, False, False,
                       DBNull.Value, DBNull.Value, DBNull.Value, GetName(i), GetDataTypeName(i))
        Next
        Return t
    End Function
End Class
