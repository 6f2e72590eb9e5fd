' Stand-in for the host application's IGWebAppSecure and iContact libraries: database access used by both stand-ins
' (compiled into each; iContact.vbproj links this file). Connections come from the "VelsaVel" connection string
' through DbProviderFactories (its providerName, else "SqlServer"); every value goes in as a command parameter.
Imports System.Configuration
Imports System.Data
Imports System.Data.Common

Friend Module modDb

    Friend Function OpenConnection() As DbConnection
        Dim css As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("VelsaVel")
        If css Is Nothing Then Throw New ConfigurationErrorsException("Connection string 'VelsaVel' is missing.")
        Dim providerName As String = css.ProviderName
        If String.IsNullOrEmpty(providerName) Then providerName = "SqlServer"
        Dim conn As DbConnection = DbProviderFactories.GetFactory(providerName).CreateConnection()
        conn.ConnectionString = css.ConnectionString
        conn.Open()
        Return conn
    End Function

    ''' <summary>Makes a command; Params holds name/value pairs ("@Name", value, ...), Nothing going in as NULL.</summary>
    Friend Function MakeCommand(conn As DbConnection, sql As String, Params() As Object) As DbCommand
        Dim cmd As DbCommand = conn.CreateCommand()
        cmd.CommandText = sql
        If Params IsNot Nothing Then
            For i As Integer = 0 To Params.Length - 2 Step 2
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = CStr(Params(i))
                p.Value = If(Params(i + 1) Is Nothing, DBNull.Value, Params(i + 1))
                cmd.Parameters.Add(p)
            Next
        End If
        Return cmd
    End Function

    Friend Function Scalar(sql As String, ParamArray Params() As Object) As Object
        Using conn As DbConnection = OpenConnection()
            Using cmd As DbCommand = MakeCommand(conn, sql, Params)
                Dim v As Object = cmd.ExecuteScalar()
                If v Is DBNull.Value Then Return Nothing
                Return v
            End Using
        End Using
    End Function

    Friend Function NonQuery(sql As String, ParamArray Params() As Object) As Integer
        Using conn As DbConnection = OpenConnection()
            Using cmd As DbCommand = MakeCommand(conn, sql, Params)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>The first row of the query as column name -> value (names ignore case, NULL becomes Nothing); Nothing when no row.</summary>
    Friend Function ReadRow(sql As String, ParamArray Params() As Object) As Dictionary(Of String, Object)
        Using conn As DbConnection = OpenConnection()
            Using cmd As DbCommand = MakeCommand(conn, sql, Params)
                Using rdr As DbDataReader = cmd.ExecuteReader()
                    If Not rdr.Read() Then Return Nothing
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To rdr.FieldCount - 1
                        Dim v As Object = rdr.GetValue(i)
                        row(rdr.GetName(i)) = If(v Is DBNull.Value, Nothing, v)
                    Next
                    Return row
                End Using
            End Using
        End Using
    End Function

    ''' <summary>A column of a row read by ReadRow as text ("" for NULL); a column the row lacks leaves Target as it was.</summary>
    Friend Sub ReadInto(row As Dictionary(Of String, Object), Column As String, ByRef Target As String)
        If row Is Nothing OrElse Not row.ContainsKey(Column) Then Exit Sub
        Dim v As Object = row(Column)
        If v Is Nothing Then
            Target = ""
        ElseIf TypeOf v Is DateTime Then
            Target = CDate(v).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Else
            Target = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End If
    End Sub

    Private ReadOnly ColumnCache As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The column names of a table (ignoring case), read once from an empty SELECT.</summary>
    Friend Function TableColumns(Table As String) As HashSet(Of String)
        SyncLock ColumnCache
            Dim cols As HashSet(Of String) = Nothing
            If ColumnCache.TryGetValue(Table, cols) Then Return cols
            cols = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using conn As DbConnection = OpenConnection()
                Using cmd As DbCommand = MakeCommand(conn, "SELECT * FROM " & Table & " WHERE 1 = 0", Nothing)
                    Using rdr As DbDataReader = cmd.ExecuteReader()
                        For i As Integer = 0 To rdr.FieldCount - 1
                            cols.Add(rdr.GetName(i))
                        Next
                    End Using
                End Using
            End Using
            ColumnCache(Table) = cols
            Return cols
        End SyncLock
    End Function

    Friend Function ToInt(v As Object) As Integer
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0
        Dim d As Double
        If Double.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return CInt(Math.Truncate(d))
        Return 0
    End Function

End Module
