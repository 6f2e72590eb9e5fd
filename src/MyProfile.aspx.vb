Imports iKnowledgeBase
Imports iContact.iContact
Imports IGWebAppSecure
Imports System.Web.UI.WebControls

''' <summary>
''' Page that shows one person's particulars, personal-role contact details, photo and group
''' memberships. The form is read-only until Edit is clicked, and Save validates before writing the
''' person record and then the role record.
''' </summary>
Public Class MyProfile
	Inherits System.Web.UI.Page

	''' <summary>
	''' Person being shown, set again on every request in Page_Load from the PID query string or
	''' from the current login. It is not kept in ViewState, so the Save and Cancel postbacks depend
	''' on the same query string still being present.
	''' </summary>
	Dim PersonID As Integer
	''' <summary>
	''' Personal role holding the address and phone fields. It is read through GetPersonalRoleID,
	''' and if it is 0 the photo handler derives one.
	''' </summary>
	Dim pRoleID As Integer
	Dim LoginID As Integer
	''' <summary>
	''' The IDs are worked out before the IsPostBack check because every postback handler below uses
	''' them. Control values are filled only on the first request, so text the user has edited is
	''' not overwritten on postback.
	''' </summary>
	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
		LoginID = NZInt(main.GetCurrentLoginID)
		If Not String.IsNullOrEmpty(Request.QueryString("PID")) Then
			' A PID that is not a number makes Integer.Parse throw before any permission check
			' runs.
			PersonID = Integer.Parse(Request.QueryString("PID"))
			pRoleID = NZInt(GetPersonalRoleID(Integer.Parse(Request.QueryString("PID"))))
			' Opening someone else's profile needs Edit permission on that person, not just view
			' permission.
			If Not HavePersonPermission(PersonID, iContact.iContact.Permission.Edit) Then CloseMe("You do not have permission to view this record.")
		Else
			' Without PID, the first person row linked to the current login is used.
			PersonID = NZInt(modData.ExecSQLScalar("SELECT TOP 1 PersonID FROM vwCtcPRoles WHERE LoginID=" & LoginID))
			pRoleID = NZInt(GetPersonalRoleID(PersonID))
		End If
		If Not Page.IsPostBack Then
			' The title list must be populated before LoadParticulars so that AssignDDL can select
			' the stored salutation in it.
			PG_TryPopulateList(rblTitle)
			LoadParticulars(PersonID)
			' Called with no argument, so Edit defaults to False and the form starts read-only.
			editForm()

			LoadRoles(PersonID, pRoleID)
			' Check whether to use old format of groups.
			Dim UseOldGroups As String = NZStr(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat='UseOldGroups'"))
			' When the UseOldGroups lookup is true, the tag grid is shown and the nested role grid
			' is hidden. Both grids are still loaded below.
			Dim bCheck As Boolean = NZBool(UseOldGroups)
			dgNormalGroups.Visible = bCheck
			gvGroups.Visible = Not bCheck

			loadGroups(PersonID)
			loadNormalGroups(PersonID)
			' The connection string has to be set before Populate. Populate is given a '-- Select
			' --' placeholder entry.
			ddlCountry.ConnectionString = ConnStr
			ddlCountry.Populate(True,"-- Select --", "")
			
		End If
		
	End Sub

	''' <summary>
	''' Switches to edit mode by showing Save and Cancel, hiding the edit hint and unlocking the
	''' fields. The values already on the form stay as they are.
	''' </summary>
	Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
		btnSave.Visible = True
		btnCancel.Visible = True
		spEditInfo.Attributes.Item("style") = "display:none;"
		editForm(True)
	End Sub

#Region "Particulars"
	''' <summary>
	''' The text boxes are passed straight to GetPersonDetails2 so it can fill them. The coded
	''' values (salutation, sex, birthday day and month) come back in locals and are then selected
	''' in their lists.
	''' </summary>
	Private Sub LoadParticulars(ByVal iPersonID As Integer)
        Dim sBirthdayDD, sBirthdayMM, sLoginID, sAddrHouseNo, sAddrUnitNo, sAddrBuilding, sAddrStreet, sSex As String
        sSex = String.Empty
        sBirthdayDD = String.Empty
        sBirthdayMM = String.Empty
        sLoginID = String.Empty
        sAddrHouseNo = String.Empty
        sAddrUnitNo = String.Empty
        sAddrBuilding = String.Empty
        sAddrStreet = String.Empty

		' InfoID has to be set first because the photo lookup at the end of this method reads it.
		qafImgPhoto.InfoID = GetPersonInfoID(iPersonID)

		Dim sSalutation As String = ""
		Call GetPersonDetails2(iPersonID,
			   sSalutation,
			   txtFirstName.Text,
			   txtMiddleName.Text,
			   txtLastName.Text,
			   txtSuffix.Text,
			   txtDisplayName.Text,
			   sSex,
			   sBirthdayDD, sBirthdayMM,
			   txtBirthdayYY.Text, Nothing,
			   sLoginID, sAddrHouseNo, sAddrUnitNo, sAddrBuilding, sAddrStreet,
			   txtOtherName.Text, Nothing, Nothing, lblError.Text)

		' The same ViewState key is written again by LoadRoles, so the login ID from the role
		' record wins on first load.
		Me.ViewState("LID") = NZInt(sLoginID)
		' The label shows the display name HTML-encoded.
		lblDisplayName.Text = Server.HtmlEncode(Me.txtDisplayName.Text)
		AssignDDL(sSalutation, rblTitle)
		AssignDDL(sSex, rblSex)
		AssignDDL(sBirthdayDD, ddlBirthdayDD)
		AssignDDL(sBirthdayMM, ddlBirthdayMM)
        ' These read-only text boxes copy the text of the selected day and month, because the
        ' dropdowns are hidden outside edit mode.
        txtDay.Text = NZStr(ddlBirthdayDD.SelectedItem.Text)
        txtMonth.Text = NZStr(ddlBirthdayMM.SelectedItem.Text)
		' A placeholder image stays in place unless the info record holds a file named Photo with
		' one of the listed image extensions.
		qafImgPhoto.ImageUrl = Session("SkinPath") & "/images/iContact/NoPhoto.gif"
		If qafImgPhoto.InfoID > 0 Then
			qafImgPhoto.AttachmentReplacesFileID = KBAPI.SearchForFileInNugget(qafImgPhoto.InfoID, "Photo", "gif,jpg,jpeg,png,bmp", ",")
			If qafImgPhoto.AttachmentReplacesFileID > 0 Then
				qafImgPhoto.Text = "Click to replace the photo"
				qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
			End If
		End If
	End Sub
#End Region

#Region "Me: Roles"
	''' <summary>
	''' Only the address, phone, email, country, login and a few other outputs are captured; every
	''' other slot is Nothing. The default of -1 applies when no role is given.
	''' </summary>
	Private Sub LoadRoles(ByVal iPersonID As Integer, Optional ByVal iRoleID As Integer = -1)
		Dim sTitle As String = ""
		Dim sLoginID As String, sAddrLevel As String, sCountry As String
		sLoginID = ""
		sAddrLevel = ""
		sCountry = ""
		Dim sAddrUnitNo As String = ""
		Dim sAddrBuilding As String = ""

		GetRoleDetails2(iRoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, sLoginID, Nothing, Nothing, Nothing,
							txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, Nothing, txtCity.Text, txtState.Text, sCountry, txtPostalCode.Text, txtTel1.Text,
							txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, Nothing, Nothing, sAddrLevel, sTitle, sAddrUnitNo, sAddrBuilding,
			   Nothing, Nothing)

		' Overwrites the login ID that LoadParticulars stored under the same key.
		Me.ViewState("LID") = NZInt(sLoginID)

		AssignDDL(sCountry, ddlCountry, True)
		' The country is mirrored into a text box for read-only mode, where ddlCountry is hidden.
		txtCountry.Text = NZStr(sCountry)
		' A number kept in ViewState under Tel goes into the first empty box in the order Tel1,
		' Tel2, Mobile, Fax. For example, if Tel1 is filled and Tel2 is empty, it goes into Tel2.
		' If all four are filled, the number is not placed anywhere.
		If Me.ViewState("Tel") <> "" Then
			'fill the first empty phone field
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
	''' Throws away unsaved edits by reloading particulars, role details and groups from the
	''' database and returning to read-only mode. The country list is repopulated just as on first
	''' load.
	''' </summary>
	Protected Sub btnCancel_Click(sender As Object, e As EventArgs) _
		Handles btnCancel.Click
		btnSave.Visible = False
		btnCancel.Visible = False
		spEditInfo.Attributes.Item("style") = "display:block;"
		LoadParticulars(PersonID)
		editForm()
		LoadRoles(PersonID, pRoleID)
		loadGroups(PersonID)
		ddlCountry.ConnectionString = ConnStr
		ddlCountry.Populate(True,"-- Select --", "")
	End Sub

	''' <summary>
	''' A single switch for the whole form. Plain fields toggle ReadOnly or Enabled, while day,
	''' month and country swap visibility between a text box used for reading and a dropdown used
	''' for editing.
	''' </summary>
	Private Sub editForm(Optional ByVal Edit As Boolean = False)
		'Particulars
		rblTitle.Enabled = Edit
		txtFirstName.ReadOnly = Not Edit
		txtMiddleName.ReadOnly = Not Edit
		txtLastName.ReadOnly = Not Edit
		txtSuffix.ReadOnly = Not Edit
		txtDisplayName.ReadOnly = Not Edit
		txtOtherName.ReadOnly = Not Edit
		rblSex.Enabled = Edit
		ddlBirthdayDD.Enabled = Edit
		txtDay.Visible = Not Edit
		ddlBirthdayDD.Visible = Edit
		ddlBirthdayMM.Enabled = Edit
		txtMonth.Visible = Not Edit
		ddlBirthdayMM.Visible = Edit
		txtBirthdayYY.ReadOnly = Not Edit
		txtAddrP1.ReadOnly = Not Edit
		txtAddrP2.ReadOnly = Not Edit
		txtAddrP3.ReadOnly = Not Edit
		txtAddrP4.ReadOnly = Not Edit
		txtCity.ReadOnly = Not Edit
		txtState.ReadOnly = Not Edit
		ddlCountry.Enabled = Edit
		txtCountry.Visible = Not Edit
		ddlCountry.Visible = Edit
		txtPostalCode.ReadOnly = Not Edit
		txtTel1.ReadOnly = Not Edit
		txtTel2.ReadOnly = Not Edit
		txtFax.ReadOnly = Not Edit
		txtMobile.ReadOnly = Not Edit
		txtEmail1.ReadOnly = Not Edit
		txtEmail2.ReadOnly = Not Edit
	End Sub
#End Region

#Region "Save: Particulars"
	Private Function PartOk() As Boolean
		' The checks return at the first failure, so at most one message is shown.
		lblError.Text = ""
		If rblTitle.SelectedIndex < 0 Then
			lblError.Text &= "Please select a title <br>"
			Return False
		End If

		' A year that is not numeric passes only when it is blank or the literal text Year.
		If Not IsNumeric(txtBirthdayYY.Text) And (txtBirthdayYY.Text <> "" And txtBirthdayYY.Text <> "Year") Then
			lblError.Text &= "Invalid birthday year.<br>"
			Return False
		End If

		If IsNumeric(txtBirthdayYY.Text) And (txtBirthdayYY.Text <> "" Or txtBirthdayYY.Text <> "Year") Then
			' A numeric year must be four characters long and start with 1 or 2. For example, 1985
			' passes, 985 fails on length and 3001 fails on its first digit.
			If Not (Len(txtBirthdayYY.Text) = 4 And InStr("12", Left(txtBirthdayYY.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtBirthdayYY.Text)) Then
				lblError.Text &= "Invalid birthday year.<br>"
				Return False
			End If
		End If

		If IsNumeric(txtBirthdayYY.Text) Then
			' A year after the current one is rejected. The message uses the display name, or last
			' name plus first name when the display name is blank.
			If NZInt(txtBirthdayYY.Text) > Year(Now) Then
				lblError.Text &= "WOW! You actually can predict that " & IIf(txtDisplayName.Text = "", Trim(txtLastName.Text & " " & txtFirstName.Text), txtDisplayName.Text) & " is born in Year " & txtBirthdayYY.Text & ".<br>"
				Return False
			End If
		End If

		Return True
	End Function

	Private Sub DoUpdatePart()
		' Fallback display name built from last, first and middle names. For example, Last=Doe,
		' First=Jane, Middle empty gives "Doe Jane".
		Dim sTmp As String = NZStr(txtLastName.Text & IIf(Len(txtFirstName.Text) > 0, " " & txtFirstName.Text, "") & IIf(Len(txtMiddleName.Text) > 0, " " & txtMiddleName.Text, ""))
		Dim sDN As String = NZStr(IIf(Len(txtDisplayName.Text) > 0, txtDisplayName.Text, sTmp))
		' The role is written only when the person update returns more than 0. lblError.Text is
		' handed to both calls, so either call can fill it.
		If UpdatePersonContact(
					 PersonID,
				   NZStr(rblTitle.SelectedValue),
				   Trim(txtFirstName.Text),
				   Trim(txtMiddleName.Text),
				   Trim(txtLastName.Text),
				   Trim(txtSuffix.Text),
				  Trim(sDN),
					   rblSex.SelectedValue,
				   ddlBirthdayDD.SelectedValue,
				   ddlBirthdayMM.SelectedValue,
				   Trim(txtBirthdayYY.Text), Nothing,
				   Nothing, Nothing,
				   Trim(txtOtherName.Text), Nothing, Nothing, lblError.Text) > 0 Then
			' The country comes from the dropdown's selected value rather than from txtCountry.
			If UpdateRoleContact3(
								pRoleID,
						  "",
					   "",
					   "",
					   Trim(txtAddrP1.Text),
					   Trim(txtAddrP2.Text),
					   Trim(txtAddrP3.Text),
					   Trim(txtAddrP4.Text),
					   Nothing,
					   Trim(txtCity.Text),
					   Trim(txtState.Text),
					   Trim(ddlCountry.SelectedValue),
					   Trim(txtPostalCode.Text),
					   Trim(txtTel1.Text),
					   Trim(txtTel2.Text),
					   Trim(txtFax.Text),
					   Trim(txtMobile.Text),
					   Trim(txtEmail1.Text),
					   Trim(txtEmail2.Text),
					   Nothing, Nothing, Nothing,
					   lblError.Text) > 0 Then

				' The success alert and the return to read-only mode happen only when both updates
				' return more than 0. Otherwise the form stays in edit mode.
				ClientScript.RegisterClientScriptBlock(Me.GetType(), "Succ", "<script>alert('Record updated successfully.');</script>")
				' Only the particulars are reloaded here. The address and contact fields keep the
				' values that were posted.
				LoadParticulars(PersonID)
				btnSave.Visible = False
				btnCancel.Visible = False
				spEditInfo.Attributes.Item("style") = "display:block;"
				editForm()
			End If
		End If
	End Sub

	Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
		' AndAlso means Page.IsValid is not checked when PartOk has already failed.
		If (PartOk() AndAlso Me.Page.IsValid) Then
			DoUpdatePart()
		End If
	End Sub
#End Region

#Region "Photo Upload"
	''' <summary>
	''' Points the thumbnail at the newly saved file so the photo shows without reloading the page.
	''' The comparison skips this when the control is already linked to that file.
	''' </summary>
	Private Sub qafImgPhoto_OnFileUploaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafImgPhoto.OnFileUploaded
		' If the uploaded file is not yet linked to the photo,
		If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
			' remember this linkage.
			qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
			qafImgPhoto.Text = "Click to replace the photo"
			qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
		End If
	End Sub

	Private Sub qafImgPhoto_OnInfoIDChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafImgPhoto.OnInfoIDChange
		' In a single-line If, every statement after the colon belongs to the Then, so ViewState
		' PRoleID is written only when a role ID was derived. The derived ID is GetNextNo over the
		' person's roles with no Organisation, minus one.
		If pRoleID = 0 Then pRoleID = GetNextNo("MIN(RoleID)", "tblCtcRoles", "WHERE PersonID = " & PersonID & " AND Organisation IS NULL") - 1 : Me.ViewState("PRoleID") = pRoleID
		' Only the InfoID slot is filled, so this call links the photo's info record to the
		' personal role.
		UpdatePersonRoleContact2(pRoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, qafImgPhoto.InfoID, lblError.Text)
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            ' remember this linkage.
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID

        End If

	End Sub

#End Region


#Region "Groups"
	''' <summary>
	''' Distinct role names from the table function become the outer rows. Nothing is bound when
	''' ExecSQLDR returns 0 or less, so the grid keeps its earlier content.
	''' </summary>
	Private Sub loadGroups(ByVal PersonID As Integer)
		Dim str As String = "SELECT DISTINCT RoleName FROM [dbo].[tfCtc_GetMyProfileGroups] (" & PersonID & ")"
		Dim dt As New DataTable
		If ExecSQLDR(str, dt) > 0 Then
			gvGroups.DataSource = dt
			gvGroups.DataBind()
		End If
	End Sub

	Private Sub loadNormalGroups(ByVal PersonID As Integer)
		' Tag names across all of the person's roles, sorted by name, for the old-format grid.
		Dim str As String = "SELECT tblCtcRoleTags.TagName FROM tblCtcRoleTags INNER JOIN vwCtcPRoles ON tblCtcRoleTags.RoleID = vwCtcPRoles.RoleID WHERE PersonID=" & SQLQuotes(PersonID) & " ORDER BY TagName"
		Dim dt As New DataTable
		If ExecSQLDR(str, dt) > 0 Then
			dgNormalGroups.DataSource = dt
			dgNormalGroups.DataBind()
		End If
	End Sub

	''' <summary>
	''' RowCreated fires before RowDataBound, so the nested grid already has its RowDataBound
	''' handler when gvGroups_RowDataBound binds it. Rows rebuilt on postback also get the handler,
	''' because handlers added with AddHandler are not kept between requests.
	''' </summary>
	Private Sub gvGroups_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvGroups.RowCreated
		If ((e.Row.RowType = DataControlRowType.Separator) Or (e.Row.RowType = DataControlRowType.DataRow) Or (e.Row.RowType = DataControlRowType.DataRow)) Then
			Dim nestedGV As GridView = e.Row.FindControl("dgGroups")
			AddHandler nestedGV.RowDataBound, AddressOf dgGroups_RowDataBound
		End If
    End Sub

	Private Sub gvGroups_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvGroups.RowDataBound
		If ((e.Row.RowType = DataControlRowType.Separator) Or (e.Row.RowType = DataControlRowType.DataRow)) Then
			Dim dlist As GridView = e.Row.FindControl("dgGroups")
			Dim RoleName As String = NZStr(e.Row.DataItem("RoleName"))

            ' The nested grid is hidden for roles listed under HideRole, but it is still bound.
            dlist.Visible = ShowRole(RoleName)

            dlist.Attributes.Add("style", "margin-bottom:10px;")
            If Len(RoleName) > 0 Then
                ' Finds this person's groups for one role name by joining role tags to group
                ' roles, and orders them by the group-type template's DispOrder.
                Dim str As String = "SELECT tblCtcGroups.GroupID,RoleName, " &
                                    " tblCtcGroups.GroupType +': '+tblCtcGroups.GroupName as Groups, " &
                                    " tblCtcGroups.GroupCode, tblCtcGroups.GroupType, tblCtcGroupRoles.RoleName " &
                                    " FROM tblCtcRoleTags INNER JOIN tblCtcGroupRoles ON tblCtcRoleTags.TagName = tblCtcGroupRoles.TagName " &
                                    " INNER JOIN tblCtcGroups ON tblCtcGroupRoles.GroupID = tblCtcGroups.GroupID " &
                                    " INNER JOIN tblCtcGroupTypeTemplate ON tblCtcGroups.GroupType = tblCtcGroupTypeTemplate.GroupType " &
                                    " INNER JOIN vwCtcPRoles ON vwCtcPRoles.RoleID = tblCtcRoleTags.RoleID " &
                                    " WHERE PersonID=" & SQLQuotes(PersonID) &
                                    " AND RoleName=" & SQLQuotes(NZStr(RoleName)) &
                                    " ORDER BY tblCtcGroupTypeTemplate.DispOrder, tblCtcGroupTypeTemplate.GroupType "
                Dim dt As New DataTable
                If ExecSQLDR(str, dt) > 0 Then

                    ' For example, RoleName "Member" gives "You are a Member of the following
                    ' group(s):", while "Owner" starts with a vowel and gives "You are Owner of
                    ' the following group(s):".
                    dlist.Columns(0).HeaderText = NZStr("You are " & IIf(TakesArticleA(RoleName), "a ", "") & RoleName & " of the following group(s):")
                    dlist.DataSource = dt
                    dlist.DataBind()

                End If
            End If
		End If

	End Sub

	''' <summary>
	''' Handler for the rows of each nested grid, attached in gvGroups_RowCreated. It builds the
	''' group link and the attendance link for one group row.
	''' </summary>
	Private Sub dgGroups_RowDataBound(sender As Object, e As GridViewRowEventArgs)
		Select Case e.Row.RowType
			Case DataControlRowType.DataRow, DataControlRowType.Separator
				Dim rlbtnGroup As RedirectLinkButton = e.Row.FindControl("rlbtnGroup")
                Dim rlbtnAttendance As RedirectLinkButton = e.Row.FindControl("rlbtnAttendance")
                Dim dlist As GridView = e.Row.FindControl("dgGroups")
                ' The link text is "Type: Name", then a sub-group count if there is one, then the
                ' leader suffix. For example, a group with 3 child groups and no leader match
                ' becomes "Cell: North (3 sub-groups)".
                rlbtnGroup.Text = NZStr(e.Row.DataItem("Groups")) & IIf(Len(NZStr(getSubGroup(NZInt(e.Row.DataItem("GroupID"))), "")) > 0, " (" & getSubGroup(NZInt(e.Row.DataItem("GroupID"))) & ")", "") & isGroupLeader(NZStr(e.Row.DataItem("GroupType")), NZStr(e.Row.DataItem("RoleName")))
                ' The links' configured URLs are expected to end where a GroupID can be appended.
                ' The attendance link also gets &bFlag=New.
                rlbtnGroup.URL &= NZInt(e.Row.DataItem("GroupID"))
                rlbtnAttendance.URL &= NZInt(e.Row.DataItem("GroupID")) & "&bFlag=New"
                ' A database function decides whether to show the attendance link, based on role
                ' name and group type.
                Dim replSql As String = "SELECT [dbo].[fnAtt_AttendanceFormVisible](" & modData.SQLQuotes(modData.NZStr(e.Row.DataItem("RoleName"))) & "," & modData.SQLQuotes(modData.NZStr(e.Row.DataItem("GroupType"))) & ")"
                Dim bResult As Boolean = modData.NZBool(modData.ExecSQLScalar(replSql))
				If Not bResult  Then
					rlbtnAttendance.Visible = False
                Else
                    rlbtnAttendance.Visible = True
                End If

				' Roles listed under the isGroupMember lookup see the group name but cannot follow
				' the link.
				If isGroupMember(NZStr(e.Row.DataItem("RoleName"))) Then
					rlbtnGroup.Redirect = False
					rlbtnGroup.Enabled = False
				End If

		End Select
	End Sub

	Public Function isGroupMember(Group As String) As Boolean
		' The count of matching isGroupMember lookup rows, converted to Boolean.
		Return NZBool(modData.ExecSQLScalar("SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='isGroupMember' AND LookupKey=" & modData.SQLQuotes(Group)))
	End Function

	Public Function isGroupLeader(GroupType As String, RoleName As String) As String
		' Two lookup categories work together here. islGroupLeader pairs a group type with a
		' leader role name, and iscGroupLeader supplies the label shown in brackets for that group
		' type. Roles that do not match get an empty string.
		If (NZInt(ExecSQLScalar("SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='islGroupLeader' AND LookupKey=" & SQLQuotes(GroupType) & " AND Description=" & SQLQuotes(RoleName))) > 0) Then
			Return " (" & NZStr(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat='iscGroupLeader' AND LookupKey=" & SQLQuotes(GroupType))) & ")"
		Else
			Return ""
		End If
	End Function

	Private Function isBelongToArchieveGroup(GroupID As Integer) As Boolean

	End Function

	Public Function getSubGroup(GroupID As Integer) As String
        ' Counts only the direct children of the group. 1 gives "1 sub-group", 4 gives "4
        ' sub-groups", and 0 gives an empty string.
        Dim groupcount As Integer = NZInt(ExecSQLScalar("SELECT COUNT(ChildGroupID) FROM tblCtcGroupHierarchy WHERE ParentGroupID=" & GroupID))
        If groupcount > 1 Then
            Return groupcount & " sub-groups"
        ElseIf groupcount = 1 Then
            Return groupcount & " sub-group"
		Else
			Return ""
		End If
	End Function

	Private Function TakesArticleA(Input As String) As Boolean
		' An empty name gives an empty first character. InStr returns 1 for an empty search
		' string, so the result is then no article.
		Dim tmp As String = Left(Input, 1)
		If CBool(InStr("AEIOU", tmp)) Then
			Return False
		Else
			Return True
		End If
	End Function

	Private Function ShowRole(RoleName As String) As Boolean
		' A role is shown unless a HideRole lookup row has its name as the key.
		Return Not NZBool(ExecSQLScalar("SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='HideRole' AND LookupKey=" & modData.SQLQuotes(RoleName)))
	End Function
#End Region


	Private Sub txtPostalCode_TextChanged(sender As Object, e As EventArgs) Handles txtPostalCode.TextChanged
		' An empty selection, such as the placeholder, compares equal to Nothing, so the country
		' defaults to Singapore before the postal-code lookup.
		If ddlCountry.SelectedValue = Nothing Then
			ddlCountry.SelectedValue = "Singapore"
		End If
		Call GetAddressFromCountryPostalCode(ddlCountry.SelectedValue, txtPostalCode.Text, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text)
		txtAddrP2.Focus()
	End Sub
End Class
