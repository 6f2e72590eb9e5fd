' Shows and saves one person's membership row, keyed by the PID query-string value. Page_Load
' checks permission and sets Allowed. On the first request it fills the list controls and then
' loads the row into the inputs. A Save postback reaches btnSave_Click only after Page_Load has
' run again, so Allowed reflects the current request. Each routine logs its errors at urgent
' severity and swallows them, so the page still renders.
Imports System.Data.SqlClient
Imports System.Web.UI

Public Class Membership
    Inherits Page
    ''' <summary>
    ''' Holds the rows loaded for this person; it stays Nothing on postbacks because LoadData runs
    ''' only on the first request.
    ''' </summary>
    Public dt As DataTable
    Public PersonID As Integer
    ' Set once Page_Load has found the permission; a save needs it.
    Private Allowed As Boolean

    ''' <summary>
    ''' Any one of Edit, ViewDetail or View permission is enough to open the page; otherwise the
    ''' browser alerts, closes the top window, and nothing loads or saves.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        On Error GoTo ErrHandler

        PersonID = NZInt(Request.QueryString("PID"), 0)

        ' Uses Or rather than OrElse, so all three permission checks always run, even when the
        ' first one succeeds.
        If Not (iContact.iContact.HavePersonPermission(PersonID, iContact.iContact.Permission.Edit) Or _
                iContact.iContact.HavePersonPermission(PersonID, iContact.iContact.Permission.ViewDetail) Or _
                iContact.iContact.HavePersonPermission(PersonID, iContact.iContact.Permission.View)) Then
            Me.ClientScript.RegisterClientScriptBlock(Me.GetType, "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
            Exit Sub
        End If
        Allowed = True

        If Not IsPostBack Then
            InitPage()
            LoadData()
        End If

        ' Makes the page emit the client postback script with btnSave as the event target, so Save
        ' can post back.
        ClientScript.GetPostBackEventReference(btnSave, btnSave.ID)
        Exit Sub
ErrHandler:
        ModuleLog("VelsaVel.Membership.aspx.vb Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotifyUrgent)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If Allowed Then SaveData()
    End Sub

    Private Sub InitPage()
        Call PG_PopulateListItems(Controls)
    End Sub

    Private Sub LoadData()
        On Error GoTo ErrHandler

        dt = PG_GetSelectDataTable(Controls, "", "tblCtcMembership", "PersonID=" & PersonID, "") 'also sets inputs
        ' Binding and list reassignment run only when a row exists; with no row for this person,
        ' the inputs are left as populated.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Page.DataBind() 'for the update permission object
            Call PG_TryAssignListItems(Controls)
        End If
        Exit Sub
ErrHandler:
        ModuleLog("VelsaVel.Membership.aspx.vb Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotifyUrgent)
    End Sub

    Private Sub SaveData()
        Dim strSQL As String
        On Error GoTo ErrHandler

        Page.Validate()
        If Not Page.IsValid Then
            Exit Sub
        End If
        ' Builds the insert-or-update text for tblCtcMembership from the page controls, with
        ' PersonID given as key column and value; an empty result means nothing is executed and no
        ' message is shown.
        strSQL = PG_GetUpsertPartSQL(Controls, "", "tblCtcMembership", "PersonID=" & PersonID, True, "", "PersonID", CStr(PersonID))
        If Len(strSQL) > 0 Then
            ' A save counts as done only when at least one row is affected; zero rows is logged
            ' with the full SQL and reported as an error.
            If ExecSQLNonQuery(strSQL, 240, False, "") > 0 Then
                lblError.Text = "Save successful!"
                Me.ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "SaveDone", "alert('Save successful.')", True)
            Else
                ModuleLog("VelsaVel.Membership.aspx.vb Err saving SQL: " & strSQL, SeverityLvl.ErrorNotifyUrgent)
                lblError.Text = "Error saving record! Please try again and check with your administrator if this persists."
                Me.ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "SaveErr", "alert('Error on save - please try again and check with your administrator if this persists.')", True)
            End If
        End If
        Exit Sub
ErrHandler:
        ModuleLog("VelsaVel.Membership.aspx.vb Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotifyUrgent)
        lblError.Text = "Error saving record! Please try again and check with your administrator if this persists."
    End Sub

End Class
