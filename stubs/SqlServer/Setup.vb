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
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>Runs the .sql files in order in one transaction (all or nothing).</summary>
    Public Shared Sub RunScripts(dbFile As String, ParamArray scripts() As String)
        Using conn As New SqlServerConnection("Data Source=" & IO.Path.GetFullPath(dbFile))
            conn.Open()
            Using tx = conn.Sqlite.BeginTransaction()
                For Each script In scripts
                    Dim batches = Regex.Split(IO.File.ReadAllText(script), "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline)
                    For b = 0 To batches.Length - 1
                        If batches(b).Trim() = "" Then Continue For
                        Try
                            Using cmd = conn.CreateCommand()
                                cmd.CommandText = batches(b)
                                cmd.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            Throw New SqlServerException(IO.Path.GetFileName(script) & ", batch " & (b + 1) & ": " & ex.Message & vbLf & batches(b).Trim(), ex)
                        End Try
                    Next
                Next
                tx.Commit()
            End Using
        End Using
    End Sub

End Class
