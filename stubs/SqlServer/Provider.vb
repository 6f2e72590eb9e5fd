' Stand-in for SQL Server's ADO.NET provider (System.Data.SqlClient): a DbProviderFactory with its
' connection, command, parameter and data reader. The database is a SQLite file
' (Mono.Data.Sqlite); each command's T-SQL batch is run by Engine.vb. Registered in web.config
' as the invariant name "SqlServer".
Imports System.Data
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public NotInheritable Class SqlServerFactory
    Inherits DbProviderFactory
    Public Shared ReadOnly Instance As New SqlServerFactory()

    ''' <summary>
    ''' Only connections are made here. CreateCommand, CreateParameter and the other factory methods
    ''' keep DbProviderFactory's base behaviour and return Nothing, whereas SqlClientFactory returns
    ''' SqlClient objects.
    ''' </summary>
    Public Overrides Function CreateConnection() As DbConnection
        Return New SqlServerConnection()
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
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property DataSource As String
        Get
            Return FilePath
        End Get
    End Property
    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return _state
        End Get
    End Property

    Private Shared Function ResolvePath(cs As String) As String
        Dim b As New DbConnectionStringBuilder()
        b.ConnectionString = cs
        Dim file = Convert.ToString(b("Data Source"))
        Dim marker = "|DataDirectory|"
        If file.StartsWith(marker, StringComparison.OrdinalIgnoreCase) Then
            Dim dir = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
            If String.IsNullOrEmpty(dir) Then dir = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data")
            file = IO.Path.Combine(dir, file.Substring(marker.Length).TrimStart("\"c, "/"c))
        End If
        Return IO.Path.GetFullPath(file)
    End Function

    ''' <summary>
    ''' SqlConnection.Open throws when the connection is already open, but State is not checked
    ''' here. Of the connection string, only the Data Source keyword is used.
    ''' </summary>
    Public Overrides Sub Open()
        Fns.RegisterAll()
        FilePath = ResolvePath(_cs)
        Sqlite = New SqliteConnection("Data Source=" & FilePath & ";Version=3;Journal Mode=WAL")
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
        Throw New NotSupportedException()
    End Sub

    ''' <summary>Nothing here uses transactions (Setup runs its scripts in one on the SQLite connection).</summary>
    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Throw New NotSupportedException()
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New SqlServerCommand() With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Close()
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>CommandText is a T-SQL batch; parameters are its @variables.</summary>
Public Class SqlServerCommand
    Inherits DbCommand
    Private ReadOnly _params As New SqlServerParameterCollection()
    Private _text As String = ""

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

    Public Overrides Sub Cancel()
    End Sub
    Public Overrides Sub Prepare()
    End Sub
    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New SqlServerParameter()
    End Function

    ''' <summary>
    ''' CommandType, CommandTimeout and each parameter's Direction are not read. A StoredProcedure
    ''' command runs its text as a batch, no timeout applies, and Output or ReturnValue parameters
    ''' are never filled as SqlCommand fills them. Nor is there SqlCommand's check that the
    ''' connection is open.
    ''' </summary>
    Private Function Run() As Session
        Dim conn = DirectCast(DbConnection, SqlServerConnection)
        Dim s As New Session(conn.Sqlite, conn.FilePath)
        s.Run(_text, _params.Items.Select(Function(p) New KeyValuePair(Of String, Object)(p.ParameterName.TrimStart("@"c), p.Value)))
        Return s
    End Function

    ''' <summary>
    ''' behavior is ignored, so CommandBehavior.CloseConnection does not close the connection when
    ''' the reader closes, as it does with SqlCommand.
    ''' </summary>
    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Dim s = Run()
        Return New SqlServerDataReader(s.Results, s.RecordsAffected)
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
    Public Overrides Property DbType As DbType = DbType.String
    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean = True
    Public Overrides Property ParameterName As String = ""
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String = ""
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
    Public Overrides Property Value As Object
    Public Overrides Sub ResetDbType()
        DbType = DbType.String
    End Sub
End Class

''' <summary>The command's parameters; callers only add them (Add), the command reads them.</summary>
Public Class SqlServerParameterCollection
    Inherits DbParameterCollection
    Friend ReadOnly Items As New List(Of SqlServerParameter)
    Private ReadOnly _sync As New Object

    Public Overrides Function Add(value As Object) As Integer
        Items.Add(DirectCast(value, SqlServerParameter))
        Return Items.Count - 1
    End Function
    Public Overrides ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property
    Public Overrides Function GetEnumerator() As IEnumerator
        Return Items.GetEnumerator()
    End Function
    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return _sync
        End Get
    End Property
    ''' <summary>
    ''' From here on every member throws NotSupportedException, where SqlParameterCollection
    ''' supports them. This includes the indexers, which go through GetParameter and SetParameter,
    ''' so cmd.Parameters(0) fails.
    ''' </summary>
    Public Overrides Sub AddRange(values As Array)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Sub Clear()
        Throw New NotSupportedException()
    End Sub
    Public Overrides Function Contains(value As Object) As Boolean
        Throw New NotSupportedException()
    End Function
    Public Overrides Function Contains(value As String) As Boolean
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub CopyTo(array As Array, index As Integer)
        Throw New NotSupportedException()
    End Sub
    Protected Overrides Function GetParameter(index As Integer) As DbParameter
        Throw New NotSupportedException()
    End Function
    Protected Overrides Function GetParameter(parameterName As String) As DbParameter
        Throw New NotSupportedException()
    End Function
    Public Overrides Function IndexOf(value As Object) As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Function IndexOf(parameterName As String) As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub Insert(index As Integer, value As Object)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Sub Remove(value As Object)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Sub RemoveAt(index As Integer)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Sub RemoveAt(parameterName As String)
        Throw New NotSupportedException()
    End Sub
    Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
        Throw New NotSupportedException()
    End Sub
    Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
        Throw New NotSupportedException()
    End Sub
End Class

''' <summary>Serves the batch's result sets in order (NextResult), already read in full.</summary>
Public Class SqlServerDataReader
    Inherits DbDataReader
    Private ReadOnly _sets As List(Of ResultSet)
    Private ReadOnly _affected As Integer
    Private _set As Integer
    Private _row As Integer = -1
    Private _closed As Boolean

    Friend Sub New(sets As List(Of ResultSet), affected As Integer)
        _sets = sets : _affected = affected
    End Sub

    Private ReadOnly Property Cur As ResultSet
        Get
            Return If(_set < _sets.Count, _sets(_set), Nothing)
        End Get
    End Property
    Private ReadOnly Property Row As Object()
        Get
            ' Before the first Read or past the last row, this indexes outside Rows rather than
            ' throwing the InvalidOperationException that SqlDataReader throws.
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
        ' Close only sets IsClosed. Read, NextResult and the getters still work afterwards, while
        ' SqlDataReader throws once closed.
        _closed = True
    End Sub

    Public Overrides Function GetName(ordinal As Integer) As String
        Return Cur.Names(ordinal)
    End Function
    Public Overrides Function GetOrdinal(name As String) As Integer
        ' A name that is not found gives -1 here, and the indexer by name then fails on the row.
        ' SqlDataReader.GetOrdinal throws IndexOutOfRangeException instead.
        Return Cur.Names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
    End Function
    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        Return Cur.Types(ordinal)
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

    ' Typed getters: nothing here calls them (callers read GetValue/GetValues).
    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetChar(ordinal As Integer) As Char
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetDateTime(ordinal As Integer) As DateTime
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetString(ordinal As Integer) As String
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetEnumerator() As IEnumerator
        Throw New NotSupportedException()
    End Function

    ''' <summary>The columns' names and types, for DataTable.Load.</summary>
    Public Overrides Function GetSchemaTable() As DataTable
        ' Only four columns, with ColumnSize always -1. SqlDataReader's schema table also has
        ' AllowDBNull, IsKey, NumericPrecision and more.
        Dim t As New DataTable("SchemaTable")
        t.Columns.Add("ColumnName", GetType(String))
        t.Columns.Add("ColumnOrdinal", GetType(Integer))
        t.Columns.Add("DataType", GetType(Type))
        t.Columns.Add("ColumnSize", GetType(Integer))
        For i = 0 To FieldCount - 1
            t.Rows.Add(GetName(i), i, GetFieldType(i), -1)
        Next
        Return t
    End Function
End Class
