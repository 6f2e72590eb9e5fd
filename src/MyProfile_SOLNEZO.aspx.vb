Imports iControls ' declarations for adding controls to the page.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iContact.iContact
Imports IGWebAppSecure.Main
Imports IGWebAppSecure.components

Partial Public Class MyProfile_SOLNEZO
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Id of the person whose profile is shown. Page_Load sets it again on every request, postbacks
    ''' included, from either the PID query value or the current login, so the click and upload
    ''' handlers can rely on it.
    ''' </summary>
    Private PersonID As Integer
    ''' <summary>
    ''' Personal role whose address and contact fields are loaded and saved. NZInt turns a missing
    ''' role into 0, and qafImgPhoto_OnInfoIDChange treats 0 as no role.
    ''' </summary>
    Private pRoleID As Integer
    ''' <summary>
    ''' Login of the current user, or 0 when GetCurrentLoginID gives nothing.
    ''' </summary>
    Private LoginID As Integer

    ''' <summary>
    ''' The ids are worked out before the IsPostBack test because the fields are not kept between
    ''' requests. The controls are filled only on the first request, so values typed in edit mode
    ''' are not overwritten on postback.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoginID = NZInt(GetCurrentLoginID(), 0)

        '--> Get Person ID and Personal Role ID
        If Not String.IsNullOrEmpty(Request.QueryString("PID")) Then
            PersonID = Integer.Parse(Request.QueryString("PID"))
            pRoleID = NZInt(GetPersonalRoleID(Integer.Parse(Request.QueryString("PID")), Nothing), 0)
            ' A PID in the query string means another person's record. Viewing it needs Edit
            ' permission on that person, otherwise CloseMe is given the message.
            If Not HavePersonPermission(PersonID, iContact.iContact.Permission.Edit) Then CloseMe("You do not have permission to view this record.")
        Else
            ' With no PID the page shows the caller's own profile: the first PersonID that
            ' vwCtcPRoles holds for the login, or 0 when there is none.
            PersonID = NZInt(ExecSQLScalar("SELECT TOP 1 PersonID FROM vwCtcPRoles WHERE LoginID=" & LoginID, 240, False, ""), 0)
            pRoleID = NZInt(GetPersonalRoleID(PersonID, Nothing), 0)
        End If

        If Not Page.IsPostBack Then
            ' The title list is filled before LoadParticulars so that the saved salutation can be
            ' selected in it. editForm with no argument then puts every field in read-only mode.
            PG_TryPopulateList(rblTitle)
            LoadParticulars(PersonID)
            editForm()
            LoadRoles(PersonID, pRoleID)

            '-- Populate group information
            Dim sSQL As String = "SELECT Description FROM tblCtcLookup WHERE LookupCat='UseOldGroups'"

            ' The Description of the UseOldGroups lookup row chooses which group grid is shown. A
            ' missing or non-boolean value falls back to False, which shows gvGroups.
            Dim sOld As String = NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
            Dim useOldGroups As Boolean = NZBool(sOld, False)
            dgNormalGroups.Visible = useOldGroups
            gvGroups.Visible = Not useOldGroups

            ' Both grids are bound whichever one is visible.
            loadGroups(PersonID)
            loadNormalGroups(PersonID)

            'Load country's name
            ddlCountry.ConnectionString = ConnStr
            ddlCountry.Populate(True, "-- Select --", "")
        End If
    End Sub

    '=======================
    ' Click events
    '=======================
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        ' Edit mode shows Save and Cancel, hides spEditInfo through an inline style, and unlocks
        ' the fields.
        btnSave.Visible = True
        btnCancel.Visible = True
        spEditInfo.Attributes("style") = "display:none;"
        editForm(True)
    End Sub

    ''' <summary>
    ''' Plain text fields are passed to GetPersonDetails2 as the text box properties themselves.
    ''' Values that need a list selection (title, sex, birthday day and month) come back in locals
    ''' and are applied with AssignDDL afterwards.
    ''' </summary>
    Private Sub LoadParticulars(iPersonID As Integer)
        Dim sSex, sBirthdayDD, sBirthdayMM As String
        sSex = String.Empty
        sBirthdayDD = String.Empty
        sBirthdayMM = String.Empty
        Dim sLoginID = String.Empty
        Dim sEmail2 = String.Empty
        Dim sFax = String.Empty
        Dim sTel2 = String.Empty
        Dim sTel1 = String.Empty

        '--> List's UI
        qafImgPhoto.InfoID = GetPersonInfoID(iPersonID, Nothing)
        Dim sSalutation As String = ""

        GetPersonDetails2(iPersonID, sSalutation, txtFirstName.Text, txtMiddleName.Text, txtLastName.Text, _
            txtSuffix.Text, txtDisplayName.Text, sSex, sBirthdayDD, sBirthdayMM, txtBirthdayYY.Text, Nothing, _
            sLoginID, sEmail2, sTel1, sTel2, sFax, txtOtherName.Text, Nothing, Nothing, lblError.Text)

        '-- Personal particulars
        Me.ViewState("LID") = NZInt(sLoginID, 0)
        ' The label is filled from the text box, HTML-encoded, so a display name containing markup
        ' is shown as plain text.
        lblDisplayName.Text = Server.HtmlEncode(txtDisplayName.Text)

        AssignDDL(sSalutation, rblTitle, False, "", 0, True)
        AssignDDL(sSex, rblSex, False, "", 0, True)
        AssignDDL(sBirthdayDD, ddlBirthdayDD, False, "", 0, True)
        AssignDDL(sBirthdayMM, ddlBirthdayMM, False, "", 0, True)

        ' In read-only mode editForm shows txtDay and txtMonth instead of the dropdowns, so they
        ' copy the text of the items AssignDDL just selected.
        txtDay.Text = NZStr(ddlBirthdayDD.SelectedItem.Text, "")
        txtMonth.Text = NZStr(ddlBirthdayMM.SelectedItem.Text, "")

        ' The no-photo image is the default; it is replaced only when a stored photo file is found
        ' below.
        qafImgPhoto.ImageUrl = Session("SkinPath") & "/images/iContact/NoPhoto.gif"

        If qafImgPhoto.InfoID > 0 Then
            ' A file named "Photo" with one of the listed image extensions is searched for in the
            ' person's info record. A positive file id means it exists, and the thumbnail URL is
            ' built from that id.
            qafImgPhoto.AttachmentReplacesFileID = iKnowledgeBase.KBAPI.SearchForFileInNugget(qafImgPhoto.InfoID, "Photo", "gif,jpg,jpeg,png,bmp", ",", "")
            If qafImgPhoto.AttachmentReplacesFileID > 0 Then
                qafImgPhoto.Text = "Click to replace the photo"
                qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
            End If
        End If
    End Sub

    ''' <summary>
    ''' GetRoleDetails2 fills the address and contact boxes straight from the role. The country
    ''' comes back in a local so it can be shown both in the dropdown (edit mode) and in txtCountry
    ''' (read mode).
    ''' </summary>
    Private Sub LoadRoles(iPersonID As Integer, Optional iRoleID As Integer = -1)
        Dim sCountry = ""
        Dim sAddrP4 = ""
        Dim sAddrP3 = ""
        Dim sAddrP2 = ""
        Dim sAddrP1 = ""
        Dim sLoginID = ""
        '--> Address details
        GetRoleDetails2(iRoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                   Nothing, Nothing, Nothing, Nothing, Nothing, sLoginID, _
                   Nothing, Nothing, Nothing, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, _
                   Nothing, txtCity.Text, txtState.Text, sCountry, txtPostalCode.Text, _
                   txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, _
                   Nothing, Nothing, _
                   sAddrP1, sAddrP2, sAddrP3, sAddrP4, _
                   Nothing, Nothing)
        ' This overwrites the ViewState("LID") value that LoadParticulars stored, so the role's
        ' login id is the one left in ViewState.
        Me.ViewState("LID") = NZInt(sLoginID, 0)

        '-- Address details
        AssignDDL(sCountry, ddlCountry, True, "", 0, True)
        txtCountry.Text = NZStr(sCountry, "")

        'Telephone No.
        If Me.ViewState("Tel") <> "" Then
            ' The ViewState("Tel") number goes into the first empty box in the order Tel1, Tel2,
            ' Mobile, Fax. For example, with Tel1 filled and Tel2 empty it lands in Tel2. When all
            ' four are filled it is not placed anywhere.
            If txtTel1.Text = "" Then
                txtTel1.Text = Me.ViewState("Tel")
            ElseIf txtTel2.Text = "" Then
                txtTel2.Text = Me.ViewState("Tel")
            ElseIf txtMobile.Text = "" Then
                txtMobile.Text = Me.ViewState("Tel")
            ElseIf txtFax.Text = "" Then
                txtFax.Text = Me.ViewState("Tel")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancel reloads everything from the database, so unsaved edits are discarded. It rebinds
    ''' gvGroups but not dgNormalGroups.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        btnSave.Visible = False
        btnCancel.Visible = False
        spEditInfo.Attributes("style") = "display:block;"
        LoadParticulars(PersonID)
        editForm()
        LoadRoles(PersonID, pRoleID)
        loadGroups(PersonID)

        ddlCountry.ConnectionString = ConnStr
        ddlCountry.Populate(True, "-- Select --", "")
    End Sub

    ''' <summary>
    ''' One flag drives the whole form, and the default False gives the read-only view. Each
    ''' dropdown has a text box twin (day, month, country); the pair swaps visibility so read mode
    ''' shows plain text.
    ''' </summary>
    Private Sub editForm(Optional Edit As Boolean = False)
        rblTitle.Enabled = Edit
        txtFirstName.ReadOnly = Not (Edit)
        txtMiddleName.ReadOnly = Not (Edit)
        txtLastName.ReadOnly = Not (Edit)
        txtSuffix.ReadOnly = Not (Edit)
        txtDisplayName.ReadOnly = Not (Edit)
        ' Other name is editable only when the logged-in person (GetCurrentPersonID, not the
        ' viewed PersonID) belongs to the security group with id 3.
        Dim sSQL As String = "SELECT COUNT(*) FROM tblCtcPersons P INNER JOIN tblSecGroupPersons SGP ON P.LoginID = SGP.LoginID " &
            "INNER JOIN tblSecGroups SG ON SGP.SecGroupID = SG.SecGroupID WHERE SG.SecGroupID = 3 AND PersonID = " & GetCurrentPersonID()
        If (ExecSQLScalar(sSQL, 240, False, "") > 0) Then
            txtOtherName.ReadOnly = Not (Edit)
        Else
            ' Without that membership the field stays read-only even in edit mode.
            txtOtherName.ReadOnly = True
        End If

        rblSex.Enabled = Edit
        ddlBirthdayDD.Enabled = Edit
        txtDay.Visible = Not (Edit)
        ddlBirthdayDD.Visible = Edit
        ddlBirthdayMM.Enabled = Edit
        txtMonth.Visible = Not (Edit)
        ddlBirthdayMM.Visible = Edit
        txtBirthdayYY.ReadOnly = Not (Edit)
        txtAddrP1.ReadOnly = Not (Edit)
        txtAddrP2.ReadOnly = Not (Edit)
        txtAddrP3.ReadOnly = Not (Edit)
        txtAddrP4.ReadOnly = Not (Edit)
        txtCity.ReadOnly = Not (Edit)
        txtState.ReadOnly = Not (Edit)
        ddlCountry.Enabled = Edit
        txtCountry.Visible = Not (Edit)
        ddlCountry.Visible = Edit
        txtPostalCode.ReadOnly = Not (Edit)
        txtTel1.ReadOnly = Not (Edit)
        txtTel2.ReadOnly = Not (Edit)
        txtFax.ReadOnly = Not (Edit)
        txtMobile.ReadOnly = Not (Edit)
        txtEmail1.ReadOnly = Not (Edit)
        txtEmail2.ReadOnly = Not (Edit)
    End Sub

    Private Function PartOk() As Boolean
        ' lblError is cleared first, and each check returns at its first failure, so at most one
        ' message is shown.
        lblError.Text = ""
        '-- Check for Title
        If rblTitle.SelectedIndex < 0 Then
            lblError.Text &= "Please select a title <br>"
            Return False
        End If

        '-- Check for Birthdate
        If Not IsNumeric(txtBirthdayYY.Text) And txtBirthdayYY.Text <> "" And txtBirthdayYY.Text <> "Year" Then
            lblError.Text &= "Invalid birthday year.<br>"
            Return False
        End If

        If IsNumeric(txtBirthdayYY.Text) Then
            ' Only years after the current one fail; the current year itself passes. The message
            ' names the display name, or "Last First" when the display name is empty.
            If (NZInt(txtBirthdayYY.Text, 0) > Year(Now)) Then
                lblError.Text &= "WOW! You actually can predict that " & IIf(txtDisplayName.Text = "", Trim(txtLastName.Text & " " & txtFirstName.Text), txtDisplayName.Text) & " is born in Year " & txtBirthdayYY.Text & ".<br>"
                Return False
            End If
        End If

        Return True
    End Function


    Private Sub DoUpdatePart()
        ' The fallback name is "Last First Middle", with a part and its space left out when it is
        ' empty. For example, "Smith", "John" and "" give "Smith John". It is saved only when
        ' txtDisplayName is empty.
        Dim sDisplayName = NZStr(txtLastName.Text & IIf(Len(txtFirstName.Text) > 0, " " & txtFirstName.Text, "") & IIf(Len(txtMiddleName.Text) > 0, " " & txtMiddleName.Text, ""), "")
        Dim sDisplayAbbrName As String = NZStr(IIf(Len(txtDisplayName.Text) > 0, txtDisplayName.Text, sDisplayName), "")
        Dim iRet As Integer
        iRet = iContact.iContact.UpdatePersonContact(PersonID, NZStr(rblTitle.SelectedValue, ""), _
            Trim(txtFirstName.Text), Trim(txtMiddleName.Text), Trim(txtLastName.Text), Trim(txtSuffix.Text), Trim(sDisplayAbbrName), rblSex.SelectedValue, _
            ddlBirthdayDD.SelectedValue, ddlBirthdayMM.SelectedValue, Trim(txtBirthdayYY.Text), Nothing, Nothing, Nothing, Trim(txtOtherName.Text), Nothing, Nothing, lblError.Text)

        ' The role address is saved only if the person update returned a positive value. Both
        ' updates are given lblError.Text as their last argument.
        If iRet > 0 Then

            iRet = iContact.iContact.UpdateRoleContact3(pRoleID, "", "", "", Trim(txtAddrP1.Text), Trim(txtAddrP2.Text), Trim(txtAddrP3.Text), Trim(txtAddrP4.Text), Nothing, Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), Nothing, Nothing, Nothing, lblError.Text)

            If (iRet > 0) Then
                ' After success the alert is registered, the particulars are reloaded and the form
                ' returns to read mode. If either update does not return a positive value, the
                ' form stays in edit mode with the entered values.
                ClientScript.RegisterClientScriptBlock(Me.GetType, "Succ", "<script>alert('Record updated successfully.');</script>")
                LoadParticulars(PersonID)
                btnSave.Visible = False
                btnCancel.Visible = False
                spEditInfo.Attributes("style") = "display:block;"
                editForm()
            End If

        End If
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' The PartOk checks run before Page.IsValid, so a title or year message appears even when
        ' the page validators would also fail.
        If Not PartOk() Then Exit Sub
        If Not Page.IsValid Then Exit Sub
        DoUpdatePart()
    End Sub

    Private Sub qafImgPhoto_OnFileUploaded(sender As Object, e As EventArgs) Handles qafImgPhoto.OnFileUploaded
        ' A newly saved photo becomes the file that the next upload replaces, and its thumbnail is
        ' shown at once.
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub

    Private Sub qafImgPhoto_OnInfoIDChange(sender As Object, e As EventArgs) Handles qafImgPhoto.OnInfoIDChange
        ' With no personal role yet, a role id is derived from GetNextNo over MIN(RoleID) of the
        ' person's roles that have no Organisation, less one, and is kept in ViewState("PRoleID").
        If pRoleID = 0 Then
            pRoleID = GetNextNo("MIN(RoleID)", "tblCtcRoles", "WHERE PersonID = " & PersonID & " AND Organisation IS NULL", 240) - 1
            Me.ViewState("PRoleID") = pRoleID
        End If
        ' Every argument except the info id is Nothing, so this call is made only to link the
        ' photo's info record to the role.
        UpdatePersonRoleContact2(pRoleID, Nothing, Nothing, Nothing, Nothing, _
                       Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                       Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                       Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                       Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, qafImgPhoto.InfoID, lblError.Text)
        ' Same thumbnail refresh as qafImgPhoto_OnFileUploaded, for when the info record itself
        ' changed.
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub

    Private Sub loadGroups(ByVal PersonID As Integer)
        ' The table function gives the role names for the person, and DISTINCT lists each name
        ' once. When there are no rows DataBind is skipped and the grid is left unbound.
        Dim sSQL As String = "SELECT DISTINCT RoleName FROM [dbo].[tfCtc_GetMyProfileGroups] (" & PersonID & ")"
        Dim dt As New DataTable
        If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            gvGroups.DataSource = dt
            gvGroups.DataBind()
        End If
    End Sub

    Private Sub loadNormalGroups(ByVal PersonID As Integer)
        ' These are the tag names of the person's roles in alphabetical order. PersonID is quoted
        ' as a string through SQLQuotes.
        Dim sSQL As String = _
            "SELECT tblCtcRoleTags.TagName " & _
            "FROM tblCtcRoleTags INNER JOIN vwCtcPRoles ON tblCtcRoleTags.RoleID = vwCtcPRoles.RoleID " & _
            "WHERE PersonID=" & SQLQuotes(PersonID, DBType.DBStringN) & " ORDER BY TagName"
        Dim dt As New DataTable
        If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            dgNormalGroups.DataSource = dt
            dgNormalGroups.DataBind()
        End If
    End Sub


    Private Sub gvGroups_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvGroups.RowCreated
        ' RowCreated runs for each row before its RowDataBound, so the nested grid's handler is
        ' attached before gvGroups_RowDataBound binds that grid.
        If e.Row.RowType = DataControlRowType.Separator Or e.Row.RowType = DataControlRowType.DataRow Or e.Row.RowType = DataControlRowType.DataRow Then
            Dim dgGroups As GridView = CType(e.Row.FindControl("dgGroups"), GridView)
            AddHandler dgGroups.RowDataBound, AddressOf dgGroups_RowDataBound
        End If
    End Sub


    Private Sub gvGroups_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvGroups.RowDataBound
        ' Each role row fills its own nested grid with that person's groups for that role, ordered
        ' by the group type template's DispOrder.
        If e.Row.RowType = DataControlRowType.Separator Or e.Row.RowType = DataControlRowType.DataRow Then
            Dim dgGroups As GridView = CType(e.Row.FindControl("dgGroups"), GridView)

            Dim oRole As String = NZStr(e.Row.DataItem("RoleName"), "")
            Dim bShowRole As Boolean = ShowRole(oRole)
            ' Roles listed under HideRole get a hidden nested grid, but its data is still queried
            ' and bound.
            dgGroups.Visible = bShowRole
            dgGroups.Attributes.Add("style", "margin-bottom:10px;")
            If Len(oRole) > 0 Then
                Dim roleGroupsSQL As String = _
                    "SELECT tblCtcGroups.GroupID,RoleName,  tblCtcGroups.GroupType +': '+tblCtcGroups.GroupName as Groups, " & _
                    " tblCtcGroups.GroupCode, tblCtcGroups.GroupType, tblCtcGroupRoles.RoleName " & _
                    " FROM tblCtcRoleTags INNER JOIN tblCtcGroupRoles ON tblCtcRoleTags.TagName = tblCtcGroupRoles.TagName " & _
                    " INNER JOIN tblCtcGroups ON tblCtcGroupRoles.GroupID = tblCtcGroups.GroupID " & _
                    " INNER JOIN tblCtcGroupTypeTemplate ON tblCtcGroups.GroupType = tblCtcGroupTypeTemplate.GroupType " & _
                    " INNER JOIN vwCtcPRoles ON vwCtcPRoles.RoleID = tblCtcRoleTags.RoleID " & _
                    " WHERE PersonID=" & SQLQuotes(PersonID, DBType.DBStringN) & " AND RoleName=" & SQLQuotes(NZStr(oRole, ""), DBType.DBStringN) & _
                    " ORDER BY tblCtcGroupTypeTemplate.DispOrder, tblCtcGroupTypeTemplate.GroupType "
                Dim dtGroups As New DataTable
                If ExecSQLDR(roleGroupsSQL, dtGroups, 240, False, "") > 0 Then
                    ' The header is set only when groups were found. For the role "Member" it
                    ' reads "You are a Member of the following group(s):", while "Admin" starts
                    ' with a vowel and gives "You are Admin of ..." with no article.
                    dgGroups.Columns(0).HeaderText = NZStr("You are " & IIf(TakesArticleA(oRole), "a ", "") & oRole & " of the following group(s):", "")
                    dgGroups.DataSource = dtGroups
                    dgGroups.DataBind()
                End If

            End If
        End If
    End Sub


    Private Sub dgGroups_RowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim bAttenFormControl As Boolean
        Select Case e.Row.RowType
            Case DataControlRowType.Separator, DataControlRowType.DataRow
                Dim rlbtnGroup As IGWebAppSecure.RedirectLinkButton = CType(e.Row.FindControl("rlbtnGroup"), IGWebAppSecure.RedirectLinkButton)
                Dim rlbtnAttendance As IGWebAppSecure.RedirectLinkButton = CType(e.Row.FindControl("rlbtnAttendance"), IGWebAppSecure.RedirectLinkButton)
                Dim dgGroups As GridView = CType(e.Row.FindControl("dgGroups"), GridView)
                Dim sGroupName As String = NZStr(e.Row.DataItem("Groups"), "")
                ' The link text is the "Type: Name" value, then the sub-group count in brackets
                ' when there is one, then the leader label from isGroupLeader. An example is
                ' "Cell: North (2 sub-groups)" plus any leader suffix.
                rlbtnGroup.Text = sGroupName & IIf(Len(NZStr(getSubGroup(NZInt(e.Row.DataItem("GroupID"), 0)), "")) > 0, " (" & getSubGroup(NZInt(e.Row.DataItem("GroupID"), 0)) & ")", "") & isGroupLeader(NZStr(e.Row.DataItem("GroupType"), ""), NZStr(e.Row.DataItem("RoleName"), ""))
                ' The URLs set in the markup get the GroupID appended, and the attendance link
                ' also gets "&bFlag=New".
                rlbtnGroup.URL &= NZInt(e.Row.DataItem("GroupID"), 0)

                rlbtnAttendance.URL &= NZInt(e.Row.DataItem("GroupID"), 0) & "&bFlag=New"
                Dim AttenQuerySQL As String = "SELECT [dbo].[fnAtt_AttendanceFormVisible](" & SQLQuotes(NZStr(e.Row.DataItem("RoleName"), ""), DBType.DBStringN) & "," & SQLQuotes(NZStr(e.Row.DataItem("GroupType"), ""), DBType.DBStringN) & ")"
                ' fnAtt_AttendanceFormVisible decides per role and group type. A null or
                ' non-boolean result counts as False and hides the attendance link.
                bAttenFormControl = NZBool(ExecSQLScalar(AttenQuerySQL, 240, False, ""), False)

                If Not (bAttenFormControl) Then
                    rlbtnAttendance.Visible = False
                Else
                    rlbtnAttendance.Visible = True
                End If

                ' Roles listed under isGroupMember get a group link that is disabled and does not
                ' redirect.
                If isGroupMember(NZStr(e.Row.DataItem("RoleName"), "")) Then
                    rlbtnGroup.Redirect = False
                    rlbtnGroup.Enabled = False
                End If
        End Select
    End Sub


    ''' <summary>
    ''' The lookup count for the role is turned into a Boolean by NZBool, with False when the scalar
    ''' is empty.
    ''' </summary>
    Function isGroupMember(ByVal Group As String) As Boolean
        Dim SQL As String = "SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='isGroupMember' AND LookupKey=" & SQLQuotes(Group, DBType.DBStringN)
        Return NZBool(ExecSQLScalar(SQL, 240, False, ""), False)
    End Function

    ''' <summary>
    ''' Two lookups are used. 'islGroupLeader' matches group type with role name; on a match, the
    ''' 'iscGroupLeader' description for that group type is returned as " (text)". Otherwise the
    ''' result is "", so callers can append it directly.
    ''' </summary>
    Function isGroupLeader(ByVal GroupType As String, ByVal RoleName As String) As String
        Dim SQL As String = "SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='islGroupLeader' AND LookupKey=" & SQLQuotes(GroupType, DBType.DBStringN) & " AND Description=" & SQLQuotes(RoleName, DBType.DBStringN)
        If NZInt(ExecSQLScalar(SQL, 240, False, ""), 0) > 0 Then
            SQL = "SELECT Description FROM tblCtcLookup WHERE LookupCat='iscGroupLeader' AND LookupKey=" & SQLQuotes(GroupType, DBType.DBStringN)
            Return " (" & NZStr(ExecSQLScalar(SQL, 240, False, ""), "") & ")"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Counts the direct children of the group only: 0 gives "", 1 gives "1 sub-group" and 3 gives
    ''' "3 sub-groups".
    ''' </summary>
    Function getSubGroup(ByVal GroupID As Integer) As String
        Dim sSQL As String = "SELECT COUNT(ChildGroupID) FROM tblCtcGroupHierarchy WHERE ParentGroupID=" & GroupID
        Dim iCount As Integer = NZInt(ExecSQLScalar(sSQL, 240, False, ""), 0)

        If iCount > 1 Then
            Return iCount & " sub-groups"
        ElseIf iCount = 1 Then
            Return iCount & " sub-group"
        End If
        Return ""
    End Function


    ''' <summary>
    ''' False means no article is written at all, not "an". Only uppercase vowels are in VOWEL. The
    ''' callers pass non-empty roles only.
    ''' </summary>
    Private Function TakesArticleA(ByVal Input As String) As Boolean
        Const VOWEL As String = "AEIOU"
        Dim FirstLetter As String = Left(Input, 1)

        If InStr(VOWEL, FirstLetter) Then
            Return False
        End If

        Return True
    End Function

    Private Function ShowRole(ByVal RoleName As String) As Boolean
        ' A role is hidden only when a matching HideRole lookup row exists.
        Return Not (NZBool(ExecSQLScalar("SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='HideRole' AND LookupKey=" & SQLQuotes(RoleName, DBType.DBStringN), 240, False, ""), False))
    End Function

    Private Sub txtPostalCode_TextChanged(sender As Object, e As System.EventArgs) Handles txtPostalCode.TextChanged
        ' In VB a string compared with = Nothing is also true when it is empty, so an empty
        ' selection defaults to "Singapore" too.
        If ddlCountry.SelectedValue = Nothing Then
            ddlCountry.SelectedValue = "Singapore"
        End If
        Call GetAddressFromCountryPostalCode(ddlCountry.SelectedValue, txtPostalCode.Text, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, "")
        txtAddrP2.Focus()
    End Sub
End Class
