' Stand-in for SQL Server: splits a T-SQL batch into statements (with or without semicolons) and
' nests them: BEGIN..END blocks, IF/ELSE. Engine.vb runs them; stored procedures and functions are
' kept as their CREATE text and read back with DbObject.Parse.

Friend Class Stmt
    Public Kind As String            ' BLOCK, IF, SQL
    Public Toks As List(Of Tok)      ' SQL: the statement; IF: the condition
    Public Body As New List(Of Stmt) ' BLOCK body; IF: one statement
    Public ElseBody As List(Of Stmt) ' IF: else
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

    ''' <summary>
    ''' Only these words end a statement that has no semicolon. SQL Server also starts statements
    ''' with words such as WHILE, PRINT and TRUNCATE; here those run on into the statement before
    ''' them unless a semicolon separates them.
    ''' </summary>
    Private Shared ReadOnly Starts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "BEGIN", "END", "ELSE", "RETURN", "EXEC", "CREATE"}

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

    Private Function Peek() As Tok
        Return If(P < Ts.Count, Ts(P), New Tok(TK.Semi, ";"))
    End Function

    Private Function ParseStmt() As Stmt
        SkipSemis()
        Dim t = Peek()
        Select Case t.Up
            ' BEGIN always opens a block here. So BEGIN TRANSACTION, BEGIN TRY and BEGIN CATCH,
            ' which SQL Server treats as statements of their own, are read as a block that must
            ' close with END.
            Case "BEGIN"
                P += 1
                Return New Stmt With {.Kind = "BLOCK", .Body = ParseUntilEnd()}
            Case "IF"
                P += 1
                Dim s As New Stmt With {.Kind = "IF", .Toks = ReadUntilStart(P, "")}
                s.Body.Add(ParseStmt())
                Dim save = P
                SkipSemis()
                If Peek().IsWord("ELSE") Then
                    P += 1
                    s.ElseBody = New List(Of Stmt) From {ParseStmt()}
                Else
                    P = save
                End If
                Return s
            Case Else
                Return Generic()
        End Select
    End Function

    Private Function ParseUntilEnd() As List(Of Stmt)
        Dim r As New List(Of Stmt)
        While True
            SkipSemis()
            If P >= Ts.Count Then Throw New SqlServerException("Missing END.")
            If Peek().IsWord("END") Then P += 1 : Return r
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
        If first = "CREATE" AndAlso P < Ts.Count AndAlso Ts(P).IsWord("VIEW", "PROCEDURE", "FUNCTION") Then
            P = Ts.Count
            Return Ts.GetRange(from, P - from)
        End If
        Dim depth = 0, caseDepth = 0
        Dim ownsSet = (first = "UPDATE")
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
                ElseIf caseDepth = 0 AndAlso t.Kind = TK.Word AndAlso Starts.Contains(t.Text) Then
                    If Not (t.Up = "SET" AndAlso ownsSet) Then Exit While
                    ownsSet = False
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
    End Class

    ''' <summary>Reads CREATE PROCEDURE|FUNCTION text.</summary>
    Public Shared Function Parse(text As String) As DbObject
        Dim t = Lex(text)
        Dim o As New DbObject
        Dim isFn = t(1).IsWord("FUNCTION")
        o.Name = t(2).Text
        Dim i = 3
        ' parameters: (list) for functions; without parentheses for procedures
        If isFn Then i += 1
        Dim depth = 0
        Dim cur As New List(Of Tok)
        Dim params As New List(Of List(Of Tok))
        While i < t.Count
            Dim k = t(i)
            If k.Kind = TK.Op AndAlso k.Text = "(" Then depth += 1
            If k.Kind = TK.Op AndAlso k.Text = ")" Then
                If depth = 0 AndAlso isFn Then i += 1 : Exit While
                depth -= 1
            End If
            If depth = 0 AndAlso Not isFn AndAlso k.IsWord("AS") Then Exit While
            If depth = 0 AndAlso k.Kind = TK.Comma Then
                params.Add(cur) : cur = New List(Of Tok)
            Else
                cur.Add(k)
            End If
            i += 1
        End While
        If cur.Count > 0 Then params.Add(cur)
        For Each p In params
            ' @name TYPE [= default]: a procedure's callers give every argument, so defaults are not read
            Dim eq = p.FindIndex(Function(x) x.Kind = TK.Op AndAlso x.Text = "=")
            o.Params.Add(New DbParam With {.Name = p(0).Text, .Type = TypeText(p.GetRange(1, If(eq < 0, p.Count, eq) - 1))})
        Next
        If isFn Then
            i += 1   ' RETURNS
            If t(i).IsWord("TABLE") Then
                o.Kind = "TF" : i += 1
            Else
                o.Kind = "FN"
                Dim typ As New List(Of Tok)
                While Not t(i).IsWord("AS") : typ.Add(t(i)) : i += 1 : End While
                o.ReturnType = TypeText(typ)
            End If
        Else
            o.Kind = "P"
        End If
        i += 1   ' AS
        Dim rest = t.GetRange(i, t.Count - i)
        If o.Kind = "TF" Then
            ' RETURN ( SELECT ... )
            o.BodyToks = rest.GetRange(2, rest.Count - 3)
        Else
            o.Body = New Parser(rest, Nothing).ParseAll()
        End If
        Return o
    End Function

    Private Shared Function TypeText(typ As List(Of Tok)) As String
        Return String.Join("", typ.Select(Function(x) x.Text)).ToUpperInvariant()
    End Function
End Class
