' Stand-in for SQL Server: reads T-SQL text into tokens and token trees (parenthesised groups and
' CASE..END groups), which Translator.vb rewrites into SQLite and Engine.vb runs.
Imports System.Text

''' <summary>
''' Lex turns the text into positioned tokens, dropping comments and dbo prefixes, and Tree nests
''' them into parenthesised and CASE..END groups; ToSqlite writes a tree back as text, quoting
''' bracketed names with double quotes.
''' </summary>
Friend Enum TK
    Word    ' identifier or keyword
    QName   ' [bracketed] identifier (Text = the name)
    Str     ' 'text' or N'text' (Text = the value)
    Num
    Var     ' @name or @@name
    Op
    Comma
    Semi
    Dot
    Raw     ' SQLite text made by the translator
End Enum

Friend Class Tok
    Public Kind As TK
    Public Text As String
    Public Pos As Integer
    Public EndPos As Integer
    Public Qualified As Boolean   ' written with a schema prefix (dbo.)
    Public Sub New(k As TK, t As String, Optional p As Integer = 0, Optional e As Integer = 0)
        Kind = k : Text = t : Pos = p : EndPos = e
    End Sub
    Public ReadOnly Property Up As String
        Get
            Return If(Kind = TK.Word, Text.ToUpperInvariant(), "")
        End Get
    End Property
    Public Function IsWord(ParamArray words() As String) As Boolean
        Return Kind = TK.Word AndAlso Array.IndexOf(words, Text.ToUpperInvariant()) >= 0
    End Function
End Class

''' <summary>A leaf (Tok) or a group: parenthesised (Kids without the parentheses) or CASE..END (Kids with both words).</summary>
Friend Class Node
    Public Tok As Tok
    Public Kids As List(Of Node)
    Public IsCase As Boolean
    Public Done As Boolean        ' already translated
    Public Shared Function Leaf(k As TK, t As String) As Node
        Return New Node With {.Tok = New Tok(k, t)}
    End Function
    Public Shared Function Paren(kids As IEnumerable(Of Node)) As Node
        Return New Node With {.Kids = New List(Of Node)(kids)}
    End Function
    Public ReadOnly Property IsGroup As Boolean
        Get
            Return Tok Is Nothing
        End Get
    End Property
    Public ReadOnly Property IsParen As Boolean
        Get
            Return Tok Is Nothing AndAlso Not IsCase
        End Get
    End Property
    Public Function IsWord(ParamArray words() As String) As Boolean
        Return Tok IsNot Nothing AndAlso Tok.IsWord(words)
    End Function
    Public Function IsOp(ParamArray ops() As String) As Boolean
        Return Tok IsNot Nothing AndAlso Tok.Kind = TK.Op AndAlso Array.IndexOf(ops, Tok.Text) >= 0
    End Function
    Public Function IsKind(k As TK) As Boolean
        Return Tok IsNot Nothing AndAlso Tok.Kind = k
    End Function
    Public Function Clone() As Node
        If Tok IsNot Nothing Then Return New Node With {.Tok = New Tok(Tok.Kind, Tok.Text) With {.Qualified = Tok.Qualified}, .Done = Done}
        Return New Node With {.Kids = Kids.Select(Function(k) k.Clone()).ToList(), .IsCase = IsCase, .Done = Done}
    End Function
End Class

Friend Module Lexer

    ''' <summary>Splits T-SQL into tokens; drops comments and "dbo." prefixes (marking the next name Qualified).</summary>
    Public Function Lex(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            Dim st = i
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder
                i += 1
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue While
                        Exit While
                    End If
                    sb.Append(sql(i)) : i += 1
                End While
                i += 1
                r.Add(New Tok(TK.Str, sb.ToString(), st, i))
            ElseIf c = "["c Then
                ' A doubled ]] inside brackets is not read as a literal ] here, unlike T-SQL.
                Dim e = sql.IndexOf("]"c, i + 1)
                If e < 0 Then e = n
                r.Add(New Tok(TK.QName, sql.Substring(i + 1, e - i - 1), st, e + 1))
                i = e + 1
            ElseIf Char.IsDigit(c) Then
                ' Only digits are read, so 1.5 becomes a number, a dot and a number, unlike
                ' T-SQL's single decimal literal.
                While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                r.Add(New Tok(TK.Num, sql.Substring(st, i - st), st, i))
            ElseIf c = "@"c Then
                i += 1
                If i < n AndAlso sql(i) = "@"c Then i += 1
                While i < n AndAlso IsNameChar(sql(i)) : i += 1 : End While
                r.Add(New Tok(TK.Var, sql.Substring(st, i - st), st, i))
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                While i < n AndAlso IsNameChar(sql(i)) : i += 1 : End While
                r.Add(New Tok(TK.Word, sql.Substring(st, i - st), st, i))
            ElseIf c = ","c Then
                r.Add(New Tok(TK.Comma, ",", st, i + 1)) : i += 1
            ElseIf c = ";"c Then
                r.Add(New Tok(TK.Semi, ";", st, i + 1)) : i += 1
            ElseIf c = "."c Then
                r.Add(New Tok(TK.Dot, ".", st, i + 1)) : i += 1
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                ' != is not among the two-character operators here, so it lexes as ! and =,
                ' although T-SQL accepts it.
                Dim op As String = If(two = "<=" OrElse two = ">=" OrElse two = "<>", two, c)
                r.Add(New Tok(TK.Op, op, st, i + op.Length))
                i += op.Length
            End If
        End While
        ' Drop schema prefixes: dbo.X, [dbo].[X]
        Dim o As New List(Of Tok)
        For k = 0 To r.Count - 1
            If (r(k).Kind = TK.Word OrElse r(k).Kind = TK.QName) AndAlso String.Equals(r(k).Text, "dbo", StringComparison.OrdinalIgnoreCase) AndAlso
               k + 2 < r.Count AndAlso r(k + 1).Kind = TK.Dot Then
                r(k + 2).Qualified = True
                k += 1
                Continue For
            End If
            o.Add(r(k))
        Next
        Return o
    End Function

    Private Function IsNameChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c
    End Function

    ''' <summary>Builds the tree of the tokens: parentheses and CASE..END become groups.</summary>
    Public Function Tree(toks As IList(Of Tok)) As List(Of Node)
        Dim root As New List(Of Node)
        Dim stack As New Stack(Of Node)
        Dim cur = root
        For Each t In toks
            If t.Kind = TK.Op AndAlso t.Text = "(" Then
                Dim g = New Node With {.Kids = New List(Of Node)}
                cur.Add(g) : stack.Push(g) : cur = g.Kids
            ElseIf t.Kind = TK.Op AndAlso t.Text = ")" Then
                stack.Pop()
                cur = If(stack.Count > 0, stack.Peek().Kids, root)
            ElseIf t.IsWord("CASE") Then
                Dim g = New Node With {.Kids = New List(Of Node), .IsCase = True}
                cur.Add(g) : stack.Push(g) : cur = g.Kids
                cur.Add(New Node With {.Tok = t})
            ElseIf t.IsWord("END") AndAlso stack.Count > 0 AndAlso stack.Peek().IsCase Then
                cur.Add(New Node With {.Tok = t})
                stack.Pop()
                cur = If(stack.Count > 0, stack.Peek().Kids, root)
            Else
                cur.Add(New Node With {.Tok = t})
            End If
        Next
        Return root
    End Function

    ''' <summary>Renders translated nodes as SQLite text.</summary>
    Public Function ToSqlite(ns As IEnumerable(Of Node)) As String
        Dim sb As New StringBuilder
        Dim prevDot = True
        For Each n In ns
            Dim s As String
            If n.IsGroup Then
                s = If(n.IsCase, ToSqlite(n.Kids), "(" & ToSqlite(n.Kids) & ")")
            Else
                Select Case n.Tok.Kind
                    Case TK.QName : s = """" & n.Tok.Text & """"
                    Case TK.Str : s = SqlStr(n.Tok.Text)
                    Case Else : s = n.Tok.Text
                End Select
            End If
            Dim isDot = n.IsKind(TK.Dot)
            If sb.Length > 0 AndAlso Not prevDot AndAlso Not isDot AndAlso Not n.IsKind(TK.Comma) Then sb.Append(" "c)
            sb.Append(s)
            prevDot = isDot
        Next
        Return sb.ToString()
    End Function

    Public Function SqlStr(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    ''' <summary>Splits a node list at top-level commas.</summary>
    Public Function SplitCommas(ns As List(Of Node)) As List(Of List(Of Node))
        Dim r As New List(Of List(Of Node)) From {New List(Of Node)}
        For Each n In ns
            If n.IsKind(TK.Comma) Then r.Add(New List(Of Node)) Else r(r.Count - 1).Add(n)
        Next
        Return r
    End Function

    Public Function JoinCommas(parts As IEnumerable(Of List(Of Node))) As List(Of Node)
        Dim r As New List(Of Node)
        For Each p In parts
            If r.Count > 0 Then r.Add(Node.Leaf(TK.Comma, ","))
            r.AddRange(p)
        Next
        Return r
    End Function

    Public Function CallNode(name As String, ParamArray args() As List(Of Node)) As List(Of Node)
        Return New List(Of Node) From {Node.Leaf(TK.Word, name), Node.Paren(JoinCommas(args))}
    End Function

    Public Function One(n As Node) As List(Of Node)
        Return New List(Of Node) From {n}
    End Function

End Module
