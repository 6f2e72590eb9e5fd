' Stand-in for SQL Server: the T-SQL built-in functions SQLite lacks or treats differently (LEN,
' CHARINDEX, SUBSTRING, + on strings and numbers, CAST/CONVERT, date parts, ...), registered as
' SQLite functions named tsql_*, plus tsql_var/tsql_set/tsql_call that reach the running batch's
' variables and user functions (Engine.vb). Dates are kept as text 'yyyy-MM-dd HH:mm:ss'.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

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

    Private ReadOnly DateFormats As String() = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm"}

    Public Function ParseDate(v As Object, ByRef d As DateTime) As Boolean
        If v Is Nothing OrElse v Is DBNull.Value Then Return False
        If TypeOf v Is DateTime Then d = CDate(v) : Return True
        If TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Integer Then d = New DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v)) : Return True
        Dim s = Convert.ToString(v, Inv).Trim()
        If s = "" Then d = New DateTime(1900, 1, 1) : Return True
        If DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return True
        Return DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, d)
    End Function

    ''' <summary>SQLite column type for a T-SQL type (DATETIME/DATE get names of their own so reading gives DateTime).</summary>
    Public Function SqliteType(tsql As String) As String
        Select Case BaseType(tsql)
            Case "INT", "INTEGER", "SMALLINT", "TINYINT" : Return "INT"
            Case "BIGINT" : Return "BIGINT"
            Case "BIT" : Return "BIT"
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : Return "DECIMAL"
            Case "FLOAT", "REAL" : Return "FLOAT"
            Case "DATETIME", "DATETIME2", "SMALLDATETIME", "DATETIMEOFFSET" : Return "TSQL_DATETIME"
            Case "DATE" : Return "TSQL_DATE"
            Case "VARBINARY", "BINARY", "IMAGE", "TIMESTAMP", "ROWVERSION" : Return "BLOB"
        End Select
        Return "TEXT"
    End Function

    Public Function BaseType(tsql As String) As String
        If tsql Is Nothing Then Return ""
        Dim p = tsql.IndexOf("("c)
        Return If(p < 0, tsql, tsql.Substring(0, p)).Trim().ToUpperInvariant()
    End Function

    Private Function TypeLength(tsql As String) As Integer
        Dim m = Regex.Match(tsql, "\(\s*(\d+)")
        Return If(m.Success, CInt(m.Groups(1).Value), -1)
    End Function

    Public Function IsNum(v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Decimal
    End Function

    Public Function Text(v As Object) As String
        If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
        If TypeOf v Is Double Then Return CDbl(v).ToString("0.###############", Inv)
        If TypeOf v Is DateTime Then Return FormatDate(CDate(v))
        If TypeOf v Is Byte() Then Return System.Text.Encoding.UTF8.GetString(CType(v, Byte()))
        Return Convert.ToString(v, Inv)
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
        If a Is Nothing OrElse a Is DBNull.Value OrElse b Is Nothing OrElse b Is DBNull.Value Then Return DBNull.Value
        If TypeOf a Is String AndAlso IsNum(b) Then ToNumber(CStr(a), a)
        If TypeOf b Is String AndAlso IsNum(a) Then ToNumber(CStr(b), b)
        If IsNum(a) AndAlso IsNum(b) Then
            If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
            Return Convert.ToDouble(a, Inv) + Convert.ToDouble(b, Inv)
        End If
        Return Text(a) & Text(b)
    End Function

    ''' <summary>CAST/CONVERT to a T-SQL type (style: CONVERT's date styles).</summary>
    Public Function ConvertTo(v As Object, typ As String, Optional style As Object = Nothing) As Object
        If v Is Nothing OrElse v Is DBNull.Value OrElse String.IsNullOrEmpty(typ) Then Return v
        Dim b = BaseType(typ)
        Select Case b
            Case "INT", "INTEGER", "SMALLINT", "TINYINT", "BIGINT"
                If TypeOf v Is String Then
                    If CStr(v).Trim() = "" Then Return 0L
                    If Not ToNumber(CStr(v), v) Then Throw New SqlServerException("Conversion failed when converting the value '" & CStr(v) & "' to data type int.")
                End If
                If TypeOf v Is DateTime Then Return CLng((CDate(v) - New DateTime(1900, 1, 1)).TotalDays)
                Return CLng(Math.Truncate(Convert.ToDouble(v, Inv)))
            Case "BIT"
                If TypeOf v Is String Then
                    Dim s = CStr(v).Trim()
                    If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
                    If s.Equals("false", StringComparison.OrdinalIgnoreCase) OrElse s = "" Then Return 0L
                    If Not ToNumber(s, v) Then Return v
                End If
                Return If(Convert.ToDouble(v, Inv) <> 0, 1L, 0L)
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY", "FLOAT", "REAL"
                If TypeOf v Is String AndAlso Not ToNumber(CStr(v), v) Then Return v
                Dim d = Convert.ToDouble(v, Inv)
                Dim m = Regex.Match(typ, ",\s*(\d+)")
                If m.Success Then d = Math.Round(d, CInt(m.Groups(1).Value), MidpointRounding.AwayFromZero)
                If b = "MONEY" OrElse b = "SMALLMONEY" Then d = Math.Round(d, 4, MidpointRounding.AwayFromZero)
                Return d
            Case "DATETIME", "DATETIME2", "SMALLDATETIME", "DATE", "DATETIMEOFFSET"
                Dim dt As DateTime
                If Not ParseDate(v, dt) Then Return v
                Return If(b = "DATE", dt.ToString("yyyy-MM-dd", Inv), FormatDate(dt))
            Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "SYSNAME", "UNIQUEIDENTIFIER", "XML"
                Dim s As String
                Dim dt As DateTime
                If style IsNot Nothing AndAlso style IsNot DBNull.Value AndAlso Not IsNum(v) AndAlso ParseDate(v, dt) Then
                    s = DateStyle(dt, Convert.ToInt32(style))
                Else
                    s = Text(v)
                End If
                Dim n = TypeLength(typ)
                If n < 0 AndAlso Not typ.Contains("(") AndAlso style IsNot Nothing Then n = 30
                If n > 0 AndAlso s.Length > n Then s = s.Substring(0, n)
                Return s
        End Select
        Return v
    End Function

    Private Function DateStyle(d As DateTime, style As Integer) As String
        Dim f As String
        Select Case style
            Case 1 : f = "MM/dd/yy"
            Case 101 : f = "MM/dd/yyyy"
            Case 3 : f = "dd/MM/yy"
            Case 103 : f = "dd/MM/yyyy"
            Case 4 : f = "dd.MM.yy"
            Case 104 : f = "dd.MM.yyyy"
            Case 5 : f = "dd-MM-yy"
            Case 105 : f = "dd-MM-yyyy"
            Case 6 : f = "dd MMM yy"
            Case 106 : f = "dd MMM yyyy"
            Case 7 : f = "MMM dd, yy"
            Case 107 : f = "MMM dd, yyyy"
            Case 8, 108 : f = "HH:mm:ss"
            Case 10 : f = "MM-dd-yy"
            Case 110 : f = "MM-dd-yyyy"
            Case 11 : f = "yy/MM/dd"
            Case 111 : f = "yyyy/MM/dd"
            Case 12 : f = "yyMMdd"
            Case 112 : f = "yyyyMMdd"
            Case 20, 120 : f = "yyyy-MM-dd HH:mm:ss"
            Case 21, 121 : f = "yyyy-MM-dd HH:mm:ss.fff"
            Case 23 : f = "yyyy-MM-dd"
            Case 126 : f = "yyyy-MM-ddTHH:mm:ss.fff"
            Case Else : f = "MMM d yyyy h:mmtt"
        End Select
        Return d.ToString(f, Inv)
    End Function

    Public Function DatePart(part As String, d As DateTime) As Long
        Select Case part
            Case "year", "yy", "yyyy" : Return d.Year
            Case "quarter", "qq", "q" : Return (d.Month - 1) \ 3 + 1
            Case "month", "mm", "m" : Return d.Month
            Case "dayofyear", "dy", "y" : Return d.DayOfYear
            Case "day", "dd", "d" : Return d.Day
            Case "week", "wk", "ww" : Return (d.DayOfYear + CInt(New DateTime(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1
            Case "weekday", "dw" : Return CInt(d.DayOfWeek) + 1
            Case "hour", "hh" : Return d.Hour
            Case "minute", "mi", "n" : Return d.Minute
            Case "second", "ss", "s" : Return d.Second
            Case "millisecond", "ms" : Return d.Millisecond
        End Select
        Throw New SqlServerException("Unknown date part " & part)
    End Function

    Public Function DateDiff(part As String, a As DateTime, b As DateTime) As Long
        Select Case part
            Case "year", "yy", "yyyy" : Return b.Year - a.Year
            Case "quarter", "qq", "q" : Return (b.Year - a.Year) * 4 + DatePart("q", b) - DatePart("q", a)
            Case "month", "mm", "m" : Return (b.Year - a.Year) * 12 + b.Month - a.Month
            Case "day", "dd", "d", "dayofyear", "dy", "y" : Return CLng((b.Date - a.Date).TotalDays)
            Case "week", "wk", "ww" : Return CLng((b.Date.AddDays(-CInt(b.DayOfWeek)) - a.Date.AddDays(-CInt(a.DayOfWeek))).TotalDays) \ 7
            Case "hour", "hh" : Return b.Ticks \ TimeSpan.TicksPerHour - a.Ticks \ TimeSpan.TicksPerHour
            Case "minute", "mi", "n" : Return b.Ticks \ TimeSpan.TicksPerMinute - a.Ticks \ TimeSpan.TicksPerMinute
            Case "second", "ss", "s" : Return b.Ticks \ TimeSpan.TicksPerSecond - a.Ticks \ TimeSpan.TicksPerSecond
            Case "millisecond", "ms" : Return b.Ticks \ TimeSpan.TicksPerMillisecond - a.Ticks \ TimeSpan.TicksPerMillisecond
        End Select
        Throw New SqlServerException("Unknown date part " & part)
    End Function

    Public Function DateAdd(part As String, n As Double, d As DateTime) As DateTime
        Dim k = CInt(Math.Truncate(n))
        Select Case part
            Case "year", "yy", "yyyy" : Return d.AddYears(k)
            Case "quarter", "qq", "q" : Return d.AddMonths(3 * k)
            Case "month", "mm", "m" : Return d.AddMonths(k)
            Case "day", "dd", "d", "dayofyear", "dy", "y", "weekday", "dw" : Return d.AddDays(k)
            Case "week", "wk", "ww" : Return d.AddDays(7 * k)
            Case "hour", "hh" : Return d.AddHours(k)
            Case "minute", "mi", "n" : Return d.AddMinutes(k)
            Case "second", "ss", "s" : Return d.AddSeconds(k)
            Case "millisecond", "ms" : Return d.AddMilliseconds(k)
        End Select
        Throw New SqlServerException("Unknown date part " & part)
    End Function

    ''' <summary>A CLR value as SQLite takes it from a function.</summary>
    Public Function Out(v As Object) As Object
        v = Session.FromClr(v)
        Return If(v, DBNull.Value)
    End Function

    Public Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse v Is DBNull.Value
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
        If IsNull(a(0)) Then Return Nothing
        Return CLng(Text(a(0)).TrimEnd(" "c).Length)
    End Function
End Class

<SqliteFunction(Name:="tsql_charindex", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlCharIndex : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) Then Return Nothing
        Dim find = Text(a(0)), s = Text(a(1))
        Dim start = If(a.Length > 2 AndAlso Not IsNull(a(2)), Math.Max(Convert.ToInt32(a(2)), 1), 1)
        If find = "" OrElse start > s.Length Then Return 0L
        Return CLng(s.IndexOf(find, start - 1, StringComparison.OrdinalIgnoreCase) + 1)
    End Function
End Class

<SqliteFunction(Name:="tsql_substring", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class TsqlSubstring : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) OrElse IsNull(a(2)) Then Return Nothing
        Dim s = Text(a(0))
        Dim st = Convert.ToInt64(a(1)), en = st + Convert.ToInt64(a(2))
        If Convert.ToInt64(a(2)) < 0 Then Throw New SqlServerException("Invalid length parameter passed to the substring function.")
        st = Math.Max(st, 1) : en = Math.Min(en, s.Length + 1)
        Return If(en <= st, "", s.Substring(CInt(st - 1), CInt(en - st)))
    End Function
End Class

<SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlLeft : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) Then Return Nothing
        Dim s = Text(a(0))
        Return s.Substring(0, CInt(Math.Max(0, Math.Min(Convert.ToInt64(a(1)), s.Length))))
    End Function
End Class

<SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlRight : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) Then Return Nothing
        Dim s = Text(a(0))
        Dim n = CInt(Math.Max(0, Math.Min(Convert.ToInt64(a(1)), s.Length)))
        Return s.Substring(s.Length - n)
    End Function
End Class

<SqliteFunction(Name:="tsql_replace", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class TsqlReplace : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) OrElse IsNull(a(2)) Then Return Nothing
        Dim find = Text(a(1))
        If find = "" Then Return Text(a(0))
        Return Regex.Replace(Text(a(0)), Regex.Escape(find), Text(a(2)).Replace("$", "$$"), RegexOptions.IgnoreCase)
    End Function
End Class

<SqliteFunction(Name:="tsql_isnumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlIsNumeric : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Dim d As Double
        If IsNull(a(0)) Then Return 0L
        Return If(IsNum(a(0)) OrElse Double.TryParse(Text(a(0)), NumberStyles.Any, CultureInfo.InvariantCulture, d), 1L, 0L)
    End Function
End Class

<SqliteFunction(Name:="tsql_replicate", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlReplicate : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) Then Return Nothing
        Return String.Concat(Enumerable.Repeat(Text(a(0)), CInt(Math.Max(0, Convert.ToInt64(a(1))))))
    End Function
End Class

<SqliteFunction(Name:="tsql_space", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlSpace : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) Then Return Nothing
        Return New String(" "c, CInt(Math.Max(0, Convert.ToInt64(a(0)))))
    End Function
End Class

<SqliteFunction(Name:="tsql_reverse", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlReverse : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) Then Return Nothing
        Return New String(Text(a(0)).Reverse().ToArray())
    End Function
End Class

<SqliteFunction(Name:="tsql_concat", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlConcat : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Return String.Concat(a.Select(Function(x) If(Text(x), "")))
    End Function
End Class

<SqliteFunction(Name:="tsql_str", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlStr : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) Then Return Nothing
        Dim len = If(a.Length > 1, Convert.ToInt32(a(1)), 10), dec = If(a.Length > 2, Convert.ToInt32(a(2)), 0)
        Dim s = Math.Round(Convert.ToDouble(a(0), CultureInfo.InvariantCulture), dec, MidpointRounding.AwayFromZero).ToString("F" & dec, CultureInfo.InvariantCulture)
        Return If(s.Length > len, New String("*"c, len), s.PadLeft(len))
    End Function
End Class

<SqliteFunction(Name:="tsql_floor", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlFloor : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) Then Return Nothing
        If TypeOf a(0) Is Long Then Return a(0)
        Return Math.Floor(Convert.ToDouble(a(0), CultureInfo.InvariantCulture))
    End Function
End Class

<SqliteFunction(Name:="tsql_ceiling", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlCeiling : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) Then Return Nothing
        If TypeOf a(0) Is Long Then Return a(0)
        Return Math.Ceiling(Convert.ToDouble(a(0), CultureInfo.InvariantCulture))
    End Function
End Class

<SqliteFunction(Name:="tsql_power", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlPower : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) Then Return Nothing
        Dim r = Math.Pow(Convert.ToDouble(a(0), CultureInfo.InvariantCulture), Convert.ToDouble(a(1), CultureInfo.InvariantCulture))
        Return If(TypeOf a(0) Is Long, CObj(CLng(Math.Truncate(r))), r)
    End Function
End Class

<SqliteFunction(Name:="tsql_cast", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlCast : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Return ConvertTo(a(0), Text(a(1)), If(a.Length > 2, a(2), Nothing))
    End Function
End Class

<SqliteFunction(Name:="tsql_datepart", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlDatePart : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Dim d As DateTime
        If Not ParseDate(a(1), d) Then Return Nothing
        Return DatePart(Text(a(0)), d)
    End Function
End Class

<SqliteFunction(Name:="tsql_datename", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlDateName : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Dim d As DateTime
        If Not ParseDate(a(1), d) Then Return Nothing
        Select Case Text(a(0))
            Case "month", "mm", "m" : Return d.ToString("MMMM", CultureInfo.InvariantCulture)
            Case "weekday", "dw" : Return d.ToString("dddd", CultureInfo.InvariantCulture)
        End Select
        Return DatePart(Text(a(0)), d).ToString(CultureInfo.InvariantCulture)
    End Function
End Class

<SqliteFunction(Name:="tsql_datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class TsqlDateDiff : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Dim x, y As DateTime
        If Not ParseDate(a(1), x) OrElse Not ParseDate(a(2), y) Then Return Nothing
        Return DateDiff(Text(a(0)), x, y)
    End Function
End Class

<SqliteFunction(Name:="tsql_dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class TsqlDateAdd : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        Dim d As DateTime
        If IsNull(a(1)) OrElse Not ParseDate(a(2), d) Then Return Nothing
        Return FormatDate(DateAdd(Text(a(0)), Convert.ToDouble(a(1), CultureInfo.InvariantCulture), d))
    End Function
End Class

<SqliteFunction(Name:="tsql_object_id", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlObjectId : Inherits TsqlFunction
    Friend Overrides Function Run(a() As Object) As Object
        If IsNull(a(0)) Then Return Nothing
        Dim toks = Lex(Text(a(0)))
        Dim name = toks(toks.Count - 1).Text
        Dim s = Session.Current
        If s.GetObject(name) IsNot Nothing Then Return CLng(Math.Abs(name.ToLowerInvariant().GetHashCode()) Mod 1000000000 + 1)
        Using cmd = s.Conn.CreateCommand()
            cmd.CommandText = "SELECT rowid FROM sqlite_master WHERE type IN ('table','view') AND name = @n COLLATE NOCASE"
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            Return cmd.ExecuteScalar()
        End Using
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
