Imports Telerik
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iControls
Imports System.Data
Imports System.Data.SqlClient
Imports IGWebAppSecure.Main
Imports iKnowledgeBase
Imports iContact
Partial Public Class PersonSummary_Seltano
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' These fields are filled only on the first, non-postback load, so on a postback they remain
    ''' Nothing.
    ''' </summary>
    Public PersonID As Integer
    Public TblPerson As DataTable
    Public PRole As DataTable, OrgRole As DataTable, RoleData As DataTable
    Public MemDetails As DataTable

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        On Error GoTo ErrHandler
        PersonID = NZInt(Request.QueryString("PID"))
        ' Any one of the Add, Edit or View permissions is enough to see the summary, and because
        ' Or does not short-circuit, all three checks run. Without any of them, the page shows an
        ' alert, closes the top window and loads no data.
        If Not (HavePersonPermission(PersonID, iContact.iContact.Permission.Add) Or HavePersonPermission(PersonID, iContact.iContact.Permission.Edit) Or HavePersonPermission(PersonID, iContact.iContact.Permission.View)) Then
            ClientScript.RegisterClientScriptBlock(Me.GetType, "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
            Exit Sub
        End If
        If Not IsPostBack Then
            InitPage()
            LoadData()
        End If
        Exit Sub
' Any runtime error in this method jumps here, so the error is logged and the page renders without
' its data.
ErrHandler:
        ModuleLog("VelsaVel.PersonDataCustom.aspx.vb Err " & Err.Number & ": " & Err.Description, 
                  SeverityLvl.ErrorNotify)
    End Sub
    Private Sub InitPage()
        PG_PopulateListItems(Me.Controls)
    End Sub
    Private Sub LoadData()
        On Error GoTo ErrHandler
        ExecSQLDR("SELECT P.*,pa.Age FROM tblCtcPersons P LEFT OUTER JOIN vwCtcPAge pa ON P.PersonID=pa.PersonID WHERE P.PersonID=" & PersonID, TblPerson,, False)
        ExecSQLDR("SELECT * FROM tblCtcMembership WHERE PersonID=" & PersonID, MemDetails,, False)
        ' When the person has no membership record, one blank row with every column DBNull is
        ' added, so the page still has a row to bind.
        If MemDetails.Rows.Count = 0 Then
            Dim dr As DataRow
            dr = MemDetails.NewRow
            MemDetails.Rows.Add(dr)
        End If
        ' ISNULL turns a null Organisation into an empty string. As a result, PRole holds roles
        ' with no organisation and OrgRole holds roles tied to one, and each role lands in exactly
        ' one of the two.
        ExecSQLDR("SELECT * FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,''))=0 AND PersonID=" & PersonID, PRole,, False)
        ExecSQLDR("SELECT * FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,''))>0 AND PersonID=" & PersonID, OrgRole,, False)
        ' Returns a single row with five columns, each holding the fnCtc_GetPersonRoleData result
        ' for this person and the role name given.
        ExecSQLDR("SELECT [dbo].[fnCtc_GetPersonRoleData] (" & PersonID & ",'Marital Status') AS MaritalSTatus, [dbo].[fnCtc_GetPersonRoleData] (" & PersonID & ",'Occupation') AS Occupation, [dbo].[fnCtc_GetPersonRoleData] (" & PersonID & ",'Congregation') AS Congregation, [dbo].[fnCtc_GetPersonRoleData] (" & PersonID & ",'Current School') AS CurrentSchool, [dbo].[fnCtc_GetPersonRoleData] (" & PersonID & ",'Educational Level') AS EducationalLevel", RoleData,, False)

        'Load Photos into Image control
        Dim ImageControl As Image = CType(Page.FindControl("Photo"), Image)
        If (Not ImageControl Is Nothing) Then
            'Default loading of Images
            ImageControl.ImageUrl = Session("SkinPath") & "/images/iContact/NoPhoto.gif"
            Dim InfoID As Integer = GetPersonInfoID(PersonID)
            If InfoID > 0 Then
                ' Get the facial image and set it's display path for photo
                Dim PhotoFileID As Integer = SearchForFileInNugget(InfoID, "Photo", "gif,jpg,jpeg,png,bmp")
                If PhotoFileID > 0 Then
                    ImageControl.ImageUrl = GetReqAppPath() & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & PhotoFileID
                End If
            End If
        End If

        ' Binding must follow all the queries above. An error in any of them jumps past this
        ' point, leaving the page unbound.
        Page.DataBind()
        PG_TryAssignListItems(Me.Controls)
        Exit Sub
ErrHandler:
        ModuleLog("VelsaVel.PersonDataCustom.aspx.vb Err " & Err.Number & ": " & Err.Description, 
                  SeverityLvl.ErrorNotifyUrgent)
    End Sub

End Class
