' Stand-in for SQL Server: runs a T-SQL batch on the SQLite file, statement by statement.
' Control flow (IF/ELSE, BEGIN..END, RETURN), variables (DECLARE, SET, SELECT @v = ..),
' EXEC of stored procedures, scalar function calls and CREATE are done here; every query is
' translated (Translator.vb) and run by SQLite. Result sets are kept in order with the rows the
' batch changed, as SQL Server reports them.
Imports System.Globalization
Imports Mono.Data.Sqlite

Friend Class ResultSet
    Public Names As New List(Of String)
    Public DeclTypes As New List(Of String)
    Public Types As New List(Of Type)
    Public Rows As New List(Of Object())
End Class

Friend Class Scope
    Public Vars As New Dictionary(Of String, Object)
    Public Types As New Dictionary(Of String, String)
    Public ScopeIdentity As Object
End Class

Friend Class ColInfo
    Public Name As String
    Public Type As String
    Public IsIdentity As Boolean
End Class

Friend Class Session
    <ThreadStatic> Public Shared Current As Session

    Public ReadOnly Conn As SqliteConnection
    Public ReadOnly File As String
    Public ReadOnly Results As New List(Of ResultSet)
    Public Changes As Integer
    Public AnyDml As Boolean
    Public RowCount As Long
    Public ReturnValue As Object
    Public PendingError As Exception
    Public ReadOnly Scopes As New Stack(Of Scope)
    Private ReadOnly X As Translator
    Private ReadOnly ColCache As New Dictionary(Of String, List(Of ColInfo))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(conn As SqliteConnection, file As String)
        Me.Conn = conn : Me.File = file
        X = New Translator(Me)
    End Sub

    Public ReadOnly Property RecordsAffected As Integer
        Get
            Return If(AnyDml, Changes, -1)
        End Get
    End Property

    ''' <summary>Runs a batch; parameters (name without @) become its variables.</summary>
    Public Sub Run(sql As String, params As IEnumerable(Of KeyValuePair(Of String, Object)))
        Dim prev = Current
        Current = Me
        Try
            Dim top As New Scope
            For Each p In params
                top.Vars(p.Key.ToLowerInvariant()) = FromClr(p.Value)
            Next
            Scopes.Push(top)
            ExecList(Parser.ParseBatch(sql))
        Finally
            Current = prev
        End Try
    End Sub

    ''' <summary>Runs the statements; True when one of them was RETURN.</summary>
    Private Function ExecList(list As List(Of Stmt)) As Boolean
        For Each s In list
            If Exec(s) Then Return True
        Next
        Return False
    End Function

    Private Function Exec(s As Stmt) As Boolean
        Try
            Select Case s.Kind
                Case "BLOCK" : Return ExecList(s.Body)
                Case "IF"
                    If Truth(s.Toks) Then Return ExecList(s.Body)
                    If s.ElseBody IsNot Nothing Then Return ExecList(s.ElseBody)
                    Return False
            End Select
            Return ExecSql(s)
        Catch ex As SqlServerException
            Throw
        Catch ex As Exception
            Throw New SqlServerException(ex.Message & " [statement: " & If(s.Text, s.Kind & " " & String.Join(" ", If(s.Toks, New List(Of Tok)).Select(Function(k) k.Text))) & "]", ex)
        End Try
    End Function

    Private Function ExecSql(s As Stmt) As Boolean
        Dim t = s.Toks
        Select Case s.First
            Case "SELECT"
                If IsAssignSelect(t) Then AssignSelect(t) Else Query(X.Sql(Tree(t)), False, Nothing)
            Case "INSERT", "UPDATE", "DELETE"
                Dim target As String = Nothing
                Dim ns = Tree(t)
                If s.First = "INSERT" Then target = PrepareInsert(ns)
                If s.First = "UPDATE" Then PrepareUpdate(ns)
                Query(X.Sql(ns), True, target)
            Case "DECLARE" : DoDeclare(t)
            Case "SET" : DoSet(t)
            Case "RETURN"
                ReturnValue = If(t.Count > 1, Eval(t.GetRange(1, t.Count - 1)), Nothing)
                Return True
            Case "EXEC" : DoExec(t)
            Case "CREATE" : DoCreate(s)
            Case Else
                ' Any statement kind not handled above fails with an error here, even where SQL
                ' Server would run it.
                Throw New SqlServerException("Statement not supported by the SQL Server stand-in: " & s.Text)
        End Select
        Return False
    End Function

    ' ---- running SQLite ----------------------------------------------------------------------

    Private Sub Query(sql As String, dml As Boolean, insertTable As String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            Dim rows = 0
            Using r = cmd.ExecuteReader()
                If Not dml Then
                    Dim rs = Materialize(r)
                    Results.Add(rs)
                    rows = rs.Rows.Count
                Else
                    While r.Read() : End While
                    rows = Math.Max(r.RecordsAffected, 0)
                End If
            End Using
            CheckPending(sql)
            RowCount = rows
            If dml Then
                Changes += rows
                AnyDml = True
                If insertTable IsNot Nothing AndAlso rows > 0 AndAlso Columns(insertTable).Any(Function(c) c.IsIdentity) Then
                    Scopes.Peek().ScopeIdentity = RawScalar("SELECT last_insert_rowid()")
                End If
            End If
        End Using
    End Sub

    Private Sub CheckPending(sql As String)
        If PendingError IsNot Nothing Then
            Dim e = PendingError
            PendingError = Nothing
            Throw New SqlServerException(e.Message & " [sql: " & sql & "]", e)
        End If
    End Sub

    Private Function Materialize(r As SqliteDataReader) As ResultSet
        Dim rs As New ResultSet
        For i = 0 To r.FieldCount - 1
            Dim n = r.GetName(i)
            ' A column whose name has characters other than letters, digits, underscores and
            ' spaces, such as an alias [Net-Total], comes back with an empty name in this stub.
            ' SQL Server keeps the alias exactly as given.
            If Not System.Text.RegularExpressions.Regex.IsMatch(n, "^[A-Za-z_][\w ]*$") Then n = ""
            rs.Names.Add(n)
            rs.DeclTypes.Add(If(r.GetDataTypeName(i), "").ToUpperInvariant())
        Next
        While r.Read()
            Dim row(r.FieldCount - 1) As Object
            For i = 0 To r.FieldCount - 1
                Dim v As Object
                Try
                    v = r.GetValue(i)
                Catch
                    v = DBNull.Value
                End Try
                row(i) = ToClr(v, rs.DeclTypes(i))
            Next
            rs.Rows.Add(row)
        End While
        For i = 0 To rs.Names.Count - 1
            Dim ty As Type = Nothing
            For Each row In rs.Rows
                If row(i) Is DBNull.Value Then Continue For
                Dim t = row(i).GetType()
                If ty Is Nothing OrElse ty Is t Then
                    ty = t
                ElseIf IsNumType(ty) AndAlso IsNumType(t) Then
                    ' When a column mixes whole and floating values across rows, it is typed
                    ' Double for every row here. SQL Server types a column from its declaration,
                    ' not from the values it happens to hold.
                    ty = If(ty Is GetType(Double) OrElse t Is GetType(Double), GetType(Double), GetType(Long))
                Else
                    ty = GetType(Object)
                End If
            Next
            rs.Types.Add(If(ty, DeclClrType(rs.DeclTypes(i))))
        Next
        Return rs
    End Function

    Private Shared Function IsNumType(t As Type) As Boolean
        Return t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Double)
    End Function

    Private Shared Function DeclClrType(decl As String) As Type
        If decl.StartsWith("TSQL_DATE") Then Return GetType(DateTime)
        Select Case decl
            Case "INT", "INTEGER" : Return GetType(Integer)
            Case "BIT" : Return GetType(Boolean)
        End Select
        Return GetType(String)
    End Function

    Private Shared ReadOnly StoredDate As New System.Text.RegularExpressions.Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}$")

    ''' <summary>A value read from SQLite as SQL Server would give it (dates as DateTime, INT as Integer).</summary>
    Private Shared Function ToClr(v As Object, decl As String) As Object
        If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
        If TypeOf v Is String Then
            If decl.StartsWith("TSQL_DATE") OrElse (decl = "" AndAlso StoredDate.IsMatch(CStr(v))) Then
                Dim d As DateTime
                If Fns.ParseDate(v, d) Then Return d
            End If
            Return v
        End If
        If TypeOf v Is Long Then
            Dim l = CLng(v)
            If l >= Integer.MinValue AndAlso l <= Integer.MaxValue Then Return CInt(l)
        End If
        Return v
    End Function

    ''' <summary>A CLR value (parameter, variable) as it is handed to SQLite.</summary>
    Public Shared Function FromClr(v As Object) As Object
        If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
        If TypeOf v Is DateTime Then Return Fns.FormatDate(CDate(v))
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal Then Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
        If TypeOf v Is Integer Then Return Convert.ToInt64(v)
        Return v
    End Function

    Private Function RawScalar(sql As String) As Object
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            Dim v = cmd.ExecuteScalar()
            CheckPending(sql)
            Return If(v Is DBNull.Value, Nothing, v)
        End Using
    End Function

    Private Sub RawExec(sql As String, ParamArray args() As Object)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            For k = 0 To args.Length - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & k, args(k)))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Column names of a SQLite query (run with no rows).</summary>
    Public Function QueryColumns(sql As String) As List(Of String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql & " LIMIT 0"
            Using r = cmd.ExecuteReader()
                Return Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i)).ToList()
            End Using
        End Using
    End Function

    Public Function Columns(table As String) As List(Of ColInfo)
        Dim r As List(Of ColInfo) = Nothing
        If ColCache.TryGetValue(table, r) Then Return r
        r = New List(Of ColInfo)
        Dim auto = Convert.ToString(RawScalar("SELECT sql FROM sqlite_master WHERE type='table' AND name=" & SqlStr(table) & " COLLATE NOCASE")).ToUpperInvariant().Contains("AUTOINCREMENT")
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "PRAGMA table_info(" & Q(table) & ")"
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    r.Add(New ColInfo With {.Name = rd.GetString(1), .Type = rd.GetString(2).ToUpperInvariant(), .IsIdentity = auto AndAlso Convert.ToInt64(rd.GetValue(5)) = 1})
                End While
            End Using
        End Using
        ColCache(table) = r
        Return r
    End Function

    Private Shared Function Q(name As String) As String
        Return """" & name & """"
    End Function

    ' ---- expressions and variables -----------------------------------------------------------

    Private Function Eval(toks As List(Of Tok)) As Object
        Return RawScalar("SELECT " & X.Sql(Tree(toks)))
    End Function

    Private Function Truth(cond As List(Of Tok)) As Boolean
        Dim v = RawScalar("SELECT CASE WHEN " & X.Sql(Tree(cond)) & " THEN 1 ELSE 0 END")
        Return Convert.ToInt64(v) = 1
    End Function

    Public Function GetVar(key As String) As Object
        Select Case key
            Case "@@rowcount" : Return RowCount
            Case "@@scope_identity" : Return Scopes.Peek().ScopeIdentity
        End Select
        Return Scopes.Peek().Vars(key)
    End Function

    Public Sub SetVar(key As String, value As Object)
        Dim sc = Scopes.Peek()
        Dim typ As String = Nothing
        sc.Types.TryGetValue(key, typ)
        sc.Vars(key) = Fns.ConvertTo(FromClr(value), typ)
    End Sub

    ''' <summary>DECLARE @name TYPE</summary>
    Private Sub DoDeclare(t As List(Of Tok))
        Dim key = Translator.VarKey(t(1).Text)
        Dim sc = Scopes.Peek()
        sc.Types(key) = String.Join("", t.Skip(2).Select(Function(k) k.Text)).ToUpperInvariant()
        sc.Vars(key) = Nothing
    End Sub

    ''' <summary>SET @name = expr</summary>
    Private Sub DoSet(t As List(Of Tok))
        SetVar(Translator.VarKey(t(1).Text), Eval(t.GetRange(3, t.Count - 3)))
        RowCount = 1
    End Sub

    Private Shared Function IsAssignSelect(t As List(Of Tok)) As Boolean
        Return t.Count > 2 AndAlso t(1).Kind = TK.Var AndAlso t(2).Kind = TK.Op AndAlso t(2).Text = "="
    End Function

    ''' <summary>SELECT @a = expr, .. [FROM ..]: the assignments run row by row (tsql_set), in the order SQLite reads the rows.</summary>
    Private Sub AssignSelect(t As List(Of Tok))
        Dim ns = Tree(t)
        Dim e = 1
        While e < ns.Count AndAlso Not ns(e).IsWord("FROM", "WHERE", "GROUP", "ORDER") : e += 1 : End While
        Dim sets As New List(Of List(Of Node))
        For Each it In SplitCommas(ns.GetRange(1, e - 1))
            sets.Add(CallNode("tsql_set", One(Node.Leaf(TK.Str, Translator.VarKey(it(0).Tok.Text))), it.GetRange(2, it.Count - 2)))
        Next
        ns.RemoveRange(1, e - 1)
        ns.InsertRange(1, JoinCommas(sets))
        Dim sql = X.Sql(ns)
        Dim n = 0
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            Using r = cmd.ExecuteReader()
                While r.Read() : n += 1 : End While
            End Using
        End Using
        CheckPending(sql)
        RowCount = n
    End Sub

    ' ---- INSERT / UPDATE: typed values ---------------------------------------------------------

    ''' <summary>INSERT INTO table (columns) VALUES (..), ..: makes values for DATETIME/DATE/BIT columns their stored form. Returns the table.</summary>
    Private Function PrepareInsert(ns As List(Of Node)) As String
        Dim table = ns(2).Tok.Text
        Dim cols = Columns(table)
        Dim names = SplitCommas(ns(3).Kids).Select(Function(c) c(0).Tok.Text).ToList()
        For k = 5 To ns.Count - 1
            If Not ns(k).IsParen Then Continue For
            Dim vals = SplitCommas(ns(k).Kids)
            For m = 0 To Math.Min(vals.Count, names.Count) - 1
                vals(m) = Typed(cols, names(m), vals(m))
            Next
            ns(k) = Node.Paren(JoinCommas(vals))
        Next
        Return table
    End Function

    ''' <summary>UPDATE table SET col = value, .. [WHERE ..]: values for DATETIME/DATE/BIT columns as for INSERT.</summary>
    Private Sub PrepareUpdate(ns As List(Of Node))
        Dim cols = Columns(ns(1).Tok.Text)
        Dim e = 3
        While e < ns.Count AndAlso Not ns(e).IsWord("WHERE") : e += 1 : End While
        Dim items = SplitCommas(ns.GetRange(3, e - 3))
        For Each it In items
            Dim v = Typed(cols, it(0).Tok.Text, it.GetRange(2, it.Count - 2))
            it.RemoveRange(2, it.Count - 2)
            it.AddRange(v)
        Next
        ns.RemoveRange(3, e - 3)
        ns.InsertRange(3, JoinCommas(items))
    End Sub

    Private Shared Function Typed(cols As List(Of ColInfo), name As String, value As List(Of Node)) As List(Of Node)
        Dim c = cols.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        If c Is Nothing Then Return value
        Dim typ = If(c.Type = "TSQL_DATETIME", "DATETIME", If(c.Type = "TSQL_DATE", "DATE", If(c.Type = "BIT", "BIT", Nothing)))
        If typ Is Nothing Then Return value
        Return CallNode("tsql_cast", value, One(Node.Leaf(TK.Str, typ)))
    End Function

    ' ---- EXEC, functions ---------------------------------------------------------------------

    ''' <summary>EXEC proc arg, ..: the arguments by position; the procedure's parameters become its variables.</summary>
    Private Sub DoExec(t As List(Of Tok))
        Dim name = t(1).Text
        Dim proc = GetObject(name)
        If proc Is Nothing OrElse proc.Kind <> "P" Then Throw New SqlServerException("Could not find stored procedure '" & name & "'.")
        Dim args As New List(Of Object)
        For Each a In SplitCommas(Tree(t.GetRange(2, t.Count - 2)))
            args.Add(RawScalar("SELECT " & X.Sql(a)))
        Next
        Dim sc As New Scope
        For k = 0 To proc.Params.Count - 1
            Dim p = proc.Params(k)
            Dim key = Translator.VarKey(p.Name)
            sc.Types(key) = p.Type
            ' Arguments are matched only by position, and a missing one becomes NULL. SQL Server
            ' raises an error for a missing parameter that has no default. OUTPUT parameters are
            ' not written back either, because this scope is popped when the procedure ends.
            sc.Vars(key) = Fns.ConvertTo(If(k < args.Count, args(k), Nothing), p.Type)
        Next
        Scopes.Push(sc)
        Try
            ExecList(proc.Body)
        Finally
            Scopes.Pop()
        End Try
    End Sub

    ''' <summary>Runs a scalar user function (called by SQLite through tsql_call).</summary>
    Public Function CallFunction(name As String, args() As Object) As Object
        Dim f = GetObject(name)
        Dim sc As New Scope
        For k = 0 To f.Params.Count - 1
            Dim p = f.Params(k)
            Dim key = Translator.VarKey(p.Name)
            sc.Types(key) = p.Type
            sc.Vars(key) = Fns.ConvertTo(FromClr(args(k)), p.Type)
        Next
        ReturnValue = Nothing
        Scopes.Push(sc)
        Try
            ExecList(f.Body)
            Return Fns.ConvertTo(ReturnValue, f.ReturnType)
        Finally
            Scopes.Pop()
        End Try
    End Function

    ' ---- stored objects: procedures and functions live in __tsql_objects ------------------------

    Private Shared ReadOnly ObjCache As New Dictionary(Of String, Tuple(Of String, Dictionary(Of String, DbObject)))
    Private Objects As Dictionary(Of String, DbObject)

    Public Function GetObject(name As String) As DbObject
        If Objects Is Nothing Then LoadObjects()
        Dim o As DbObject = Nothing
        Objects.TryGetValue(name, o)
        Return o
    End Function

    Private Sub LoadObjects()
        Dim exists = RawScalar("SELECT 1 FROM sqlite_master WHERE name='__tsql_objects'") IsNot Nothing
        If Not exists Then Objects = New Dictionary(Of String, DbObject)(StringComparer.OrdinalIgnoreCase) : Return
        Dim stamp = Convert.ToString(RawScalar("SELECT count(*) || '/' || total(length(definition)) || '/' || max(rowid) FROM __tsql_objects"))
        SyncLock ObjCache
            Dim c As Tuple(Of String, Dictionary(Of String, DbObject)) = Nothing
            If ObjCache.TryGetValue(File, c) AndAlso c.Item1 = stamp Then Objects = c.Item2 : Return
        End SyncLock
        Dim d As New Dictionary(Of String, DbObject)(StringComparer.OrdinalIgnoreCase)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT definition FROM __tsql_objects"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim o = DbObject.Parse(r.GetString(0))
                    d(o.Name) = o
                End While
            End Using
        End Using
        SyncLock ObjCache
            ObjCache(File) = Tuple.Create(stamp, d)
        End SyncLock
        Objects = d
    End Sub

    Private Sub DoCreate(s As Stmt)
        Dim t = s.Toks
        Select Case t(1).Up
            Case "PROCEDURE", "FUNCTION"
                RawExec("CREATE TABLE IF NOT EXISTS __tsql_objects (definition TEXT)")
                ' Creating a procedure or function under a name that already exists stores a
                ' second definition instead of failing. SQL Server reports that there is already
                ' an object with that name.
                RawExec("INSERT INTO __tsql_objects (definition) VALUES (@p0)", s.Text)
            Case "VIEW"
                ' CREATE VIEW name AS SELECT ...
                RawExec("CREATE VIEW " & Q(t(2).Text) & " AS " & X.Sql(Tree(t.GetRange(4, t.Count - 4))))
            Case "TABLE"
                CreateTable(t)
            ' Other CREATE statements, such as CREATE INDEX or CREATE TRIGGER, fail in this stub,
            ' while SQL Server runs them.
            Case Else
                Throw New SqlServerException("Not supported by the SQL Server stand-in: " & s.Text)
        End Select
    End Sub

    ' ---- CREATE TABLE ------------------------------------------------------------------------

    ''' <summary>CREATE TABLE name (column definitions)</summary>
    Private Sub CreateTable(t As List(Of Tok))
        Dim ns = Tree(t.GetRange(2, t.Count - 2))
        Dim cols = SplitCommas(ns(1).Kids).Select(AddressOf ColumnDef)
        RawExec("CREATE TABLE " & Q(ns(0).Tok.Text) & " (" & String.Join(", ", cols) & ")")
    End Sub

    ''' <summary>name TYPE [IDENTITY(1,1)] [NOT NULL | NULL] [DEFAULT x] [PRIMARY KEY] in SQLite: text columns COLLATE NOCASE, identity INTEGER PRIMARY KEY AUTOINCREMENT.</summary>
    Private Function ColumnDef(d As List(Of Node)) As String
        Dim name = d(0).Tok.Text
        Dim j = 2
        ' A length or precision in parentheses, as in NVARCHAR(50), is skipped. A longer value is
        ' then stored whole rather than rejected as SQL Server does.
        If j < d.Count AndAlso d(j).IsParen Then j += 1
        Dim sqliteType = Fns.SqliteType(d(1).Tok.Text)
        Dim attrs As New List(Of String)
        Dim isIdentity = False
        While j < d.Count
            Dim n = d(j)
            If n.IsWord("IDENTITY") Then
                ' The seed and increment are ignored, so IDENTITY(100,5) still numbers rows 1, 2,
                ' 3 here. SQL Server would give 100, 105, 110.
                isIdentity = True : j += 2
            ElseIf n.IsWord("NOT") Then
                attrs.Add("NOT NULL") : j += 2
            ElseIf n.IsWord("DEFAULT") Then
                Dim e = j + 2
                If e < d.Count AndAlso d(e).IsParen Then e += 1   ' DEFAULT fn()
                attrs.Add("DEFAULT (" & X.Sql(d.GetRange(j + 1, e - j - 1)) & ")")
                j = e
            ElseIf n.IsWord("PRIMARY") Then
                attrs.Add("PRIMARY KEY") : j += 2
            Else
                j += 1   ' NULL
            End If
        End While
        If isIdentity Then Return Q(name) & " INTEGER PRIMARY KEY AUTOINCREMENT"
        Dim s = Q(name) & " " & sqliteType
        If attrs.Count > 0 Then s &= " " & String.Join(" ", attrs)
        If sqliteType = "TEXT" Then s &= " COLLATE NOCASE"
        Return s
    End Function

End Class
