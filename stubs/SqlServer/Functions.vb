' Stand-in for SQL Server: the T-SQL built-in functions SQLite lacks or treats differently (LEN,
' CHARINDEX, SUBSTRING, + on strings and numbers, CAST, date parts, ...), registered as
' SQLite functions named tsql_*, plus tsql_var/tsql_set/tsql_call that reach the running batch's
' variables and user functions (Engine.vb). Dates are kept as text 'yyyy-MM-dd HH:mm:ss'.
Imports System.Globalization
Imports Mono.Data.Sqlite

''' <summary>
''' RegisterAll gives SQLite each non-abstract TsqlFunction subclass once, and TsqlFunction maps
''' DBNull to Nothing before Run and back after it.
''' </summary>
Friend Module Fns
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Registered As Boolean

    Public Sub RegisterAll()
        If Registered Then Return
        SyncLock Inv
            If Registered Then Return
            For Each t In GetType(Fns).Assembly.GetTypes()
                If t.IsSubclassOf(GetType(TsqlFunction)) AndAlso Not t.IsAbstract Then SqliteFunction.RegisterFunction(t)
            Next
            Registered = True
        End SyncLock
    End Sub

    Public Function FormatDate(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Inv)
    End Function

    Public Function ParseDate(v As Object, ByRef d As DateTime) As Boolean
        If v Is Nothing Then Return False
        Return DateTime.TryParseExact(Convert.ToString(v, Inv), {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"}, Inv, DateTimeStyles.None, d)
    End Function

    ''' <summary>SQLite column type for a T-SQL type (DATETIME/DATE get names of their own so reading gives DateTime).</summary>
    Public Function SqliteType(tsql As String) As String
        Select Case tsql.ToUpperInvariant()
            Case "INT" : Return "INT"
            Case "BIT" : Return "BIT"
            Case "DATETIME" : Return "TSQL_DATETIME"
            Case "DATE" : Return "TSQL_DATE"
        End Select
        Return "TEXT"
    End Function

    Public Function IsNum(v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Double
    End Function

    Public Function Text(v As Object) As String
        Return If(v Is Nothing, Nothing, Convert.ToString(v, Inv))
    End Function

    Private Function ToNumber(s As String, ByRef r As Object) As Boolean
        Dim l As Long, d As Double
        s = s.Trim()
        If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, l) Then r = l : Return True
        If Double.TryParse(s, NumberStyles.Float, Inv, d) Then r = d : Return True
        Return False
    End Function

    ''' <summary>T-SQL +: NULL if either is NULL; numbers add; strings join; a string with a number becomes a number if it reads as one.</summary>
    Public Function Add(a As Object, b As Object) As Object
        If a Is Nothing OrElse b Is Nothing Then Return Nothing
        ' A string that is not a number is joined as text here, where SQL Server raises a
        ' conversion error.
        If TypeOf a Is String AndAlso IsNum(b) Then ToNumber(CStr(a), a)
        If TypeOf b Is String AndAlso IsNum(a) Then ToNumber(CStr(b), b)
        If IsNum(a) AndAlso IsNum(b) Then
            If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
            Return Convert.ToDouble(a, Inv) + Convert.ToDouble(b, Inv)
        End If
        Return Text(a) & Text(b)
    End Function

    ''' <summary>CAST to a T-SQL type (INT, BIT, DATETIME, DATE, NVARCHAR(n), NVARCHAR(MAX)); the types of variables, parameters and columns.</summary>
    Public Function ConvertTo(v As Object, typ As String) As Object
        If v Is Nothing OrElse String.IsNullOrEmpty(typ) Then Return v
        Dim p = typ.IndexOf("("c)
        Select Case If(p < 0, typ, typ.Substring(0, p))
            Case "INT", "INTEGER"
                ' A string such as '1.5' truncates to 1 here, whereas SQL Server fails to convert
                ' it.
                If TypeOf v Is String Then ToNumber(CStr(v), v)
                Return CLng(Math.Truncate(Convert.ToDouble(v, Inv)))
            Case "BIT"
                Return If(Convert.ToDouble(v, Inv) <> 0, 1L, 0L)
            Case "DATETIME", "DATE"
                Dim dt As DateTime
                ' An unparsable value comes back unchanged here, whereas SQL Server raises a
                ' conversion error.
                If Not ParseDate(v, dt) Then Return v
                Return If(typ = "DATE", dt.ToString("yyyy-MM-dd", Inv), FormatDate(dt))
            Case "NVARCHAR"
                Dim s = Text(v)
                Dim n = If(typ.EndsWith("(MAX)"), Integer.MaxValue, CInt(typ.Substring(p + 1, typ.Length - p - 2)))
                Return If(s.Length > n, s.Substring(0, n), s)
        End Select
        Return v
    End Function

    ''' <summary>A CLR value as SQLite takes it from a function.</summary>
    Public Function Out(v As Object) As Object
        v = Session.FromClr(v)
        Return If(v, DBNull.Value)
    End Function
End Module

''' <summary>Base of the tsql_* SQLite functions: errors are handed to the running batch, not thrown through SQLite.</summary>
Friend MustInherit Class TsqlFunction
    Inherits SqliteFunction
    Friend MustOverride Function Run(a() As Object) As Object
    Public Overrides Function Invoke(args() As Object) As Object
        Try
            For i = 0 To args.Length - 1
                If args(i) Is DBNull.Value Then args(i) = Nothing
            Next
            Return Out(Run(args))
        Catch ex As Exception
            If Session.Current IsNot Nothing AndAlso Session.Current.PendingError Is Nothing Then Session.Current.PendingError = ex
            Return DBNull.Value
        End Try
    End Function
End Class

<SqliteFunction(Name:="tsql_add", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlAdd : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Return Add(a(0), a(1))
    End Function
End Class

<SqliteFunction(Name:="tsql_len", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlLen : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If a(0) Is Nothing Then Return Nothing
        Return CLng(Text(a(0)).TrimEnd(" "c).Length)
    End Function
End Class

<SqliteFunction(Name:="tsql_charindex", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlCharIndex : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If a(0) Is Nothing OrElse a(1) Is Nothing Then Return Nothing
        Dim find = Text(a(0))
        If find = "" Then Return 0L
        Return CLng(Text(a(1)).IndexOf(find, StringComparison.OrdinalIgnoreCase) + 1)
    End Function
End Class

<SqliteFunction(Name:="tsql_substring", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class TsqlSubstring : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If a(0) Is Nothing OrElse a(1) Is Nothing OrElse a(2) Is Nothing Then Return Nothing
        Dim s = Text(a(0))
        Dim st = Convert.ToInt64(a(1)), en = st + Convert.ToInt64(a(2))
        st = Math.Max(st, 1) : en = Math.Min(en, s.Length + 1)
        ' A negative length gives an empty string here, whereas SQL Server raises an error.
        Return If(en <= st, "", s.Substring(CInt(st - 1), CInt(en - st)))
    End Function
End Class

<SqliteFunction(Name:="tsql_cast", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlCast : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Return ConvertTo(a(0), Text(a(1)))
    End Function
End Class

<SqliteFunction(Name:="tsql_datepart", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlDatePart : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Dim d As DateTime
        If Not ParseDate(a(1), d) Then Return Nothing
        ' Only lowercase year and month are matched and any other part gives the day here, where
        ' SQL Server ignores case and supports more parts.
        Select Case Text(a(0))
            Case "year" : Return d.Year
            Case "month" : Return d.Month
        End Select
        Return d.Day
    End Function
End Class

<SqliteFunction(Name:="tsql_var", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlVar : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Return Session.Current.GetVar(Text(a(0)))
    End Function
End Class

<SqliteFunction(Name:="tsql_set", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlSet : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Session.Current.SetVar(Text(a(0)), a(1))
        Return a(1)
    End Function
End Class

<SqliteFunction(Name:="tsql_call", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlCall : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Return Session.Current.CallFunction(Text(a(0)), a.Skip(1).ToArray())
    End Function
End Class
