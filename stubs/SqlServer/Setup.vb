' Stand-in for SQL Server's script runner (sqlcmd): runs T-SQL scripts, batches split on lines
' holding just GO, against a SQLite database file (created when missing).
'   mono SqlServer.exe <dbfile> <script.sql> [<script.sql> ...]
Imports System.Text.RegularExpressions

Public Class Setup

    Public Shared Function Main(args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: mono SqlServer.exe <dbfile> <script.sql>...")
            Return 2
        End If
        Try
            RunScripts(args(0), args.Skip(1).ToArray())
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(If(Environment.GetEnvironmentVariable("SQLSERVER_DEBUG") Is Nothing, ex.Message, ex.ToString()))
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Runs the scripts in order in one transaction (all or nothing). Each entry is a path of a
    ''' .sql file or, if no such file exists, T-SQL text.
    ''' </summary>
    Public Shared Sub RunScripts(dbFile As String, ParamArray scripts() As String)
        Using conn As New SqlServerConnection("Data Source=" & IO.Path.GetFullPath(dbFile))
            conn.Open()
            Using tx = conn.BeginTransaction()
                For Each script In scripts
                    Dim isFile = script.IndexOfAny({ControlChars.Lf, ControlChars.Cr}) < 0 AndAlso IO.File.Exists(script)
                    Dim text = If(isFile, IO.File.ReadAllText(script), script)
                    Dim batches = Regex.Split(text, "^[ \t]*GO[ \t]*;?[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    For b = 0 To batches.Length - 1
                        If batches(b).Trim() = "" Then Continue For
                        Try
                            Using cmd = conn.CreateCommand()
                                cmd.CommandText = batches(b)
                                cmd.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            Dim where = If(isFile, IO.Path.GetFileName(script), "script") & ", batch " & (b + 1)
                            Throw New SqlServerException(where & ": " & ex.Message & vbLf & batches(b).Trim(), ex)
                        End Try
                    Next
                Next
                tx.Commit()
            End Using
        End Using
    End Sub

End Class
