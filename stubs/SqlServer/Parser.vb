' Stand-in for SQL Server: splits a T-SQL batch into statements (with or without semicolons) and
' nests them: BEGIN..END blocks, IF/ELSE, WHILE, BEGIN TRY/CATCH. Engine.vb runs them; stored
' procedures and functions are kept as their CREATE text and read back with DbObject.Parse.

Friend Class Stmt
    Public Kind As String            ' BLOCK, IF, WHILE, TRY, SQL
    Public Toks As List(Of Tok)      ' SQL: the statement; IF/WHILE: the condition
    Public Body As New List(Of Stmt) ' BLOCK/TRY body; IF/WHILE: one statement
    Public ElseBody As List(Of Stmt) ' IF: else; TRY: catch
    Public Text As String            ' source text of the statement
    Public ReadOnly Property First As String
        Get
            Return If(Toks IsNot Nothing AndAlso Toks.Count > 0, Toks(0).Up, "")
        End Get
    End Property
End Class

Friend Class Parser
    Private ReadOnly Ts As List(Of Tok)
    Private ReadOnly Src As String
    Private P As Integer

    Private Shared ReadOnly Starts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "WHILE", "BEGIN", "END", "ELSE", "RETURN", "EXEC", "EXECUTE",
        "CREATE", "ALTER", "DROP", "TRUNCATE", "PRINT", "WITH", "RAISERROR", "THROW", "COMMIT", "ROLLBACK", "BREAK", "CONTINUE", "MERGE", "USE"}

    Public Sub New(toks As List(Of Tok), src As String)
        Ts = toks : Me.Src = src
    End Sub

    Public Shared Function ParseBatch(sql As String) As List(Of Stmt)
        Return New Parser(Lex(sql), sql).ParseAll()
    End Function

    Public Function ParseAll() As List(Of Stmt)
        Dim r As New List(Of Stmt)
        While True
            SkipSemis()
            If P >= Ts.Count Then Exit While
            r.Add(ParseStmt())
        End While
        Return r
    End Function

    Private Sub SkipSemis()
        While P < Ts.Count AndAlso Ts(P).Kind = TK.Semi : P += 1 : End While
    End Sub

    Private Function Peek(Optional k As Integer = 0) As Tok
        Return If(P + k < Ts.Count, Ts(P + k), New Tok(TK.Semi, ";"))
    End Function

    Private Function ParseStmt() As Stmt
        SkipSemis()
        Dim t = Peek()
        Select Case t.Up
            Case "BEGIN"
                If Peek(1).IsWord("TRAN", "TRANSACTION", "DISTRIBUTED") Then Return Generic()
                If Peek(1).IsWord("TRY") Then
                    P += 2
                    Dim s As New Stmt With {.Kind = "TRY", .Body = ParseUntilEnd("TRY")}
                    SkipSemis()
                    If Peek().IsWord("BEGIN") AndAlso Peek(1).IsWord("CATCH") Then P += 2 : s.ElseBody = ParseUntilEnd("CATCH")
                    Return s
                End If
                P += 1
                Return New Stmt With {.Kind = "BLOCK", .Body = ParseUntilEnd(Nothing)}
            Case "IF", "WHILE"
                P += 1
                Dim s As New Stmt With {.Kind = t.Up, .Toks = ReadUntilStart(P, "")}
                s.Body.Add(ParseStmt())
                If t.Up = "IF" Then
                    Dim save = P
                    SkipSemis()
                    If Peek().IsWord("ELSE") Then
                        P += 1
                        s.ElseBody = New List(Of Stmt) From {ParseStmt()}
                    Else
                        P = save
                    End If
                End If
                Return s
            Case "ELSE", "END"
                Throw New SqlServerException("Incorrect syntax near '" & t.Text & "'.")
            Case Else
                Return Generic()
        End Select
    End Function

    Private Function ParseUntilEnd(endWord As String) As List(Of Stmt)
        Dim r As New List(Of Stmt)
        While True
            SkipSemis()
            If P >= Ts.Count Then Throw New SqlServerException("Missing END.")
            If Peek().IsWord("END") Then
                P += 1
                If endWord IsNot Nothing AndAlso Peek().IsWord(endWord) Then P += 1
                Return r
            End If
            r.Add(ParseStmt())
        End While
        Return r
    End Function

    Private Function Generic() As Stmt
        Dim st = P
        Dim toks = ReadUntilStart(P + 1, Ts(P).Up)
        toks.Insert(0, Ts(st))
        Dim last = toks(toks.Count - 1)
        Return New Stmt With {.Kind = "SQL", .Toks = toks, .Text = If(Src Is Nothing, "", Src.Substring(Ts(st).Pos, last.EndPos - Ts(st).Pos))}
    End Function

    ''' <summary>Reads from index 'from' to the end of the statement begun by the word 'first'.</summary>
    Private Function ReadUntilStart(from As Integer, first As String) As List(Of Tok)
        P = from
        Dim depth = 0, caseDepth = 0
        Dim ownsSelect = (first = "INSERT"), ownsSet = (first = "UPDATE"), ownsDml = (first = "WITH")
        If first = "CREATE" OrElse first = "ALTER" Then
            Dim k = P
            If Ts.Count > k + 1 AndAlso Ts(k).IsWord("OR") Then k += 2
            If k < Ts.Count AndAlso Ts(k).IsWord("VIEW", "PROCEDURE", "PROC", "FUNCTION", "TRIGGER") Then
                Dim r0 = Ts.GetRange(P, Ts.Count - P)
                P = Ts.Count
                Return r0
            End If
        End If
        While P < Ts.Count
            Dim t = Ts(P)
            If t.Kind = TK.Op AndAlso t.Text = "(" Then
                depth += 1
            ElseIf t.Kind = TK.Op AndAlso t.Text = ")" Then
                depth -= 1
            ElseIf depth = 0 Then
                If t.Kind = TK.Semi Then Exit While
                If t.IsWord("CASE") Then
                    caseDepth += 1
                ElseIf t.IsWord("END") AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf t.IsWord("VALUES") Then
                    ownsSelect = False
                ElseIf caseDepth = 0 AndAlso t.Kind = TK.Word AndAlso Starts.Contains(t.Text) Then
                    Dim prev = If(P > 0, Ts(P - 1), Nothing)
                    Dim up = t.Up
                    If up = "SELECT" AndAlso (ownsSelect OrElse (prev IsNot Nothing AndAlso prev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT"))) Then
                        ownsSelect = False
                    ElseIf up = "SET" AndAlso ownsSet Then
                        ownsSet = False
                    ElseIf ownsDml AndAlso (up = "SELECT" OrElse up = "INSERT" OrElse up = "UPDATE" OrElse up = "DELETE") Then
                        ownsDml = False : ownsSelect = (up = "INSERT") : ownsSet = (up = "UPDATE")
                    ElseIf up = "WITH" AndAlso P + 1 < Ts.Count AndAlso Ts(P + 1).Kind = TK.Op AndAlso Ts(P + 1).Text = "(" Then
                        ' table hint
                    ElseIf up = "IF" AndAlso prev IsNot Nothing AndAlso prev.IsWord("TABLE", "VIEW", "PROCEDURE", "PROC", "FUNCTION", "INDEX") Then
                        ' DROP TABLE IF EXISTS
                    Else
                        Exit While
                    End If
                End If
            End If
            P += 1
        End While
        Return Ts.GetRange(from, P - from)
    End Function

End Class

''' <summary>A stored procedure (P), scalar function (FN) or inline table-valued function (TF).</summary>
Friend Class DbObject
    Public Name As String
    Public Kind As String
    Public Params As New List(Of DbParam)
    Public ReturnType As String
    Public Body As List(Of Stmt)     ' P, FN
    Public BodyToks As List(Of Tok)  ' TF: its SELECT

    Public Class DbParam
        Public Name As String
        Public Type As String
        Public DefaultToks As List(Of Tok)
        Public IsOutput As Boolean
    End Class

    ''' <summary>Reads CREATE [OR ALTER] PROCEDURE|FUNCTION text.</summary>
    Public Shared Function Parse(text As String) As DbObject
        Dim t = Lex(text)
        Dim i = 0
        If t(i).IsWord("CREATE", "ALTER") Then i += 1
        If t(i).IsWord("OR") Then i += 2
        Dim o As New DbObject
        Dim isFn = t(i).IsWord("FUNCTION")
        i += 1
        o.Name = t(i).Text
        i += 1
        ' parameters: (list) for functions; optional parentheses for procedures
        Dim paren = i < t.Count AndAlso t(i).Kind = TK.Op AndAlso t(i).Text = "("
        If paren Then i += 1
        Dim depth = 0
        Dim cur As New List(Of Tok)
        Dim params As New List(Of List(Of Tok))
        While i < t.Count
            Dim k = t(i)
            If k.Kind = TK.Op AndAlso k.Text = "(" Then depth += 1
            If k.Kind = TK.Op AndAlso k.Text = ")" Then
                If depth = 0 AndAlso paren Then i += 1 : Exit While
                depth -= 1
            End If
            If depth = 0 AndAlso Not paren AndAlso k.IsWord("AS", "WITH") Then Exit While
            If depth = 0 AndAlso k.Kind = TK.Comma Then
                params.Add(cur) : cur = New List(Of Tok)
            Else
                cur.Add(k)
            End If
            i += 1
        End While
        If cur.Count > 0 Then params.Add(cur)
        For Each p In params
            Dim dp As New DbParam With {.Name = p(0).Text}
            Dim j = 1
            If j < p.Count AndAlso p(j).IsWord("AS") Then j += 1
            Dim typ As New List(Of Tok)
            While j < p.Count AndAlso Not (p(j).Kind = TK.Op AndAlso p(j).Text = "=") AndAlso Not p(j).IsWord("OUTPUT", "OUT", "READONLY")
                typ.Add(p(j)) : j += 1
            End While
            dp.Type = TypeText(typ)
            If j < p.Count AndAlso p(j).Kind = TK.Op AndAlso p(j).Text = "=" Then
                j += 1
                dp.DefaultToks = New List(Of Tok)
                While j < p.Count AndAlso Not p(j).IsWord("OUTPUT", "OUT", "READONLY") : dp.DefaultToks.Add(p(j)) : j += 1 : End While
            End If
            dp.IsOutput = j < p.Count AndAlso p(j).IsWord("OUTPUT", "OUT")
            o.Params.Add(dp)
        Next
        If isFn Then
            If Not t(i).IsWord("RETURNS") Then Throw New SqlServerException("RETURNS expected in function " & o.Name)
            i += 1
            If t(i).Kind = TK.Var Then Throw New SqlServerException("Multi-statement table-valued functions are not supported (" & o.Name & "); use RETURNS TABLE AS RETURN (SELECT ...).")
            If t(i).IsWord("TABLE") Then
                o.Kind = "TF" : i += 1
            Else
                o.Kind = "FN"
                Dim typ As New List(Of Tok)
                While i < t.Count AndAlso Not t(i).IsWord("AS", "BEGIN", "WITH") : typ.Add(t(i)) : i += 1 : End While
                o.ReturnType = TypeText(typ)
            End If
        Else
            o.Kind = "P"
        End If
        If i < t.Count AndAlso t(i).IsWord("WITH") Then
            i += 1
            While i < t.Count AndAlso Not t(i).IsWord("AS", "BEGIN", "RETURN") : i += 1 : End While
        End If
        If i < t.Count AndAlso t(i).IsWord("AS") Then i += 1
        Dim rest = t.GetRange(i, t.Count - i)
        If o.Kind = "TF" Then
            If rest.Count > 0 AndAlso rest(0).IsWord("RETURN") Then rest.RemoveAt(0)
            While rest.Count > 0 AndAlso rest(rest.Count - 1).Kind = TK.Semi : rest.RemoveAt(rest.Count - 1) : End While
            If rest.Count >= 2 AndAlso rest(0).Text = "(" AndAlso rest(rest.Count - 1).Text = ")" AndAlso rest(0).Kind = TK.Op Then rest = rest.GetRange(1, rest.Count - 2)
            o.BodyToks = rest
        Else
            o.Body = New Parser(rest, Nothing).ParseAll()
        End If
        Return o
    End Function

    Private Shared Function TypeText(typ As List(Of Tok)) As String
        Return String.Join("", typ.Select(Function(x) x.Text)).ToUpperInvariant()
    End Function
End Class
