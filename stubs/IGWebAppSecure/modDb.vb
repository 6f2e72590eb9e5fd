' Stand-in for the host application's IGWebAppSecure, iContact, iControls and iKnowledgeBase libraries: the database
' access and paths these stand-ins share (compiled into each; the other three projects link this file).
' Connections come through DbProviderFactories by the providerName of the web.config connection string; every
' value goes in as a command parameter.
Imports System.Configuration
Imports System.Data.Common
Imports System.Web.Hosting

Friend Module modDb

    ''' <summary>An open connection on connStr (default: the "VelsaVel" one), with the providerName of the web.config entry holding it, else "SqlServer".</summary>
    Friend Function OpenConnection(Optional connStr As String = Nothing) As DbConnection
        If connStr Is Nothing Then connStr = ConfigurationManager.ConnectionStrings("VelsaVel").ConnectionString
        Dim provider As String = "SqlServer"
        For Each cs As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
            If cs.ConnectionString = connStr AndAlso cs.ProviderName <> "" Then provider = cs.ProviderName : Exit For
        Next
        Dim conn As DbConnection = DbProviderFactories.GetFactory(provider).CreateConnection()
        conn.ConnectionString = connStr
        conn.Open()
        Return conn
    End Function

    ''' <summary>A command on conn; Params holds name/value pairs ("@Name", value, ...), Nothing going in as NULL.</summary>
    Friend Function MakeCommand(conn As DbConnection, sql As String, Params() As Object) As DbCommand
        Dim cmd As DbCommand = conn.CreateCommand()
        cmd.CommandText = sql
        For i As Integer = 0 To Params.Length - 2 Step 2
            Dim p As DbParameter = cmd.CreateParameter()
            p.ParameterName = CStr(Params(i))
            p.Value = If(Params(i + 1), DBNull.Value)
            cmd.Parameters.Add(p)
        Next
        Return cmd
    End Function

    ''' <summary>The first column of the first row (Nothing for none or NULL).</summary>
    Friend Function Scalar(sql As String, ParamArray Params() As Object) As Object
        Using conn As DbConnection = OpenConnection(), cmd As DbCommand = MakeCommand(conn, sql, Params)
            Dim v As Object = cmd.ExecuteScalar()
            Return If(v Is DBNull.Value, Nothing, v)
        End Using
    End Function

    ''' <summary>Scalar as a whole number (0 for none or NULL).</summary>
    Friend Function ScalarInt(sql As String, ParamArray Params() As Object) As Integer
        Return CInt(If(Scalar(sql, Params), 0))
    End Function

    Friend Function NonQuery(sql As String, ParamArray Params() As Object) As Integer
        Using conn As DbConnection = OpenConnection(), cmd As DbCommand = MakeCommand(conn, sql, Params)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The first row as column name (ignoring case) -> text ("" for NULL); Nothing when there is no row.</summary>
    Friend Function ReadRow(sql As String, ParamArray Params() As Object) As Dictionary(Of String, String)
        Using conn As DbConnection = OpenConnection(), cmd As DbCommand = MakeCommand(conn, sql, Params), rdr As DbDataReader = cmd.ExecuteReader()
            If Not rdr.Read() Then Return Nothing
            Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To rdr.FieldCount - 1
                row(rdr.GetName(i)) = Convert.ToString(rdr.GetValue(i), Globalization.CultureInfo.InvariantCulture)
            Next
            Return row
        End Using
    End Function

    ''' <summary>A "~/" path on disk: through the ASP.NET host when running in it, else under the AppDomain's base folder.</summary>
    Friend Function ResolvePath(p As String) As String
        Return If(HostingEnvironment.MapPath(p), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p.TrimStart("~"c, "/"c)))
    End Function

End Module
