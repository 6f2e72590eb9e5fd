' Stand-in for the host application's iControls.iDropDownList: a DropDownList filled from a query. Populate runs
' SQLString on ConnectionString (through DbProviderFactories, the provider being that of the web.config connection
' string with the same text, else "SqlServer"); first column = item text, second column (when there is one) = value.
Imports System.Data.Common
Imports System.Web.UI.WebControls

Public Class iDropDownList
    Inherits DropDownList

    Public Property ConnectionString As String
    Public Property SQLString As String

    ''' <summary>Replaces the items with the rows of SQLString, the blank item first when addBlank, and keeps the selected value when the new items hold it.</summary>
    Public Sub Populate(addBlank As Boolean, blankText As String, blankValue As String)
        Dim previous As String = SelectedValue
        Items.Clear()
        If addBlank Then Items.Add(New ListItem(blankText, blankValue))
        Using conn As DbConnection = OpenConnection(ConnectionString), cmd As DbCommand = MakeCommand(conn, SQLString, {}), rdr As DbDataReader = cmd.ExecuteReader()
            While rdr.Read()
                Items.Add(New ListItem(rdr(0).ToString(), rdr(rdr.FieldCount - 1).ToString()))
            End While
        End Using
        Dim found As ListItem = Items.FindByValue(previous)
        If found IsNot Nothing Then found.Selected = True
    End Sub

End Class
