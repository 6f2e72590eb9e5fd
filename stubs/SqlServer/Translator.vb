' Stand-in for SQL Server: rewrites one T-SQL statement or expression (as a token tree) into SQLite,
' by general rules: TOP n -> LIMIT n, [names], dbo. prefixes, N'..', AS 'als',
' + -> tsql_add (strings join, numbers add, NULL stays NULL), T-SQL functions -> SQLite or the
' tsql_* functions of Functions.vb, @variables -> tsql_var('name'), PIVOT -> GROUP BY with CASE
' aggregates, table-valued functions -> inlined sub-queries, scalar user functions -> tsql_call,
' unqualified names in ON clauses resolved the way SQL Server scopes them.

Friend Class Translator
    Private ReadOnly S As Session

    Public Sub New(session As Session)
        S = session
    End Sub

    ''' <summary>Words that are never column names or function names (they end an operand).</summary>
    Public Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "AS", "ON", "JOIN", "INNER", "LEFT", "OUTER", "WHEN", "THEN", "ELSE",
        "END", "CASE", "IS", "NULL", "LIKE", "IN", "BETWEEN", "ORDER", "GROUP", "BY", "DISTINCT", "TOP", "INTO", "VALUES",
        "SET", "EXISTS", "DESC", "LIMIT", "PIVOT", "FOR"}

    Public Shared Function IsName(n As Node) As Boolean
        Return n IsNot Nothing AndAlso Not n.IsGroup AndAlso (n.Tok.Kind = TK.QName OrElse (n.Tok.Kind = TK.Word AndAlso Not Keywords.Contains(n.Tok.Text)))
    End Function

    Public Function Sql(ns As List(Of Node)) As String
        Return ToSqlite(Xf(ns))
    End Function

    ''' <summary>Translates one level of a tree (and, recursively, its groups).</summary>
    Public Function Xf(ns As List(Of Node)) As List(Of Node)
        ns = New List(Of Node)(ns)
        InlineTableFunctions(ns)
        Pivot(ns)
        SelectLists(ns)
        QualifyOn(ns)
        For Each n In ns
            If n.IsGroup AndAlso Not n.Done Then n.Kids = Xf(n.Kids) : n.Done = True
        Next
        ns = Calls(ns)
        Return Plus(ns)
    End Function

    ' ---- level rewrites ----------------------------------------------------------------------

    ''' <summary>FROM dbo.fn(args) -> FROM (body with the parameters replaced by the arguments) fn</summary>
    Private Sub InlineTableFunctions(ns As List(Of Node))
        For i = 0 To ns.Count - 2
            ' Only a schema-qualified name is inlined. SQL Server also resolves an unqualified
            ' table-valued function in FROM through the default schema; here that is left as a
            ' plain call.
            If Not IsName(ns(i)) OrElse Not ns(i).Tok.Qualified OrElse Not ns(i + 1).IsParen Then Continue For
            Dim f = S.GetObject(ns(i).Tok.Text)
            If f Is Nothing OrElse f.Kind <> "TF" Then Continue For
            ns(i + 1) = Node.Paren(Substitute(Tree(f.BodyToks), f, SplitCommas(ns(i + 1).Kids)))
            ns(i) = Nothing
            If i + 2 >= ns.Count OrElse Not (IsName(ns(i + 2)) OrElse ns(i + 2).IsWord("AS")) Then ns.Insert(i + 2, Node.Leaf(TK.QName, f.Name))
        Next
        ns.RemoveAll(Function(n) n Is Nothing)
    End Sub

    Private Function Substitute(body As List(Of Node), f As DbObject, args As List(Of List(Of Node))) As List(Of Node)
        Dim r As New List(Of Node)
        For Each n In body
            If n.IsGroup Then
                r.Add(New Node With {.Kids = Substitute(n.Kids, f, args), .IsCase = n.IsCase})
            ElseIf n.IsKind(TK.Var) Then
                Dim k = f.Params.FindIndex(Function(p) String.Equals(p.Name, n.Tok.Text, StringComparison.OrdinalIgnoreCase))
                r.Add(If(k < 0, n, Node.Paren(args(k).Select(Function(a) a.Clone()))))
            Else
                r.Add(n.Clone())
            End If
        Next
        Return r
    End Function

    ''' <summary>src [AS] a PIVOT (agg(v) FOR col IN ([x],[y])) [AS] b  ->  (SELECT others, agg(CASE WHEN col='x' THEN v END) AS [x], .. FROM src AS a GROUP BY others) [AS] b</summary>
    Private Sub Pivot(ns As List(Of Node))
        For p = 1 To ns.Count - 2
            If Not (ns(p).IsWord("PIVOT") AndAlso ns(p + 1).IsParen) Then Continue For
            Dim srcAt = p - 1, srcAlias As Node = Nothing
            If IsName(ns(srcAt)) AndAlso srcAt > 0 AndAlso (ns(srcAt - 1).IsGroup OrElse ns(srcAt - 1).IsWord("AS") OrElse IsName(ns(srcAt - 1))) Then
                srcAlias = ns(srcAt) : srcAt -= 1
                If ns(srcAt).IsWord("AS") Then srcAt -= 1
            End If
            Dim src = ns(srcAt)
            ' spec: agg ( v ) FOR col IN ( values )
            Dim spec = ns(p + 1).Kids
            Dim forAt = spec.FindIndex(Function(k) k.IsWord("FOR"))
            Dim inAt = spec.FindIndex(Function(k) k.IsWord("IN"))
            Dim aggName = spec(0).Tok.Text
            Dim valueCol = spec(1).Kids
            Dim forCol = spec.GetRange(forAt + 1, inAt - forAt - 1)
            Dim values = SplitCommas(spec(inAt + 1).Kids)
            ' columns of the source
            Dim probe As New List(Of Node) From {Node.Leaf(TK.Word, "SELECT"), Node.Leaf(TK.Op, "*"), Node.Leaf(TK.Word, "FROM"), src.Clone(), Node.Leaf(TK.Word, "__pv")}
            Dim cols = S.QueryColumns(Sql(probe))
            Dim vName = LastName(valueCol), fName = LastName(forCol)
            Dim others = cols.Where(Function(c) Not String.Equals(c, vName, StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(c, fName, StringComparison.OrdinalIgnoreCase)).ToList()
            Dim q As New List(Of Node) From {Node.Leaf(TK.Word, "SELECT")}
            Dim items As New List(Of List(Of Node))
            For Each c In others : items.Add(One(Node.Leaf(TK.QName, c))) : Next
            For Each v In values
                Dim label = v(0).Tok.Text
                Dim it As New List(Of Node) From {Node.Leaf(TK.Word, aggName)}
                Dim cw As New List(Of Node) From {Node.Leaf(TK.Word, "CASE"), Node.Leaf(TK.Word, "WHEN")}
                cw.AddRange(forCol.Select(Function(x) x.Clone()))
                cw.Add(Node.Leaf(TK.Op, "="))
                cw.Add(Node.Leaf(TK.Str, label))
                cw.Add(Node.Leaf(TK.Word, "THEN"))
                cw.AddRange(valueCol.Select(Function(x) x.Clone()))
                cw.Add(Node.Leaf(TK.Word, "END"))
                it.Add(Node.Paren(One(New Node With {.Kids = cw, .IsCase = True})))
                it.Add(Node.Leaf(TK.Word, "AS")) : it.Add(Node.Leaf(TK.QName, label))
                items.Add(it)
            Next
            q.AddRange(JoinCommas(items))
            q.Add(Node.Leaf(TK.Word, "FROM"))
            q.Add(src)
            q.Add(Node.Leaf(TK.Word, "AS")) : q.Add(If(srcAlias, Node.Leaf(TK.Word, "__pv")))
            If others.Count > 0 Then
                q.Add(Node.Leaf(TK.Word, "GROUP")) : q.Add(Node.Leaf(TK.Word, "BY"))
                q.AddRange(JoinCommas(others.Select(Function(c) One(Node.Leaf(TK.QName, c)))))
            End If
            ns.RemoveRange(srcAt, p + 2 - srcAt)
            ns.Insert(srcAt, Node.Paren(q))
            Return
        Next
    End Sub

    Private Shared Function LastName(ns As List(Of Node)) As String
        Return ns(ns.Count - 1).Tok.Text
    End Function

    ''' <summary>SELECT TOP n .. -> SELECT .. LIMIT n; AS 'als' -> AS "als".</summary>
    Private Sub SelectLists(ns As List(Of Node))
        For i = 0 To ns.Count - 2
            If ns(i).IsWord("AS") AndAlso ns(i + 1).IsKind(TK.Str) Then ns(i + 1) = Node.Leaf(TK.QName, ns(i + 1).Tok.Text)
        Next
        Dim t = ns.FindIndex(Function(n) n.IsWord("SELECT")) + 1
        ' Only TOP followed by one node is rewritten, and only for the first SELECT of this level.
        ' TOP ... PERCENT and WITH TIES, which SQL Server supports, get no matching rewrite here.
        If t > 0 AndAlso t + 1 < ns.Count AndAlso ns(t).IsWord("TOP") Then
            Dim lim = ns(t + 1)
            ns.RemoveRange(t, 2)
            ns.Add(Node.Leaf(TK.Word, "LIMIT"))
            ns.Add(lim)
        End If
    End Sub

    ''' <summary>
    ''' SQL Server resolves a bare column in an ON clause against the tables joined so far; SQLite
    ''' against the whole FROM. A bare name found in exactly one source so far, but in more than one
    ''' source of the FROM, is given that source's als.
    ''' </summary>
    Private Sub QualifyOn(ns As List(Of Node))
        Dim fromAt = ns.FindIndex(Function(n) n.IsWord("FROM"))
        If fromAt < 0 OrElse Not ns.Any(Function(n) n.IsWord("ON")) Then Return
        Dim sources As New List(Of Tuple(Of String, List(Of Node)))   ' als, source nodes
        Dim i = fromAt + 1
        Dim colsCache As New Dictionary(Of Integer, HashSet(Of String))
        Dim onRanges As New List(Of Tuple(Of Integer, Integer, Integer))   ' start, end, sources known
        While i < ns.Count
            If ns(i).IsWord("WHERE", "GROUP", "ORDER", "LIMIT") Then Exit While
            If ns(i).IsWord("INNER", "LEFT", "OUTER", "JOIN") Then i += 1 : Continue While
            If ns(i).IsWord("ON") Then
                Dim e = i + 1
                While e < ns.Count AndAlso Not ns(e).IsWord("INNER", "LEFT", "JOIN", "WHERE", "GROUP", "ORDER", "LIMIT")
                    e += 1
                End While
                onRanges.Add(Tuple.Create(i + 1, e, sources.Count))
                i = e : Continue While
            End If
            ' a source: name or (group), then [AS] als
            Dim src = ns.GetRange(i, 1)
            i += 1
            Dim als As String = If(src(0).IsGroup, Nothing, src(0).Tok.Text)
            If i < ns.Count AndAlso ns(i).IsWord("AS") Then i += 1
            If i < ns.Count AndAlso IsName(ns(i)) Then als = ns(i).Tok.Text : i += 1
            sources.Add(Tuple.Create(als, src))
        End While
        If onRanges.Count = 0 OrElse sources.Count < 3 Then Return
        Dim colsOf = Function(k As Integer) As HashSet(Of String)
                         If Not colsCache.ContainsKey(k) Then
                             Dim probe As New List(Of Node) From {Node.Leaf(TK.Word, "SELECT"), Node.Leaf(TK.Op, "*"), Node.Leaf(TK.Word, "FROM")}
                             probe.AddRange(sources(k).Item2.Select(Function(x) x.Clone()))
                             Dim cols As List(Of String)
                             Try
                                 cols = S.QueryColumns(Sql(probe))
                             Catch
                                 cols = New List(Of String)
                             End Try
                             colsCache(k) = New HashSet(Of String)(cols, StringComparer.OrdinalIgnoreCase)
                         End If
                         Return colsCache(k)
                     End Function
        For Each r In Enumerable.Reverse(onRanges)
            QualifyRange(ns, r.Item1, r.Item2, r.Item3, sources, colsOf)
        Next
    End Sub

    Private Sub QualifyRange(ns As List(Of Node), st As Integer, e As Integer, known As Integer, sources As List(Of Tuple(Of String, List(Of Node))), colsOf As Func(Of Integer, HashSet(Of String)))
        For j = e - 1 To st Step -1
            Dim n = ns(j)
            If n.IsParen AndAlso Not (n.Kids.Count > 0 AndAlso n.Kids(0).IsWord("SELECT")) Then
                QualifyRange(n.Kids, 0, n.Kids.Count, known, sources, colsOf)
                Continue For
            End If
            If Not IsName(n) Then Continue For
            If j > 0 AndAlso ns(j - 1).IsKind(TK.Dot) Then Continue For
            If j + 1 < ns.Count AndAlso (ns(j + 1).IsKind(TK.Dot) OrElse ns(j + 1).IsParen) Then Continue For
            Dim name = n.Tok.Text
            Dim seen = Enumerable.Range(0, known).Where(Function(k) colsOf(k).Contains(name)).ToList()
            If seen.Count <> 1 OrElse sources(seen(0)).Item1 Is Nothing Then Continue For
            Dim all = Enumerable.Range(0, sources.Count).Count(Function(k) colsOf(k).Contains(name))
            If all < 2 Then Continue For
            ns.Insert(j, Node.Leaf(TK.Dot, "."))
            ns.Insert(j, Node.Leaf(TK.QName, sources(seen(0)).Item1))
        Next
    End Sub

    ' ---- function calls and variables ---------------------------------------------------------

    ''' <summary>Key of a variable in the session: @Name -> "name", @@ROWCOUNT -> "@@rowcount".</summary>
    Public Shared Function VarKey(v As String) As String
        Return If(v.StartsWith("@@"), v, v.Substring(1)).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Seconds precision in local time; SQL Server's GETDATE also carries fractions of a second.
    ''' </summary>
    Public Const NowSql As String = "strftime('%Y-%m-%d %H:%M:%S','now','localtime')"

    ''' <summary>
    ''' ifnull keeps the type of whichever argument it returns, while SQL Server's ISNULL converts
    ''' the result to the type of its first argument.
    ''' </summary>
    Private Shared ReadOnly Renames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"ISNULL", "ifnull"}, {"LEN", "tsql_len"}, {"CHARINDEX", "tsql_charindex"}, {"SUBSTRING", "tsql_substring"}}

    Private Function Calls(ns As List(Of Node)) As List(Of Node)
        Dim r As New List(Of Node)
        Dim i = 0
        While i < ns.Count
            Dim n = ns(i)
            If n.IsKind(TK.Var) Then
                r.AddRange(CallNode("tsql_var", One(Node.Leaf(TK.Str, VarKey(n.Tok.Text)))))
                i += 1 : Continue While
            End If
            If IsName(n) AndAlso i + 1 < ns.Count AndAlso ns(i + 1).IsParen AndAlso Not (i > 0 AndAlso (ns(i - 1).IsKind(TK.Dot) OrElse ns(i - 1).IsWord("INTO"))) Then
                r.AddRange(MapCall(n.Tok, ns(i + 1).Kids))
                i += 2 : Continue While
            End If
            r.Add(n) : i += 1
        End While
        Return r
    End Function

    Private Function MapCall(t As Tok, kids As List(Of Node)) As List(Of Node)
        Dim name = t.Text, up = name.ToUpperInvariant()
        Dim args = SplitCommas(kids)
        Dim f = If(t.Qualified, S.GetObject(name), Nothing)
        If f IsNot Nothing AndAlso f.Kind = "FN" Then
            args.Insert(0, One(Node.Leaf(TK.Str, name)))
            Return CallNode("tsql_call", args.ToArray())
        End If
        Select Case up
            Case "GETDATE" : Return One(Node.Leaf(TK.Raw, NowSql))
            Case "SCOPE_IDENTITY" : Return CallNode("tsql_var", One(Node.Leaf(TK.Str, "@@scope_identity")))
            Case "YEAR", "MONTH", "DAY" : Return CallNode("tsql_datepart", One(Node.Leaf(TK.Str, up.ToLowerInvariant())), kids)
            Case "CAST"
                Dim asAt = kids.FindLastIndex(Function(k) k.IsWord("AS"))
                Return CallNode("tsql_cast", kids.GetRange(0, asAt), One(Node.Leaf(TK.Str, TypeText(kids.Skip(asAt + 1)))))
        End Select
        If Renames.ContainsKey(name) Then Return CallNode(Renames(name), args.ToArray())
        Return New List(Of Node) From {New Node With {.Tok = t}, Node.Paren(kids)}
    End Function

    Public Shared Function TypeText(ns As IEnumerable(Of Node)) As String
        Dim s = ""
        For Each n In ns
            s &= If(n.IsGroup, "(" & String.Join(",", n.Kids.Where(Function(k) Not k.IsKind(TK.Comma)).Select(Function(k) k.Tok.Text)) & ")", n.Tok.Text)
        Next
        Return s.ToUpperInvariant()
    End Function

    ' ---- + ---------------------------------------------------------------------------------

    ''' <summary>a + b -> tsql_add(a, b); * / % bind tighter, - as tight as +.</summary>
    Private Function Plus(ns As List(Of Node)) As List(Of Node)
        If Not ns.Any(Function(n) n.IsOp("+")) Then Return ns
        Dim out As New List(Of Node)
        Dim i = 0
        While i < ns.Count
            Dim j = i
            Dim first = ReadTerm(ns, j)
            If first Is Nothing Then out.Add(ns(i)) : i += 1 : Continue While
            Dim acc = first
            While j < ns.Count AndAlso ns(j).IsOp("+", "-")
                Dim k = j + 1
                Dim t = ReadTerm(ns, k)
                If t Is Nothing Then Exit While
                If ns(j).IsOp("+") Then
                    acc = CallNode("tsql_add", acc, t)
                Else
                    acc = New List(Of Node)(acc) From {ns(j)}
                    acc.AddRange(t)
                End If
                j = k
            End While
            out.AddRange(acc)
            i = j
        End While
        Return out
    End Function

    Private Function ReadTerm(ns As List(Of Node), ByRef j As Integer) As List(Of Node)
        Dim st = j
        If Not ReadFactor(ns, j) Then j = st : Return Nothing
        While j < ns.Count AndAlso ns(j).IsOp("*", "/", "%")
            Dim k = j + 1
            If Not ReadFactor(ns, k) Then Exit While
            j = k
        End While
        Return ns.GetRange(st, j - st)
    End Function

    Private Function ReadFactor(ns As List(Of Node), ByRef j As Integer) As Boolean
        While j < ns.Count AndAlso ns(j).IsOp("-", "+") : j += 1 : End While
        If j >= ns.Count Then Return False
        Dim n = ns(j)
        If n.IsGroup OrElse n.IsKind(TK.Num) OrElse n.IsKind(TK.Str) OrElse n.IsKind(TK.Var) OrElse n.IsKind(TK.Raw) OrElse IsName(n) OrElse n.IsWord("NULL") Then
            j += 1
        Else
            Return False
        End If
        If j < ns.Count AndAlso ns(j).IsParen AndAlso n.IsKind(TK.Word) Then j += 1   ' call
        While j + 1 < ns.Count AndAlso ns(j).IsKind(TK.Dot) AndAlso (IsName(ns(j + 1)) OrElse ns(j + 1).IsOp("*"))
            j += 2
            If j < ns.Count AndAlso ns(j).IsParen Then j += 1
        End While
        Return True
    End Function

End Class
