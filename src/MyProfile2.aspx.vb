' Code-behind for a page where the signed-in user views and edits their own contact profile:
' personal particulars, the address and phone numbers of their personal role, a photo, and the
' groups they belong to. Page_Load resolves the login to a PersonID and personal role ID on every
' request. On the first request it fills the form in read mode through LoadParticulars, LoadRoles
' and editForm(False), and binds the group grids. The Edit, Save and Cancel handlers switch
' between read and edit mode, with Save running PartOk before DoUpdatePart. Group display is
' nested: each role row of gvGroups binds its own inner grid, whose rows are decorated in
' dgGroups_RowDataBound.
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports iContact

Public Class MyProfile2
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These fields are recomputed in Page_Load on every request, and ASP.NET raises Load before
    ''' control events, so the button, upload and postcode handlers can rely on them.
    ''' </summary>
    Dim PersonID, pRoleID As Integer
    Dim LoginID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoginID = NZInt(GetCurrentLoginID)

        ' Uses the first PersonID row found for the login in vwCtcPRoles, with the scalar result
        ' passed through NZInt.
        PersonID = NZInt(ExecSQLScalar("SELECT TOP 1 PersonID FROM vwCtcPRoles WHERE LoginID=" & LoginID))
        pRoleID = NZInt(GetPersonalRoleID(PersonID))
        ' The form is filled only on the first request; on a postback the controls keep their
        ' posted values, and reloading here would overwrite what the user typed before Save reads
        ' it.
        If Page.IsPostBack = False Then


            PG_TryPopulateList(rblTitle)
            LoadParticulars(PersonID) ' Load Personal info
            editForm(False)
            LoadRoles(PersonID, pRoleID) ' Load role info
            ' A lookup row chooses which group grid is visible; both grids are still loaded just
            ' below, and only the visibility differs.
            Dim bUseOldGroups As Boolean = NZBool(NZStr(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat='UseOldGroups'"), ""), False)
            dgNormalGroups.Visible = bUseOldGroups
            gvGroups.Visible = Not bUseOldGroups


            loadGroups(PersonID)
            loadNormalGroups(PersonID)
            ' The country list gets a "-- Select --" first entry with an empty value, so a role
            ' with no country maps to that entry.
            ddlCountry.ConnectionString = ConnStr
            ddlCountry.Populate(True, "-- Select --", "")
        End If
    End Sub

    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        btnSave.Visible = True
        btnCancel.Visible = True
        ' Hides the edit hint while Save and Cancel are showing; Cancel and a successful save set
        ' it back to display:block.
        spEditInfo.Attributes("style") = "display:none;"
        editForm(True)
    End Sub

    ''' <summary>
    ''' Fills the personal-details controls and the photo control for one person, in read mode only
    ''' as far as editForm is applied afterwards.
    ''' </summary>
    Private Sub LoadParticulars(ByVal iPersonID As Integer)

        'begin load personal info
        Dim sSex As String = String.Empty
        Dim sBirthDay As String = String.Empty
        Dim sBirthMonth As String = String.Empty
        Dim sLoginID As String = String.Empty
        Dim sDetail1 As String = String.Empty
        Dim sDetail2 As String = String.Empty
        Dim sDetail3 As String = String.Empty
        Dim sDetail4 As String = String.Empty

        ' The photo control is tied to the person's info record; an InfoID of zero or less means
        ' no photo is looked up below.
        Me.qafImgPhoto.InfoID = GetPersonInfoID(iPersonID)
        Dim sTitle As String = ""

        ' The local strings and the text box values are read right after this call, so this call
        ' is where they receive the stored details; skipped arguments take their defaults.
        Call GetPersonDetails2(iPersonID, sTitle, txtFirstName.Text, txtMiddleName.Text, txtLastName.Text, txtSuffix.Text, txtDisplayName.Text, sSex, sBirthDay, sBirthMonth, txtBirthdayYY.Text, , sLoginID, sDetail1, sDetail2, sDetail3, sDetail4, txtOtherName.Text, , , lblError.Text)

        ' LoadRoles writes the same key afterwards, so when both run in Page_Load the role's login
        ' value is the one that remains.
        Me.ViewState.Item("LID") = NZInt(sLoginID, 0)

        ' The display name is HTML-encoded before going into the label, so markup typed into the
        ' name shows as text.
        lblDisplayName.Text = Server.HtmlEncode(txtDisplayName.Text)

        AssignDDL(sTitle, rblTitle)
        AssignDDL(sSex, rblSex)
        AssignDDL(sBirthDay, ddlBirthdayDD)
        AssignDDL(sBirthMonth, ddlBirthdayMM)

        ' The read-mode text boxes mirror the selected day and month, because editForm hides the
        ' dropdowns when not editing.
        txtDay.Text = NZStr(ddlBirthdayDD.SelectedItem.Text, "")
        txtMonth.Text = NZStr(ddlBirthdayMM.SelectedItem.Text, "")

        ' The placeholder image under the session's skin path is set first and is replaced only
        ' when an image file is found.
        qafImgPhoto.ImageUrl = Session("SkinPath") & "/images/iContact/NoPhoto.gif"
        If qafImgPhoto.InfoID > 0 Then
            ' Looks for a file called "Photo" with one of the listed image extensions; a positive
            ' ID both drives the thumbnail URL and marks that file as the one a new upload
            ' replaces.
            qafImgPhoto.AttachmentReplacesFileID = iKnowledgeBase.KBAPI.SearchForFileInNugget(qafImgPhoto.InfoID, "Photo", "gif,jpg,jpeg,png,bmp")
            If qafImgPhoto.AttachmentReplacesFileID > 0 Then
                qafImgPhoto.Text = "Click to replace the photo"
                qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the address, phone and email controls from the role given by iRoleID; iPersonID is not
    ''' read inside.
    ''' </summary>
    Private Sub LoadRoles(ByVal iPersonID As Integer, Optional ByVal iRoleID As Integer = -1)
        Dim sCountry As String = ""
        Dim sAddress As String = ""

        Dim sLoginID As String = ""

        Call GetRoleDetails(iRoleID, , , , , , , , , , , , sLoginID, , , , sAddress, txtCity.Text, txtState.Text, txtCountry.Text, txtPostalCode.Text, txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text)

        Me.ViewState.Item("LID") = NZInt(sLoginID, 0)
        AssignDDL(txtCountry.Text, ddlCountry, True)
        Dim arrAddr() As String
        ' CRLF is replaced first, so a Windows line break gives one separator instead of two; for
        ' example "Blk 1\r\nMain St" splits into "Blk 1" and "Main St".
        arrAddr = Split(Replace(Replace(Replace(sAddress, vbCrLf, "|"), vbCr, "|"), vbLf, "|"), "|")
        If UBound(arrAddr) >= 0 Then
            txtAddressLine1.Text = Trim(arrAddr(0))
        Else
            txtAddressLine1.Text = ""
        End If
        If UBound(arrAddr) >= 1 Then
            txtAddressLine2.Text = Trim(arrAddr(1))
        Else
            txtAddressLine2.Text = ""
        End If
        If UBound(arrAddr) >= 2 Then
            txtAddressLine3.Text = Trim(arrAddr(2))
        Else
            txtAddressLine3.Text = ""
        End If
        ' The fourth and fifth stored lines are appended straight onto the third with no
        ' separator, so the three boxes show at most five stored lines and anything after the
        ' fifth is not shown.
        If UBound(arrAddr) >= 3 Then
            txtAddressLine3.Text = txtAddressLine3.Text & Trim(arrAddr(3))
        End If
        If UBound(arrAddr) >= 4 Then
            txtAddressLine3.Text = txtAddressLine3.Text & Trim(arrAddr(4))
        End If
        ' A phone number held in ViewState under "Tel" goes into the first empty box, checked in
        ' the order Tel 1, Tel 2, Mobile, Fax; if all four are filled it is not shown.
        If Me.ViewState.Item("Tel") <> "" Then
            If txtTel1.Text = "" Then
                txtTel1.Text = Me.ViewState.Item("Tel")
            ElseIf txtTel2.Text = "" Then
                txtTel2.Text = Me.ViewState.Item("Tel")
            ElseIf txtMobile.Text = "" Then
                txtMobile.Text = Me.ViewState.Item("Tel")
            ElseIf txtFax.Text = "" Then
                txtFax.Text = Me.ViewState.Item("Tel")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancel discards any edits by reloading the particulars, the role details and the role-based
    ''' groups from the database, then returns the form to read mode.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        btnSave.Visible = False
        btnCancel.Visible = False
        spEditInfo.Attributes("style") = "display:block;"
        LoadParticulars(PersonID) ' Load Personal info
        editForm(False)
        LoadRoles(PersonID, pRoleID) ' Load role info  
        loadGroups(PersonID)

        ddlCountry.ConnectionString = ConnStr
        ddlCountry.Populate(True, "-- Select --", "")
    End Sub

    ''' <summary>
    ''' Text boxes become read-only rather than disabled, while the lists are disabled; day, month
    ''' and country each have a read-mode text box that is swapped with its dropdown by visibility.
    ''' </summary>
    Private Sub editForm(Optional Edit As Boolean = False)
        rblTitle.Enabled = Edit
        txtFirstName.ReadOnly = Not Edit
        txtMiddleName.ReadOnly = Not Edit
        txtLastName.ReadOnly = Not Edit
        txtSuffix.ReadOnly = Not Edit
        txtDisplayName.ReadOnly = Not Edit
        rblSex.Enabled = Edit
        ddlBirthdayDD.Enabled = Edit
        txtDay.Visible = Not Edit
        ddlBirthdayDD.Visible = Edit
        ddlBirthdayMM.Enabled = Edit
        txtMonth.Visible = Not Edit
        ddlBirthdayMM.Visible = Edit
        txtBirthdayYY.ReadOnly = Not Edit
        txtAddressLine1.ReadOnly = Not Edit
        txtAddressLine2.ReadOnly = Not Edit
        txtAddressLine3.ReadOnly = Not Edit
        txtCity.ReadOnly = Not Edit
        txtState.ReadOnly = Not Edit
        txtCountry.Visible = Not Edit
        ddlCountry.Enabled = Edit
        ddlCountry.Visible = Edit
        txtPostalCode.ReadOnly = Not Edit
        txtTel1.ReadOnly = Not Edit
        txtTel2.ReadOnly = Not Edit
        txtFax.ReadOnly = Not Edit
        txtMobile.ReadOnly = Not Edit
        txtEmail1.ReadOnly = Not Edit
        txtEmail2.ReadOnly = Not Edit
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failure returns at once, so the user sees only one
    ''' message at a time.
    ''' </summary>
    Private Function PartOk() As Boolean
        lblError.Text = ""

        ' A title is required; a negative index means nothing was picked.
        If rblTitle.SelectedIndex < 0 Then
            lblError.Text &= "Please select a title <br>"
            Return False
        End If
        ' An empty year and the literal text "Year" are both allowed through; any other text that
        ' is not numeric is rejected.
        If Not IsNumeric(txtBirthdayYY.Text) And (txtBirthdayYY.Text <> "" And txtBirthdayYY.Text <> "Year") Then
            lblError.Text &= "Invalid birthday year.<br>"
            Return False
        End If

        ' A numeric year must be four characters long and start with 1 or 2: "1985" passes, while
        ' "985" and "3000" fail here.
        If IsNumeric(txtBirthdayYY.Text) And (txtBirthdayYY.Text <> "" Or txtBirthdayYY.Text <> "Year") AndAlso Not (Len(txtBirthdayYY.Text) = 4 And InStr("12", Left(txtBirthdayYY.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtBirthdayYY.Text)) Then
            lblError.Text &= "Invalid birthday year.<br>"
            Return False
        End If

        ' Years after the current one are rejected; the message uses the display name, or "Last
        ' First" when the display name is empty.
        If IsNumeric(txtBirthdayYY.Text) AndAlso NZInt(txtBirthdayYY.Text, 0) > Year(Now) Then
            lblError.Text &= "WOW! You actually can predict that " & IIf(txtDisplayName.Text = "", Trim(txtLastName.Text & " " & txtFirstName.Text), txtDisplayName.Text) & " is born in Year " & txtBirthdayYY.Text & ".<br>"
            Return False
        End If

        ' Each filled phone field must be exactly 8 numeric characters starting with 6, 8 or 9:
        ' "61234567" passes, "51234567" and "6123456" fail. An empty field is not checked.
        If Len(txtTel1.Text) > 0 Then
            If Not (Len(txtTel1.Text) = 8 And InStr("689", Left(txtTel1.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtTel1.Text)) Then
                lblError.Text &= "Invalid Tel 1 No.  (8 digits starting with 6, 8 or 9)<BR>"
                Return False
            End If
        End If
        If Len(txtTel2.Text) > 0 Then
            If Not (Len(txtTel2.Text) = 8 And InStr("689", Left(txtTel2.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtTel2.Text)) Then
                lblError.Text &= "Invalid Tel 2 No. (8 digits starting with 6, 8 or 9)<BR>"
                Return False
            End If
        End If
        If Len(txtMobile.Text) > 0 Then
            If Not (Len(txtMobile.Text) = 8 And InStr("689", Left(txtMobile.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtMobile.Text)) Then
                lblError.Text &= "Invalid Mobile No (8 digits starting with 6, 8 or 9)<BR>"
                Return False
            End If
        End If
        If Len(txtFax.Text) > 0 Then
            If Not (Len(txtFax.Text) = 8 And InStr("689", Left(txtFax.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtFax.Text)) Then
                lblError.Text &= "Invalid Fax No (8 digits starting with 6, 8 or 9)<BR>"
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Saves the person record first and the role record only if that returned a positive value, so
    ''' a failed person update leaves the role untouched.
    ''' </summary>
    Private Sub DoUpdatePart()
        Dim iRet As Integer

        Dim sDisplayName, sEmpName As String

        ' Builds "Last First Middle" and skips empty parts, so last "L" and first "F" with no
        ' middle name give "L F".
        sEmpName = NZStr(txtLastName.Text & IIf(Len(txtFirstName.Text) > 0, " " & txtFirstName.Text, "") & IIf(Len(txtMiddleName.Text) > 0, " " & txtMiddleName.Text, ""), "")

        ' That composed name is used only when the display name box is empty.
        sDisplayName = NZStr(IIf(Len(txtDisplayName.Text) > 0, txtDisplayName.Text, sEmpName), "")

        iRet = iContact.UpdatePersonContact(PersonID, NZStr(rblTitle.SelectedValue, ""), Trim(txtFirstName.Text), Trim(txtMiddleName.Text), Trim(txtLastName.Text), Trim(txtSuffix.Text), Trim(sDisplayName), rblSex.SelectedValue, ddlBirthdayDD.SelectedValue, ddlBirthdayMM.SelectedValue, Trim(txtBirthdayYY.Text), , , , Trim(txtOtherName.Text), , , lblError.Text)
        Dim sAddress As String
        ' The three address boxes are rejoined with CRLF, the form that LoadRoles splits on when
        ' it reads the address back.
        sAddress = txtAddressLine1.Text & vbCrLf & txtAddressLine2.Text & vbCrLf & txtAddressLine3.Text

        If iRet > 0 Then
            iRet = iContact.UpdateRoleContact2(pRoleID, , , , Trim(sAddress), Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), , , , lblError.Text)
            If iRet > 0 Then
                ' After a successful role update, the user gets a browser alert, the particulars
                ' are reloaded, and the form goes back to read mode.
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "Succ", "<script>alert('Record updated successfully.');</script>")
                LoadParticulars(PersonID) ' Load Personal info
                btnSave.Visible = False
                btnCancel.Visible = False
                spEditInfo.Attributes("style") = "display:block;"

                editForm(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The custom checks in PartOk run first; the page validators are then checked through IsValid
    ''' before anything is saved.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If PartOk() = False Then
            Exit Sub
        End If
        If Me.Page.IsValid Then DoUpdatePart()
    End Sub

    ''' <summary>
    ''' After an upload, the newly saved file becomes the one a later upload replaces, and its
    ''' thumbnail is shown.
    ''' </summary>
    Private Sub qafImgPhoto_OnFileUploaded(sender As Object, e As EventArgs) Handles qafImgPhoto.OnFileUploaded
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub

    ''' <summary>
    ''' When the photo control's info record changes, the new InfoID is written onto the personal
    ''' role so it is found again next time.
    ''' </summary>
    Private Sub qafImgPhoto_OnInfoIDChange(sender As Object, e As EventArgs) Handles qafImgPhoto.OnInfoIDChange
        ' A person with no personal role gets an ID derived from GetNextNo over their roles that
        ' have no organisation, minus one, and the ID is also kept in ViewState.
        If pRoleID = 0 Then
            pRoleID = GetNextNo("MIN(RoleID)", "tblCtcRoles", "WHERE PersonID = " & PersonID & " AND Organisation IS NULL") - 1
            ViewState("PRoleID") = pRoleID
        End If
        ' Every other field is passed as Nothing, so this call carries only the InfoID and the
        ' error text.
        iContact.UpdatePersonRoleContact2(pRoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, qafImgPhoto.InfoID, lblError.Text)

        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub

    ''' <summary>
    ''' Binds the distinct role names from the table-valued function to the outer grid; each row's
    ''' inner grid is filled later in gvGroups_RowDataBound. When the query returns no rows, nothing
    ''' is bound.
    ''' </summary>
    Private Sub loadGroups(PersonID As Integer)
        Dim sqlGetGroups As String = "SELECT  DISTINCT RoleName " &
                                    "FROM  [dbo].[tfCtc_GetMyProfileGroups] (" & PersonID & " )"

        Dim dtGroups As New DataTable
        If ExecSQLDR(sqlGetGroups, dtGroups) > 0 Then
            gvGroups.DataSource = dtGroups
            gvGroups.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Lists the tag names on this person's roles in alphabetical order, for the grid that is shown
    ''' when old groups are in use.
    ''' </summary>
    Private Sub loadNormalGroups(PersonID As Integer)
        Dim sqlGetNormalGroups As String = "SELECT tblCtcRoleTags.TagName FROM tblCtcRoleTags INNER JOIN vwCtcPRoles ON tblCtcRoleTags.RoleID = vwCtcPRoles.RoleID " &
            "WHERE PersonID=" & SQLQuotes(PersonID, DBType.DBStringN) & " ORDER BY TagName"
        Dim dtGroups As New DataTable
        If ExecSQLDR(sqlGetNormalGroups, dtGroups) > 0 Then
            dgNormalGroups.DataSource = dtGroups
            dgNormalGroups.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Attaches the inner grid's RowDataBound handler for each outer row; RowCreated is raised
    ''' before that row's RowDataBound, so the handler is in place before the inner grid is bound at
    ''' DataBind.
    ''' </summary>
    Private Sub gvGroups_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvGroups.RowCreated
        If e.Row.RowType = DataControlRowType.Separator Or e.Row.RowType = DataControlRowType.DataRow Or e.Row.RowType = DataControlRowType.DataRow Then
            Dim dgGroups As GridView = e.Row.FindControl("dgGroups")
            AddHandler dgGroups.RowDataBound, New GridViewRowEventHandler(AddressOf dgGroups_RowDataBound)

        End If
    End Sub


    Private Sub gvGroups_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvGroups.RowDataBound

        ' For each role name, decides whether its inner grid is visible and binds the groups this
        ' person reaches through that role.
        If e.Row.RowType = DataControlRowType.Separator Or e.Row.RowType = DataControlRowType.DataRow Then

            Dim dgGroups As GridView = e.Row.FindControl("dgGroups")
            Dim RoleName As String = NZStr(e.Row.DataItem("RoleName"), "")

            ' ShowRole returns True when the role is not listed, so a role listed under 'HideRole'
            ' gets a hidden grid.
            dgGroups.Visible = ShowRole(RoleName)

            ' Adds spacing below each inner grid so the separate role blocks do not run together.
            dgGroups.Attributes.Add("style", "margin-bottom:10px;")

            ' Groups are found through the role's tags, then ordered by the group type template's
            ' display order.
            If Len(RoleName) > 0 Then
                Dim sqlGetNormalGroups As String = " SELECT  tblCtcGroups.GroupID,RoleName,  tblCtcGroups.GroupType +': '+tblCtcGroups.GroupName as Groups,  tblCtcGroups.GroupCode, tblCtcGroups.GroupType, tblCtcGroupRoles.RoleName " &
                                                    " FROM    tblCtcRoleTags INNER JOIN tblCtcGroupRoles ON tblCtcRoleTags.TagName = tblCtcGroupRoles.TagName " &
                                                    " INNER JOIN tblCtcGroups ON tblCtcGroupRoles.GroupID = tblCtcGroups.GroupID " &
                                                    " INNER JOIN tblCtcGroupTypeTemplate ON tblCtcGroups.GroupType = tblCtcGroupTypeTemplate.GroupType " &
                                                    " INNER JOIN vwCtcPRoles ON vwCtcPRoles.RoleID = tblCtcRoleTags.RoleID " &
                                                    " WHERE PersonID=" & SQLQuotes(PersonID, DBType.DBStringN) & " AND RoleName=" & SQLQuotes(NZStr(RoleName, ""), DBType.DBStringN) &
                                                    " ORDER BY tblCtcGroupTypeTemplate.DispOrder, tblCtcGroupTypeTemplate.GroupType "
                Dim dtGroups As New DataTable
                If ExecSQLDR(sqlGetNormalGroups, dtGroups) > 0 Then
                    ' TakesArticleA returns True when the name does not start with an uppercase vowel,
                    ' so "a " is added only in that case. For example, "Leader" gives "You are a
                    ' Leader of …" and "Elder" gives "You are Elder of …".
                    dgGroups.Columns(0).HeaderText = NZStr("You are " & IIf(TakesArticleA(RoleName), "a ", "") & RoleName & " of the following group(s):", "")
                    dgGroups.DataSource = dtGroups
                    dgGroups.DataBind()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Formats each group row of an inner grid: the link text and URLs, whether the attendance link
    ''' shows, and whether the group link is active.
    ''' </summary>
    Private Sub dgGroups_RowDataBound(sender As Object, e As GridViewRowEventArgs)
        Select Case e.Row.RowType
            Case DataControlRowType.DataRow, DataControlRowType.Separator

                Dim rlbtnGroup As RedirectLinkButton = e.Row.FindControl("rlbtnGroup")
                Dim rlbtnAttendance As RedirectLinkButton = e.Row.FindControl("rlbtnAttendance")
                Dim dgGroups As GridView = e.Row.FindControl("dgGroups")

                ' Link text is "Type: Name", then a sub-group count if there is one, then any
                ' leader title; a group with two child groups and no leader entry gives "Type:
                ' Name (2 sub-groups)".
                rlbtnGroup.Text = NZStr(e.Row.DataItem("Groups"), "") & IIf(Len(NZStr(getSubGroup(NZInt(e.Row.DataItem("GroupID"), 0)), "")) > 0, " (" & getSubGroup(NZInt(e.Row.DataItem("GroupID"), 0)) & ")", "") & isGroupLeader(NZStr(e.Row.DataItem("GroupType"), ""), NZStr(e.Row.DataItem("RoleName"), ""))
                ' The GroupID is appended to the URL set in the markup, and the attendance link
                ' also gets "&bFlag=New".
                rlbtnGroup.URL &= NZInt(e.Row.DataItem("GroupID"), 0)
                rlbtnAttendance.URL &= NZInt(e.Row.DataItem("GroupID"), 0) & "&bFlag=New"

                ' Whether the attendance link shows is decided by a database function of the role
                ' name and group type, with False used when the result is empty.
                Dim sqlAttForm As String = "SELECT [dbo].[fnAtt_AttendanceFormVisible](" & SQLQuotes(NZStr(e.Row.DataItem("RoleName"), ""), DBType.DBStringN) & "," & SQLQuotes(NZStr(e.Row.DataItem("GroupType"), ""), DBType.DBStringN) & ")"
                Dim bAttendanceForm As Boolean = NZBool(ExecSQLScalar(sqlAttForm), False)

                If bAttendanceForm = False Then
                    rlbtnAttendance.Visible = False
                Else
                    rlbtnAttendance.Visible = True
                End If

                ' For roles listed under the isGroupMember lookup, the group link stays visible
                ' but is disabled and does not redirect.
                If isGroupMember(NZStr(e.Row.DataItem("RoleName"), "")) = True Then
                    rlbtnGroup.Redirect = False
                    rlbtnGroup.Enabled = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Counts lookup rows that pair this role with this group and passes the count to NZBool, with
    ''' False as the default.
    ''' </summary>
    Public Function isAttendanceFormVisible(RoleName As String, Group As String) As Boolean
        Dim sqlCheck As String = "SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='isAttendanceVisible' AND LookupKey=" & SQLQuotes(RoleName, DBType.DBStringN) & " AND Description=" & SQLQuotes(Group, DBType.DBStringN)
        Dim bResult As Boolean = NZBool(ExecSQLScalar(sqlCheck), False)
        Return bResult
    End Function

    Public Function isGroupMember(Group As String) As Boolean
        Dim sqlCheck As String = "SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='isGroupMember' AND LookupKey=" & SQLQuotes(Group, DBType.DBStringN)
        Dim bResult As Boolean = NZBool(ExecSQLScalar(sqlCheck), False)
        Return bResult
    End Function


    ''' <summary>
    ''' The 'islGroupLeader' lookup decides whether the role counts as leader for the group type;
    ''' 'iscGroupLeader' then supplies the title text, returned as " (title)" with a leading space
    ''' so it can be appended directly.
    ''' </summary>
    Public Function isGroupLeader(GroupType As String, RoleName As String) As String
        Dim sqlCheck As String = "SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='islGroupLeader' AND LookupKey=" & SQLQuotes(GroupType, DBType.DBStringN) & " AND Description=" & SQLQuotes(RoleName, DBType.DBStringN)

        If NZInt(ExecSQLScalar(sqlCheck), 0) > 0 Then

            Dim sqlTitle As String = "SELECT Description FROM tblCtcLookup WHERE LookupCat='iscGroupLeader' AND LookupKey=" & SQLQuotes(GroupType, DBType.DBStringN)
            Return " (" & NZStr(ExecSQLScalar(sqlTitle), "") & ")"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Counts the direct children of a group: 1 gives "1 sub-group", 3 gives "3 sub-groups", and 0
    ''' gives an empty string.
    ''' </summary>
    Public Function getSubGroup(GroupID As Integer) As String
        Dim sqlCheckSubGroups As String = "SELECT COUNT(ChildGroupID) FROM tblCtcGroupHierarchy WHERE ParentGroupID=" & GroupID
        Dim iNumSubs As Integer = NZInt(ExecSQLScalar(sqlCheckSubGroups), 0)
        If iNumSubs > 1 Then
            Return iNumSubs & " sub-groups"
        ElseIf iNumSubs = 1 Then
            Return iNumSubs & " sub-group"
        End If
        Return ""
    End Function


    ''' <summary>
    ''' An empty input gives False, because InStr returns the start position when the string
    ''' searched for is empty.
    ''' </summary>
    Private Function TakesArticleA(Input As String) As Boolean
        Dim sStart As String = Left(Input, 1)
        If InStr("AEIOU", sStart) <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A role name that appears under the 'HideRole' lookup category gives a count greater than
    ''' zero.
    ''' </summary>
    Private Function ShowRole(RoleName As String) As Boolean
        Dim sqlCheck As String = "SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='HideRole' AND LookupKey=" & SQLQuotes(RoleName, DBType.DBStringN)
        Dim bResult As Boolean = NZBool(ExecSQLScalar(sqlCheck), False)
        Return Not bResult
    End Function

    Private Sub txtPostalCode_TextChanged(sender As Object, e As EventArgs) Handles txtPostalCode.TextChanged
        If StrComp(ddlCountry.SelectedValue, "Singapore", CompareMethod.Text) = 0 Then
            Dim dtResult As DataTable = Nothing
            Dim sqlAddrLookup As String = "SELECT TOP 1 AddrP1 AS [HouseNo], AddrP3 AS [Street], AddrP4 AS [Building] FROM tblCtcAddrLookup WHERE Country='Singapore' AND PostalCode=" & SQLQuotes(txtPostalCode.Text, DBType.DBStringN)
            If ExecSQLDR(sqlAddrLookup, dtResult) > 0 Then
                Dim sHouseNo As String = NZStr(dtResult.Rows(0)("HouseNo"), "")
                Dim sStreet As String = NZStr(dtResult.Rows(0)("Street"), "")
                Dim sBuilding As String = NZStr(dtResult.Rows(0)("Building"), "")

                ' House number and street are joined and put in proper case, so "10" and "MAIN
                ' ROAD" become "10 Main Road".
                txtAddressLine1.Text = StrConv(Trim(sHouseNo & " " & sStreet), vbProperCase)
                txtAddressLine2.Text = StrConv(Trim(sBuilding), vbProperCase)
            End If
        End If
    End Sub


End Class
