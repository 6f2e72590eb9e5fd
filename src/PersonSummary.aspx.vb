' Builds a summary page for one person, chosen by the PID query string value. Every request first
' checks that the user has read, assigned read-only or update permission for that person. If none
' applies, a client script shows an alert and closes the window. Only on the first request does
' InitPage populate list controls and LoadData fill the public tables, set the photo and bind the
' page. Errors raised in Page_Load, InitPage or LoadData are logged with urgent severity instead
' of being shown.
Imports iContact.iContact
Imports Telerik.Web.UI
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PersonSummary
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set from the PID query string on every request, including postbacks, and used both for the
    ''' permission check and in every query.
    ''' </summary>
    Public PersonID As Int32
    Public TblPerson As DataTable
    ''' <summary>
    ''' Roles whose Organisation is null or empty; OrgRole holds the rest, so each role row of the
    ''' person lands in exactly one of the two tables.
    ''' </summary>
    Public PRole As DataTable
    Public OrgRole As DataTable
    ''' <summary>
    ''' A single row with five columns, one for each role category passed to
    ''' fnCtc_GetPersonRoleData.
    ''' </summary>
    Public RoleData As DataTable
    Public MemDetails As DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error GoTo ErrHandler

        '' Get the PID from the querystring
        PersonID = NZInt(Request.QueryString("PID"), 0)

        '' First, check that we have atleast  read permission for this person/org
        If Not (HavePersonPermission(PersonID, iContact.iContact.Permission.Read) Or _
            HavePersonPermission(PersonID, iContact.iContact.Permission.ReadOnlyAssigned) Or _
            HavePersonPermission(PersonID, iContact.iContact.Permission.Update)) Then

            ' Any one of the three permissions is enough. Exit Sub stops here, so no data is
            ' loaded for a user without permission.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
            Exit Sub
        End If

        ' On postbacks both calls are skipped, so the tables stay empty on those requests.
        If Not Page.IsPostBack Then
            InitPage()
            LoadData()
        End If

        Exit Sub
ErrHandler:
        ModuleLog("VelsaVel.PersonDataCustom.aspx.vb Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotifyUrgent, False, False)
    End Sub

    Private Sub InitPage()

        '' first go set up all the controls with data from the database.
        PG_PopulateListItems(Controls)

    End Sub
    Private Sub LoadData()
        On Error GoTo ErrHandler

        '' Read the data from the database
        ExecSQLDR("SELECT P.*,pa.Age FROM tblCtcPersons P LEFT OUTER JOIN vwCtcPAge pa ON P.PersonID=pa.PersonID WHERE P.PersonID=" & PersonID, TblPerson, 240, False, "")
        ExecSQLDR("SELECT * FROM tblCtcMembership WHERE PersonID=" & PersonID, MemDetails, 240, False, "")
        ExecSQLDR("SELECT * FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,''))=0 AND PersonID=" & PersonID, PRole, 240, False, "")
        ExecSQLDR("SELECT * FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,''))>0 AND PersonID=" & PersonID, OrgRole, 240, False, "")
        ExecSQLDR("SELECT [dbo].[fnCtc_GetPersonRoleData] (" & PersonID & ",'Marital Status') AS MaritalSTatus, [dbo].[fnCtc_GetPersonRoleData] (" & PersonID & ",'Occupation') AS Occupation, [dbo].[fnCtc_GetPersonRoleData] (" & PersonID & ",'Congregation') AS Congregation, [dbo].[fnCtc_GetPersonRoleData] (" & PersonID & ",'Current School') AS CurrentSchool, [dbo].[fnCtc_GetPersonRoleData] (" & PersonID & ",'Educational Level') AS EducationalLevel", RoleData, 240, False, "")

        '' Set up the photo
        Dim PhotoControl As System.Web.UI.WebControls.Image = Me.Page.FindControl("Photo")
        If Not PhotoControl Is Nothing Then
            ' The placeholder is set first, so it stays whenever no info nugget or no photo file
            ' is found.
            PhotoControl.ImageUrl = Session("SkinPath") & "/images/iContact/NoPhoto.gif"

            '' Set up the photo infonugget
            Dim infoid As Int32 = GetPersonInfoID(PersonID, Nothing)
            If infoid > 0 Then
                ' Looks for a file under "Photo" with one of the comma-separated extensions; only
                ' an ID above 0 replaces the placeholder.
                Dim fileid As Int32 = iKnowledgeBase.KBAPI.SearchForFileInNugget(infoid, "Photo", "gif,jpg,jpeg,png,bmp", ",", "")
                If fileid > 0 Then
                    PhotoControl.ImageUrl = IGWebAppSecure.Main.GetReqAppPath() & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & fileid
                End If
            End If
        End If

        '' Databind the form - assigns repeaters, etc
        Page.DataBind()
        '' Then set up all the controls with data from the database.
        PG_TryAssignListItems(Controls)

        Exit Sub
ErrHandler:
        ModuleLog("VelsaVel.PersonDataCustom.aspx.vb Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotifyUrgent, False, False)
    End Sub

End Class
