' Stand-in for SQL Server: runs a T-SQL batch on the SQLite file, statement by statement.
' Control flow (IF/ELSE, WHILE, BEGIN..END, RETURN), variables (DECLARE, SET, SELECT @v = ..),
' EXEC of stored procedures, scalar function calls and CREATE/DROP are done here; every query is
' translated (Translator.vb) and run by SQLite. Result sets are kept in order with the rows the
' batch changed, as SQL Server reports them.
Imports System.Data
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

Friend Enum Flow
    Normal
    [Return]
    Break
    [Continue]
End Enum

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
    Public LastIdentity As Object
    Public NoCount As Boolean
    Public ReturnValue As Object
    Public PendingError As Exception
    Public ReadOnly Scopes As New Stack(Of Scope)
    Public TopScope As Scope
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

    ''' <summary>Runs a batch; parameters (name without or with @) become its variables.</summary>
    Public Sub Run(sql As String, params As IEnumerable(Of KeyValuePair(Of String, Object)))
        Dim prev = Current
        Current = Me
        Try
            TopScope = New Scope
            For Each p In params
                TopScope.Vars(If(p.Key.StartsWith("@"), p.Key.Substring(1), p.Key).ToLowerInvariant()) = FromClr(p.Value)
            Next
            Scopes.Push(TopScope)
            ExecList(Parser.ParseBatch(sql))
        Finally
            Current = prev
        End Try
    End Sub

    Private Function ExecList(list As List(Of Stmt)) As Flow
        For Each s In list
            Dim f = Exec(s)
            If f <> Flow.Normal Then Return f
        Next
        Return Flow.Normal
    End Function

    Private Function Exec(s As Stmt) As Flow
        Try
            Select Case s.Kind
                Case "BLOCK" : Return ExecList(s.Body)
                Case "IF"
                    If Truth(s.Toks) Then Return ExecList(s.Body)
                    If s.ElseBody IsNot Nothing Then Return ExecList(s.ElseBody)
                    Return Flow.Normal
                Case "WHILE"
                    While Truth(s.Toks)
                        Dim f = ExecList(s.Body)
                        If f = Flow.Break Then Exit While
                        If f = Flow.Return Then Return f
                    End While
                    Return Flow.Normal
                Case "TRY"
                    Try
                        Return ExecList(s.Body)
                    Catch ex As Exception When s.ElseBody IsNot Nothing
                        Return ExecList(s.ElseBody)
                    End Try
            End Select
            Return ExecSql(s)
        Catch ex As SqlServerException
            Throw
        Catch ex As Exception
            Throw New SqlServerException(ex.Message & " [statement: " & If(s.Text, s.Kind & " " & String.Join(" ", If(s.Toks, New List(Of Tok)).Select(Function(k) k.Text))) & "]", ex)
        End Try
    End Function

    Private Function ExecSql(s As Stmt) As Flow
        Dim t = s.Toks
        Select Case s.First
            Case "SELECT"
                If IsAssignSelect(t) Then AssignSelect(t) Else Query(X.Sql(Tree(t)), False, Nothing)
            Case "INSERT", "UPDATE", "DELETE", "MERGE"
                Dim target As String = Nothing
                Dim ns = Tree(t)
                If s.First = "INSERT" Then target = PrepareInsert(ns)
                If s.First = "UPDATE" Then PrepareUpdate(ns)
                Query(X.Sql(ns), True, target)
            Case "WITH"
                Dim dml = t.Any(Function(k) k.IsWord("INSERT", "UPDATE", "DELETE"))
                Query(X.Sql(Tree(t)), dml, Nothing)
            Case "DECLARE" : DoDeclare(t)
            Case "SET" : DoSet(t)
            Case "RETURN"
                ReturnValue = If(t.Count > 1, Eval(t.GetRange(1, t.Count - 1)), Nothing)
                Return Flow.Return
            Case "BREAK" : Return Flow.Break
            Case "CONTINUE" : Return Flow.Continue
            Case "EXEC", "EXECUTE" : DoExec(t)
            Case "CREATE", "ALTER" : DoCreate(s)
            Case "DROP" : DoDrop(t)
            Case "TRUNCATE"
                Dim name = t(t.Count - 1).Text
                RawExec("DELETE FROM " & Q(name))
            Case "RAISERROR", "THROW"
                Dim ns = Tree(t.GetRange(1, t.Count - 1))
                Dim parts = If(ns.Count > 0 AndAlso ns(0).IsParen, SplitCommas(ns(0).Kids), SplitCommas(ns))
                Dim msgPart = If(s.First = "THROW" AndAlso parts.Count > 1, parts(1), parts.FirstOrDefault())
                Throw New SqlServerException(If(msgPart Is Nothing, "Error", Convert.ToString(Eval(msgPart))))
            Case "PRINT", "COMMIT", "ROLLBACK", "USE", "BEGIN"
            Case Else
                Throw New SqlServerException("Statement not supported by the SQL Server stand-in: " & s.Text)
        End Select
        Return Flow.Normal
    End Function

    ' ---- running SQLite ----------------------------------------------------------------------

    Private Sub Query(sql As String, dml As Boolean, insertTable As String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            Dim rows = 0
            Using r = cmd.ExecuteReader()
                If Not dml AndAlso r.FieldCount > 0 Then
                    Dim rs = Materialize(r)
                    Results.Add(rs)
                    rows = rs.Rows.Count
                Else
                    While r.Read() : End While
                End If
                If dml Then rows = Math.Max(r.RecordsAffected, 0)
            End Using
            CheckPending(sql)
            RowCount = rows
            If dml Then
                If Not NoCount Then Changes += rows
                AnyDml = True
                If insertTable IsNot Nothing AndAlso rows > 0 AndAlso Columns(insertTable).Any(Function(c) c.IsIdentity) Then
                    Dim id = RawScalar("SELECT last_insert_rowid()")
                    Scopes.Peek().ScopeIdentity = id
                    LastIdentity = id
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
            If Not System.Text.RegularExpressions.Regex.IsMatch(n, "^[A-Za-z_#][\w#$ ]*$") Then n = ""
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
                    ty = If(ty Is GetType(Double) OrElse t Is GetType(Double), GetType(Double), If(ty Is GetType(Decimal) OrElse t Is GetType(Decimal), GetType(Decimal), GetType(Long)))
                Else
                    ty = GetType(Object)
                End If
            Next
            rs.Types.Add(If(ty, DeclClrType(rs.DeclTypes(i))))
        Next
        Return rs
    End Function

    Private Shared Function IsNumType(t As Type) As Boolean
        Return t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Double) OrElse t Is GetType(Decimal)
    End Function

    Private Shared Function DeclClrType(decl As String) As Type
        If decl.StartsWith("TSQL_DATE") Then Return GetType(DateTime)
        Select Case decl
            Case "INT", "INTEGER" : Return GetType(Integer)
            Case "BIGINT" : Return GetType(Long)
            Case "BIT" : Return GetType(Boolean)
            Case "DECIMAL" : Return GetType(Decimal)
            Case "FLOAT" : Return GetType(Double)
            Case "BLOB" : Return GetType(Byte())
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
        If TypeOf v Is Long AndAlso decl <> "BIGINT" Then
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
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is SByte OrElse TypeOf v Is UShort OrElse TypeOf v Is UInteger Then Return Convert.ToInt64(v)
        If TypeOf v Is [Enum] Then Return Convert.ToInt64(v)
        If TypeOf v Is Guid OrElse TypeOf v Is Char OrElse TypeOf v Is TimeSpan Then Return v.ToString()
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
        Return """" & name.Replace("""", """""") & """"
    End Function

    ' ---- expressions and variables -----------------------------------------------------------

    Private Function Eval(toks As List(Of Tok)) As Object
        Return Eval(Tree(toks))
    End Function

    Private Function Eval(ns As List(Of Node)) As Object
        Return RawScalar("SELECT " & X.Sql(ns))
    End Function

    Private Function Truth(cond As List(Of Tok)) As Boolean
        Dim v = RawScalar("SELECT CASE WHEN " & X.Sql(Tree(cond)) & " THEN 1 ELSE 0 END")
        Return Convert.ToInt64(v) = 1
    End Function

    Public Function GetVar(key As String) As Object
        Select Case key
            Case "@@rowcount" : Return RowCount
            Case "@@identity" : Return LastIdentity
            Case "@@scope_identity" : Return Scopes.Peek().ScopeIdentity
            Case "@@error", "@@trancount", "@@nestlevel" : Return 0L
            Case "@@fetch_status" : Return -1L
            Case "@@version" : Return "SQL Server stand-in on SQLite"
            Case "@@servername" : Return "localhost"
        End Select
        Dim sc = Scopes.Peek()
        If Not sc.Vars.ContainsKey(key) Then Throw New SqlServerException("Must declare the scalar variable ""@" & key & """.")
        Return sc.Vars(key)
    End Function

    Public Sub SetVar(key As String, value As Object)
        Dim sc = Scopes.Peek()
        If Not sc.Vars.ContainsKey(key) Then Throw New SqlServerException("Must declare the scalar variable ""@" & key & """.")
        Dim typ As String = Nothing
        sc.Types.TryGetValue(key, typ)
        sc.Vars(key) = Fns.ConvertTo(FromClr(value), typ)
    End Sub

    Private Sub DoDeclare(t As List(Of Tok))
        For Each part In SplitTop(t, 1)
            Dim key = Translator.VarKey(part(0).Text)
            Dim j = 1
            If j < part.Count AndAlso part(j).IsWord("AS") Then j += 1
            If j < part.Count AndAlso part(j).IsWord("TABLE") Then Throw New SqlServerException("Table variables are not supported by the SQL Server stand-in.")
            Dim eq = part.FindIndex(Function(k) k.Kind = TK.Op AndAlso k.Text = "=")
            Dim typ = String.Join("", part.GetRange(j, If(eq < 0, part.Count, eq) - j).Select(Function(k) k.Text)).ToUpperInvariant()
            Dim sc = Scopes.Peek()
            sc.Types(key) = typ
            sc.Vars(key) = Nothing
            If eq > 0 Then SetVar(key, Eval(part.GetRange(eq + 1, part.Count - eq - 1)))
        Next
    End Sub

    ''' <summary>Splits tokens from index 'from' at commas outside parentheses.</summary>
    Private Shared Function SplitTop(t As List(Of Tok), from As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim depth = 0
        For i = from To t.Count - 1
            If t(i).Kind = TK.Op AndAlso t(i).Text = "(" Then depth += 1
            If t(i).Kind = TK.Op AndAlso t(i).Text = ")" Then depth -= 1
            If depth = 0 AndAlso t(i).Kind = TK.Comma Then r.Add(New List(Of Tok)) Else r(r.Count - 1).Add(t(i))
        Next
        r.RemoveAll(Function(x) x.Count = 0)
        Return r
    End Function

    Private Sub DoSet(t As List(Of Tok))
        If t.Count < 2 OrElse t(1).Kind <> TK.Var Then
            If t.Count >= 3 AndAlso t(1).IsWord("NOCOUNT") Then NoCount = t(2).IsWord("ON")
            Return   ' other SET options do not matter here
        End If
        Dim key = Translator.VarKey(t(1).Text)
        Dim op = t(2).Text
        Dim expr = t.GetRange(3, t.Count - 3)
        If op <> "=" Then
            Dim e As New List(Of Tok) From {t(1), New Tok(TK.Op, op.Substring(0, 1)), New Tok(TK.Op, "(")}
            e.AddRange(expr) : e.Add(New Tok(TK.Op, ")"))
            expr = e
        End If
        SetVar(key, Eval(expr))
        RowCount = 1
    End Sub

    Private Shared Function IsAssignSelect(t As List(Of Tok)) As Boolean
        Dim ns = Tree(t)
        Dim st As Integer
        Translator.SelectList(ns, 0, st)
        Return st + 1 < ns.Count AndAlso ns(st).IsKind(TK.Var) AndAlso ns(st + 1).IsKind(TK.Op) AndAlso ns(st + 1).Tok.Text.EndsWith("=")
    End Function

    ''' <summary>SELECT @a = expr, .. [FROM ..]: the assignments run row by row (tsql_set), in the order SQLite reads the rows.</summary>
    Private Sub AssignSelect(t As List(Of Tok))
        Dim ns = Tree(t)
        Dim st As Integer
        Dim e = Translator.SelectList(ns, 0, st)
        Dim items = SplitCommas(ns.GetRange(st, e - st))
        Dim sets As New List(Of List(Of Node))
        For Each it In items
            Dim v = it(0), op = it(1).Tok.Text
            Dim expr = it.GetRange(2, it.Count - 2)
            If op <> "=" Then
                Dim ex As New List(Of Node) From {v, Node.Leaf(TK.Op, op.Substring(0, 1)), Node.Paren(expr)}
                expr = ex
            End If
            sets.Add(CallNode("tsql_set", One(Node.Leaf(TK.Str, Translator.VarKey(v.Tok.Text))), expr))
        Next
        ns.RemoveRange(st, e - st)
        ns.InsertRange(st, JoinCommas(sets))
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

    ' ---- INSERT / UPDATE: identity columns and typed values ------------------------------------

    ''' <summary>Adds the column list T-SQL implies (all but the identity), and makes values for DATETIME/BIT columns their stored form. Returns the table.</summary>
    Private Function PrepareInsert(ns As List(Of Node)) As String
        Dim i = 1
        If i < ns.Count AndAlso ns(i).IsWord("INTO") Then i += 1
        If i >= ns.Count OrElse ns(i).IsGroup Then Return Nothing
        Dim table = ns(i).Tok.Text
        Dim cols = Columns(table)
        If cols.Count = 0 Then Return table
        i += 1
        Dim names As List(Of String)
        If i < ns.Count AndAlso ns(i).IsParen Then
            names = SplitCommas(ns(i).Kids).Select(Function(c) c(c.Count - 1).Tok.Text).ToList()
            i += 1
        Else
            names = cols.Where(Function(c) Not c.IsIdentity).Select(Function(c) c.Name).ToList()
            ns.Insert(i, Node.Paren(JoinCommas(names.Select(Function(n) One(Node.Leaf(TK.QName, n))))))
            i += 1
        End If
        If i < ns.Count AndAlso ns(i).IsWord("VALUES") Then
            For k = i + 1 To ns.Count - 1
                If Not ns(k).IsParen Then Continue For
                Dim vals = SplitCommas(ns(k).Kids)
                For m = 0 To Math.Min(vals.Count, names.Count) - 1
                    vals(m) = Typed(cols, names(m), vals(m))
                Next
                ns(k) = Node.Paren(JoinCommas(vals))
            Next
        End If
        Return table
    End Function

    Private Sub PrepareUpdate(ns As List(Of Node))
        If ns.Count < 3 OrElse ns(1).IsGroup Then Return
        Dim cols = Columns(ns(1).Tok.Text)
        Dim setAt = ns.FindIndex(Function(n) n.IsWord("SET"))
        If setAt < 0 OrElse cols.Count = 0 Then Return
        Dim e = setAt + 1
        While e < ns.Count AndAlso Not ns(e).IsWord("FROM", "WHERE", "OUTPUT", "OPTION") : e += 1 : End While
        Dim items = SplitCommas(ns.GetRange(setAt + 1, e - setAt - 1))
        For Each it In items
            Dim eq = it.FindIndex(Function(n) n.IsOp("="))
            If eq <= 0 Then Continue For
            Dim v = Typed(cols, it(eq - 1).Tok.Text, it.GetRange(eq + 1, it.Count - eq - 1))
            it.RemoveRange(eq + 1, it.Count - eq - 1)
            it.AddRange(v)
        Next
        ns.RemoveRange(setAt + 1, e - setAt - 1)
        ns.InsertRange(setAt + 1, JoinCommas(items))
    End Sub

    Private Shared Function Typed(cols As List(Of ColInfo), name As String, value As List(Of Node)) As List(Of Node)
        Dim c = cols.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        If c Is Nothing Then Return value
        Dim typ = If(c.Type.StartsWith("TSQL_DATETIME"), "DATETIME", If(c.Type.StartsWith("TSQL_DATE"), "DATE", If(c.Type = "BIT", "BIT", Nothing)))
        If typ Is Nothing Then Return value
        Return CallNode("tsql_cast", value, One(Node.Leaf(TK.Str, typ)))
    End Function

    ' ---- EXEC, functions ---------------------------------------------------------------------

    Private Sub DoExec(t As List(Of Tok))
        Dim i = 1
        If i < t.Count AndAlso t(i).Kind = TK.Op AndAlso t(i).Text = "(" Then
            ' EXEC ('dynamic T-SQL')
            Dim text = Convert.ToString(Eval(t.GetRange(i, t.Count - i)))
            Scopes.Push(New Scope)
            Try
                ExecList(Parser.ParseBatch(text))
            Finally
                Scopes.Pop()
            End Try
            Return
        End If
        Dim retVar As String = Nothing
        If i + 1 < t.Count AndAlso t(i).Kind = TK.Var AndAlso t(i + 1).Text = "=" Then retVar = Translator.VarKey(t(i).Text) : i += 2
        Dim name = t(i).Text
        i += 1
        Dim proc = GetObject(name)
        If proc Is Nothing OrElse proc.Kind <> "P" Then Throw New SqlServerException("Could not find stored procedure '" & name & "'.")
        Dim args = SplitTop(t, i)
        Dim sc As New Scope
        Dim outputs As New List(Of Tuple(Of String, String))   ' caller var, param var
        Dim given As New Dictionary(Of String, Object)
        For k = 0 To args.Count - 1
            Dim a = args(k)
            Dim pname As String
            If a.Count > 2 AndAlso a(0).Kind = TK.Var AndAlso a(1).Kind = TK.Op AndAlso a(1).Text = "=" Then
                pname = Translator.VarKey(a(0).Text) : a = a.GetRange(2, a.Count - 2)
            ElseIf k < proc.Params.Count Then
                pname = Translator.VarKey(proc.Params(k).Name)
            Else
                Throw New SqlServerException("Procedure " & name & " has too many arguments specified.")
            End If
            If a(a.Count - 1).IsWord("OUTPUT", "OUT") Then
                a = a.GetRange(0, a.Count - 1)
                If a(0).Kind = TK.Var Then outputs.Add(Tuple.Create(Translator.VarKey(a(0).Text), pname))
            End If
            If a.Count = 1 AndAlso a(0).IsWord("DEFAULT") Then Continue For
            given(pname) = If(a.Count = 1 AndAlso a(0).Kind = TK.Var, GetVar(Translator.VarKey(a(0).Text)), Eval(a))
        Next
        For Each p In proc.Params
            Dim key = Translator.VarKey(p.Name)
            sc.Types(key) = p.Type
            Dim v As Object = Nothing
            If given.ContainsKey(key) Then
                v = given(key)
            ElseIf p.DefaultToks IsNot Nothing Then
                v = Eval(p.DefaultToks)
            End If
            sc.Vars(key) = Fns.ConvertTo(FromClr(v), p.Type)
        Next
        Dim saveRet = ReturnValue
        ReturnValue = Nothing
        Scopes.Push(sc)
        Try
            ExecList(proc.Body)
        Finally
            Scopes.Pop()
        End Try
        For Each o In outputs : SetVar(o.Item1, sc.Vars(o.Item2)) : Next
        If retVar IsNot Nothing Then SetVar(retVar, If(ReturnValue, 0L))
        ReturnValue = saveRet
    End Sub

    ''' <summary>Runs a scalar user function (called by SQLite through tsql_call).</summary>
    Public Function CallFunction(name As String, args() As Object) As Object
        Dim f = GetObject(name)
        If f Is Nothing OrElse f.Kind <> "FN" Then Throw New SqlServerException("Cannot find the function '" & name & "'.")
        Dim sc As New Scope
        For k = 0 To f.Params.Count - 1
            Dim p = f.Params(k)
            Dim key = Translator.VarKey(p.Name)
            Dim v As Object = If(k < args.Length, args(k), Nothing)
            If k >= args.Length AndAlso p.DefaultToks IsNot Nothing Then v = Eval(p.DefaultToks)
            sc.Types(key) = p.Type
            sc.Vars(key) = Fns.ConvertTo(FromClr(v), p.Type)
        Next
        Dim saveRows = RowCount, saveRet = ReturnValue
        ReturnValue = Nothing
        Scopes.Push(sc)
        Try
            ExecList(f.Body)
            Return Fns.ConvertTo(ReturnValue, f.ReturnType)
        Finally
            Scopes.Pop()
            RowCount = saveRows : ReturnValue = saveRet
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
        Dim i = 1
        If t(i).IsWord("OR") Then i += 2
        While t(i).IsWord("UNIQUE", "CLUSTERED", "NONCLUSTERED") : i += 1 : End While
        Select Case t(i).Up
            Case "PROCEDURE", "PROC", "FUNCTION"
                Dim o = DbObject.Parse(s.Text)
                RawExec("CREATE TABLE IF NOT EXISTS __tsql_objects (name TEXT PRIMARY KEY COLLATE NOCASE, kind TEXT, definition TEXT)")
                RawExec("INSERT OR REPLACE INTO __tsql_objects (name, kind, definition) VALUES (@p0, @p1, @p2)", o.Name, o.Kind, s.Text)
                Objects = Nothing
            Case "VIEW"
                Dim asAt = t.FindIndex(Function(k) k.IsWord("AS"))
                Dim head = t.GetRange(i + 1, asAt - i - 1)   ' name [(columns)]
                Dim name = head(0).Text
                Dim colList = If(head.Count > 1, " " & ToSqlite(Tree(head.GetRange(1, head.Count - 1))), "")
                Dim body = X.Sql(Tree(t.GetRange(asAt + 1, t.Count - asAt - 1).Where(Function(k) k.Kind <> TK.Semi).ToList()))
                RawExec("DROP VIEW IF EXISTS " & Q(name))
                RawExec("CREATE VIEW " & Q(name) & colList & " AS " & body)
            Case "TABLE"
                If t(0).IsWord("ALTER") Then AlterTable(t) Else CreateTable(t, i + 1)
            Case "INDEX", "STATISTICS"
                ' indexes change nothing the code sees
            Case Else
                Throw New SqlServerException("Not supported by the SQL Server stand-in: " & s.Text)
        End Select
        ColCache.Clear()
    End Sub

    Private Sub DoDrop(t As List(Of Tok))
        Dim kind = t(1).Up
        Dim names = SplitTop(t, 2).Select(Function(p) p(p.Count - 1).Text).ToList()
        For Each name In names
            Select Case kind
                Case "TABLE", "VIEW"
                    RawExec("DROP " & kind & " IF EXISTS " & Q(name))
                Case "PROCEDURE", "PROC", "FUNCTION"
                    If GetObject(name) IsNot Nothing Then RawExec("DELETE FROM __tsql_objects WHERE name = @p0", name)
                    Objects = Nothing
            End Select
        Next
        ColCache.Clear()
    End Sub

    ' ---- CREATE TABLE ------------------------------------------------------------------------

    Private Sub CreateTable(t As List(Of Tok), nameAt As Integer)
        Dim ns = Tree(t.GetRange(nameAt, t.Count - nameAt))
        Dim name = ns(0).Tok.Text
        Dim defs = SplitCommas(ns.First(Function(n) n.IsParen).Kids)
        Dim identity As String = Nothing
        Dim cols As New List(Of String), tail As New List(Of String)
        For Each d In defs
            If d(0).IsWord("CONSTRAINT") Then d = d.GetRange(2, d.Count - 2)
            If d(0).IsWord("PRIMARY", "UNIQUE") Then
                Dim keyCols = d.First(Function(n) n.IsParen).Kids.Where(Function(n) IsNameTok(n)).Select(Function(n) n.Tok.Text).ToList()
                If d(0).IsWord("PRIMARY") AndAlso identity IsNot Nothing AndAlso keyCols.Count = 1 AndAlso String.Equals(keyCols(0), identity, StringComparison.OrdinalIgnoreCase) Then Continue For
                tail.Add(If(d(0).IsWord("PRIMARY"), "PRIMARY KEY", "UNIQUE") & " (" & String.Join(", ", keyCols.Select(AddressOf Q)) & ")")
                Continue For
            End If
            If d(0).IsWord("FOREIGN", "CHECK", "INDEX", "PERIOD") Then Continue For
            Dim col = ColumnDef(d, identity)
            If col IsNot Nothing Then cols.Add(col)
        Next
        cols.AddRange(tail)
        RawExec("CREATE TABLE " & Q(name) & " (" & String.Join(", ", cols) & ")")
    End Sub

    Private Sub AlterTable(t As List(Of Tok))
        Dim ns = Tree(t.GetRange(2, t.Count - 2))
        Dim name = ns(0).Tok.Text
        If ns.Count > 2 AndAlso ns(1).IsWord("ADD") Then
            For Each d In SplitCommas(ns.GetRange(2, ns.Count - 2))
                If d(0).IsWord("CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "CHECK", "DEFAULT") Then Continue For
                Dim dummy As String = Nothing
                RawExec("ALTER TABLE " & Q(name) & " ADD COLUMN " & ColumnDef(d, dummy))
            Next
        End If
    End Sub

    Private Shared Function IsNameTok(n As Node) As Boolean
        Return Not n.IsGroup AndAlso (n.Tok.Kind = TK.Word OrElse n.Tok.Kind = TK.QName) AndAlso Not n.IsWord("ASC", "DESC")
    End Function

    ''' <summary>name TYPE [IDENTITY] [NOT NULL] [DEFAULT x] [PRIMARY KEY] .. in SQLite: text columns COLLATE NOCASE, identity INTEGER PRIMARY KEY AUTOINCREMENT.</summary>
    Private Function ColumnDef(d As List(Of Node), ByRef identity As String) As String
        Dim name = d(0).Tok.Text
        If d.Count > 2 AndAlso d(1).IsWord("AS") Then Return Q(name) & " AS (" & X.Sql(d.GetRange(2, d.Count - 2)) & ")"
        Dim j = 1
        Dim typ = If(j < d.Count AndAlso Not d(j).IsGroup, d(j).Tok.Text.ToUpperInvariant(), "NVARCHAR")
        j += 1
        If j < d.Count AndAlso d(j).IsParen Then j += 1
        Dim sqliteType = Fns.SqliteType(typ)
        Dim attrs As New List(Of String)
        Dim isIdentity = False
        While j < d.Count
            Dim n = d(j)
            If n.IsWord("IDENTITY") Then
                isIdentity = True : j += 1
                If j < d.Count AndAlso d(j).IsParen Then j += 1
            ElseIf n.IsWord("NOT") AndAlso j + 1 < d.Count AndAlso d(j + 1).IsWord("NULL") Then
                If Not isIdentity Then attrs.Add("NOT NULL")
                j += 2
            ElseIf n.IsWord("DEFAULT") Then
                Dim e = j + 2
                If e < d.Count AndAlso d(e).IsParen AndAlso Not d(j + 1).IsGroup AndAlso d(j + 1).Tok.Kind = TK.Word Then e += 1
                If d(j + 1).IsOp("-", "+") Then e += 1
                attrs.Add("DEFAULT (" & X.Sql(d.GetRange(j + 1, e - j - 1)) & ")")
                j = e
            ElseIf n.IsWord("PRIMARY") Then
                j += 2
                If Not isIdentity Then attrs.Add("PRIMARY KEY")
            ElseIf n.IsWord("UNIQUE") Then
                attrs.Add("UNIQUE") : j += 1
            ElseIf n.IsWord("CONSTRAINT", "COLLATE") Then
                j += 2
            ElseIf n.IsWord("REFERENCES") Then
                j += 2
                If j < d.Count AndAlso d(j).IsParen Then j += 1
            ElseIf n.IsWord("CHECK") Then
                j += 2
            Else
                j += 1   ' NULL, CLUSTERED, ROWGUIDCOL, ON DELETE CASCADE, ...
            End If
        End While
        If isIdentity Then
            identity = name
            Return Q(name) & " INTEGER PRIMARY KEY AUTOINCREMENT"
        End If
        Dim s = Q(name) & " " & sqliteType
        If attrs.Count > 0 Then s &= " " & String.Join(" ", attrs)
        If sqliteType = "TEXT" Then s &= " COLLATE NOCASE"
        Return s
    End Function

End Class
