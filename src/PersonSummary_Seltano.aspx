<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="PersonSummary_Seltano.aspx.vb" Inherits="VelsaVel.PersonSummary_Seltano" %>

<!DOCTYPE html>
<html>
<head>
    <title>Person Summary</title>
    <ictl:SkinResource ID="sr1" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <p><asp:Label ID="lblError" runat="server" /></p>
        <%-- The page loads TblPerson, MemDetails, PRole, OrgRole and RoleData, then calls Page.DataBind;
             a table without rows shows nothing. Photo's ImageUrl is set by the code. --%>
        <table>
            <tr>
                <td>Title</td>
                <td><asp:Label ID="lblTitle" runat="server" Text='<%# If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("Title"), "") %>' /></td>
            </tr>
            <tr>
                <td>Photo</td>
                <td><asp:Image ID="Photo" runat="server" AlternateText="Photo" /></td>
            </tr>
            <tr>
                <td>Last Name</td>
                <td><asp:Label ID="LastName" runat="server" Text='<%# Server.HtmlEncode(Convert.ToString(If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("LastName"), ""))) %>' /></td>
            </tr>
            <tr>
                <td>Other Name</td>
                <td><asp:Label ID="OtherName" runat="server" Text='<%# Server.HtmlEncode(Convert.ToString(If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("OtherName"), ""))) %>' /></td>
            </tr>
            <tr>
                <td>Middle Name</td>
                <td><asp:Label ID="MiddleName" runat="server" Text='<%# Server.HtmlEncode(Convert.ToString(If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("MiddleName"), ""))) %>' /></td>
            </tr>
            <tr>
                <td>First Name</td>
                <td><asp:Label ID="FirstName" runat="server" Text='<%# Server.HtmlEncode(Convert.ToString(If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("FirstName"), ""))) %>' /></td>
            </tr>
            <tr>
                <td>Display Name</td>
                <td><asp:Label ID="DisplayName" runat="server" Text='<%# Server.HtmlEncode(Convert.ToString(If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("DisplayName"), ""))) %>' /></td>
            </tr>
            <tr>
                <td>Sex</td>
                <td><asp:Label ID="Sex" runat="server" Text='<%# If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("Sex"), "") %>' /></td>
            </tr>
            <tr>
                <td>Congregation</td>
                <td><asp:Label ID="Congregation" runat="server" Text='<%# If(RoleData IsNot Nothing AndAlso RoleData.Rows.Count > 0, RoleData.Rows(0)("Congregation"), "") %>' /></td>
            </tr>
            <tr>
                <td>Marital Status</td>
                <td><asp:Label ID="MaritalStatus" runat="server" Text='<%# If(RoleData IsNot Nothing AndAlso RoleData.Rows.Count > 0, RoleData.Rows(0)("MaritalStatus"), "") %>' /></td>
            </tr>
            <tr>
                <td>Birthday (DD/MM/YYYY)</td>
                <td><asp:Label ID="BirthdayDD" runat="server" Text='<%# If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("BirthdayDD"), "") %>' /> / <asp:Label ID="BirthdayMM" runat="server" Text='<%# If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("BirthdayMM"), "") %>' /> / <asp:Label ID="BirthdayYY" runat="server" Text='<%# If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("BirthdayYY"), "") %>' /></td>
            </tr>
            <tr>
                <td>Age</td>
                <td><asp:Label ID="Age" runat="server" Text='<%# If(TblPerson IsNot Nothing AndAlso TblPerson.Rows.Count > 0, TblPerson.Rows(0)("Age"), "") %>' /></td>
            </tr>
            <tr>
                <td>Current School</td>
                <td><asp:Label ID="CurrentSchool" runat="server" Text='<%# If(RoleData IsNot Nothing AndAlso RoleData.Rows.Count > 0, RoleData.Rows(0)("CurrentSchool"), "") %>' /></td>
            </tr>
            <tr>
                <td>Educational Level</td>
                <td><asp:Label ID="EducationalLevel" runat="server" Text='<%# If(RoleData IsNot Nothing AndAlso RoleData.Rows.Count > 0, RoleData.Rows(0)("EducationalLevel"), "") %>' /></td>
            </tr>
            <tr>
                <td>Occupation</td>
                <td><asp:Label ID="Occupation" runat="server" Text='<%# If(RoleData IsNot Nothing AndAlso RoleData.Rows.Count > 0, RoleData.Rows(0)("Occupation"), "") %>' /></td>
            </tr>
            <tr>
                <td>Member No.</td>
                <td><asp:Label ID="MemberNo" runat="server" Text='<%# If(MemDetails IsNot Nothing AndAlso MemDetails.Rows.Count > 0, MemDetails.Rows(0)("MemberNo"), "") %>' /></td>
            </tr>
            <tr>
                <td>Member Type</td>
                <td><asp:Label ID="MemberType" runat="server" Text='<%# If(MemDetails IsNot Nothing AndAlso MemDetails.Rows.Count > 0, MemDetails.Rows(0)("MemberType"), "") %>' /></td>
            </tr>
            <tr>
                <td>Status</td>
                <td><asp:Label ID="Status" runat="server" Text='<%# If(MemDetails IsNot Nothing AndAlso MemDetails.Rows.Count > 0, MemDetails.Rows(0)("Status"), "") %>' /></td>
            </tr>
            <tr>
                <td>Effective From</td>
                <td><asp:Label ID="Efffrom" runat="server" Text='<%# If(MemDetails IsNot Nothing AndAlso MemDetails.Rows.Count > 0, String.Format("{0:d MMM yyyy}", MemDetails.Rows(0)("EffFrom")), "") %>' /></td>
            </tr>
            <tr>
                <td>Baptism Date</td>
                <td><asp:Label ID="BapDate" runat="server" Text='<%# If(MemDetails IsNot Nothing AndAlso MemDetails.Rows.Count > 0, String.Format("{0:d MMM yyyy}", MemDetails.Rows(0)("BapDate")), "") %>' /></td>
            </tr>
            <tr>
                <td>Holy Spirit Baptism</td>
                <td><asp:Label ID="BapHS" runat="server" Text='<%# If(MemDetails IsNot Nothing AndAlso MemDetails.Rows.Count > 0, String.Format("{0:d MMM yyyy}", MemDetails.Rows(0)("BapHS")), "") %>' /></td>
            </tr>
            <tr>
                <td>Salvation Date</td>
                <td><asp:Label ID="SalDate" runat="server" Text='<%# If(MemDetails IsNot Nothing AndAlso MemDetails.Rows.Count > 0, String.Format("{0:d MMM yyyy}", MemDetails.Rows(0)("SalDate")), "") %>' /></td>
            </tr>
            <tr>
                <td>Service Date</td>
                <td><asp:Label ID="ServiceDate" runat="server" Text='<%# If(MemDetails IsNot Nothing AndAlso MemDetails.Rows.Count > 0, String.Format("{0:d MMM yyyy}", MemDetails.Rows(0)("ServiceDate")), "") %>' /></td>
            </tr>
            <tr>
                <td>Tel (Home)</td>
                <td><asp:Label ID="Tel1" runat="server" Text='<%# If(PRole IsNot Nothing AndAlso PRole.Rows.Count > 0, PRole.Rows(0)("Tel1"), "") %>' /></td>
            </tr>
            <tr>
                <td>Mobile</td>
                <td><asp:Label ID="Mobile" runat="server" Text='<%# If(PRole IsNot Nothing AndAlso PRole.Rows.Count > 0, PRole.Rows(0)("Mobile"), "") %>' /></td>
            </tr>
            <tr>
                <td>Tel (Office)</td>
                <td><asp:Label ID="Tel2" runat="server" Text='<%# If(PRole IsNot Nothing AndAlso PRole.Rows.Count > 0, PRole.Rows(0)("Tel2"), "") %>' /></td>
            </tr>
            <tr>
                <td>Fax</td>
                <td><asp:Label ID="Fax" runat="server" Text='<%# If(PRole IsNot Nothing AndAlso PRole.Rows.Count > 0, PRole.Rows(0)("Fax"), "") %>' /></td>
            </tr>
            <tr>
                <td>Address</td>
                <td><asp:Label ID="FullAddress" runat="server" Text='<%# If(PRole IsNot Nothing AndAlso PRole.Rows.Count > 0, If(String.Concat(PRole.Rows(0)("AddrP1"), PRole.Rows(0)("AddrP2"), PRole.Rows(0)("AddrP3"), PRole.Rows(0)("AddrP4"), PRole.Rows(0)("AddrP5")).Trim().Length > 0, System.Text.RegularExpressions.Regex.Replace(String.Join(" ", New String() {Convert.ToString(PRole.Rows(0)("AddrP1")), Convert.ToString(PRole.Rows(0)("AddrP2")), Convert.ToString(PRole.Rows(0)("AddrP3")), Convert.ToString(PRole.Rows(0)("AddrP4")), Convert.ToString(PRole.Rows(0)("AddrP5")), Convert.ToString(PRole.Rows(0)("PostalCode"))}), "\s+", " ").Trim(), Convert.ToString(PRole.Rows(0)("Address")).Trim()), "") %>' /></td>
            </tr>
            <tr>
                <td>Email 1</td>
                <td><asp:Label ID="Email1" runat="server" Text='<%# If(PRole IsNot Nothing AndAlso PRole.Rows.Count > 0, PRole.Rows(0)("Email1"), "") %>' /></td>
            </tr>
            <tr>
                <td>Email 2</td>
                <td><asp:Label ID="Email2" runat="server" Text='<%# If(PRole IsNot Nothing AndAlso PRole.Rows.Count > 0, PRole.Rows(0)("Email2"), "") %>' /></td>
            </tr>
        </table>
    </form>
</body>
</html>
