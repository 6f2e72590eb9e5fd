<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="MyProfile_SOLNEZO.aspx.vb" Inherits="VelsaVel.MyProfile_SOLNEZO" %>

<!DOCTYPE html>
<html>
<head>
    <title>My Profile</title>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <h3><asp:Label ID="lblDisplayName" runat="server" /></h3>
        <%-- The photo: shows qafImgPhoto.ImageUrl and takes an upload (stored as the person's Photo file). --%>
        <p><ikb:QuickAttachFile ID="qafImgPhoto" runat="server" /></p>
        <p><asp:Label ID="lblError" runat="server" /></p>
        <asp:ValidationSummary ID="vsThisPage" runat="server" />
        <span id="spEditInfo" runat="server" style="display:block;">
            <%-- The skin's edit image is not shipped. --%>
            <asp:Image ID="imgEdit" runat="server" AlternateText="" Visible="false" />
            <asp:Button ID="btnEdit" runat="server" Text="Edit" CausesValidation="false" />
        </span>

        <h4>Particulars</h4>
        <table>
            <tr>
                <td>Title</td>
                <td><asp:RadioButtonList ID="rblTitle" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" /></td>
            </tr>
            <tr>
                <td>Last Name</td>
                <td><asp:TextBox ID="txtLastName" runat="server" MaxLength="50" /></td>
            </tr>
            <tr>
                <td>Middle Name</td>
                <td><asp:TextBox ID="txtMiddleName" runat="server" MaxLength="50" /></td>
            </tr>
            <tr>
                <td>First Name</td>
                <td><asp:TextBox ID="txtFirstName" runat="server" MaxLength="50" /></td>
            </tr>
            <tr>
                <td>Other Name</td>
                <td><asp:TextBox ID="txtOtherName" runat="server" MaxLength="50" /></td>
            </tr>
            <tr>
                <td>Suffix</td>
                <td><asp:TextBox ID="txtSuffix" runat="server" MaxLength="20" /></td>
            </tr>
            <tr>
                <td>Display Name</td>
                <td><asp:TextBox ID="txtDisplayName" runat="server" MaxLength="100" /></td>
            </tr>
            <tr>
                <td>Sex</td>
                <td>
                    <asp:RadioButtonList ID="rblSex" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
                        <asp:ListItem Value="M">Male</asp:ListItem>
                        <asp:ListItem Value="F">Female</asp:ListItem>
                    </asp:RadioButtonList>
                </td>
            </tr>
            <tr>
                <td>Birthday</td>
                <td>
                    <asp:DropDownList ID="ddlBirthdayDD" runat="server">
                        <asp:ListItem Value=""></asp:ListItem>
                        <asp:ListItem Value="1">1</asp:ListItem>
                        <asp:ListItem Value="2">2</asp:ListItem>
                        <asp:ListItem Value="3">3</asp:ListItem>
                        <asp:ListItem Value="4">4</asp:ListItem>
                        <asp:ListItem Value="5">5</asp:ListItem>
                        <asp:ListItem Value="6">6</asp:ListItem>
                        <asp:ListItem Value="7">7</asp:ListItem>
                        <asp:ListItem Value="8">8</asp:ListItem>
                        <asp:ListItem Value="9">9</asp:ListItem>
                        <asp:ListItem Value="10">10</asp:ListItem>
                        <asp:ListItem Value="11">11</asp:ListItem>
                        <asp:ListItem Value="12">12</asp:ListItem>
                        <asp:ListItem Value="13">13</asp:ListItem>
                        <asp:ListItem Value="14">14</asp:ListItem>
                        <asp:ListItem Value="15">15</asp:ListItem>
                        <asp:ListItem Value="16">16</asp:ListItem>
                        <asp:ListItem Value="17">17</asp:ListItem>
                        <asp:ListItem Value="18">18</asp:ListItem>
                        <asp:ListItem Value="19">19</asp:ListItem>
                        <asp:ListItem Value="20">20</asp:ListItem>
                        <asp:ListItem Value="21">21</asp:ListItem>
                        <asp:ListItem Value="22">22</asp:ListItem>
                        <asp:ListItem Value="23">23</asp:ListItem>
                        <asp:ListItem Value="24">24</asp:ListItem>
                        <asp:ListItem Value="25">25</asp:ListItem>
                        <asp:ListItem Value="26">26</asp:ListItem>
                        <asp:ListItem Value="27">27</asp:ListItem>
                        <asp:ListItem Value="28">28</asp:ListItem>
                        <asp:ListItem Value="29">29</asp:ListItem>
                        <asp:ListItem Value="30">30</asp:ListItem>
                        <asp:ListItem Value="31">31</asp:ListItem>
                    </asp:DropDownList>
                    <asp:TextBox ID="txtDay" runat="server" ReadOnly="true" Columns="3" />
                    <asp:DropDownList ID="ddlBirthdayMM" runat="server">
                        <asp:ListItem Value=""></asp:ListItem>
                        <asp:ListItem Value="1">Jan</asp:ListItem>
                        <asp:ListItem Value="2">Feb</asp:ListItem>
                        <asp:ListItem Value="3">Mar</asp:ListItem>
                        <asp:ListItem Value="4">Apr</asp:ListItem>
                        <asp:ListItem Value="5">May</asp:ListItem>
                        <asp:ListItem Value="6">Jun</asp:ListItem>
                        <asp:ListItem Value="7">Jul</asp:ListItem>
                        <asp:ListItem Value="8">Aug</asp:ListItem>
                        <asp:ListItem Value="9">Sep</asp:ListItem>
                        <asp:ListItem Value="10">Oct</asp:ListItem>
                        <asp:ListItem Value="11">Nov</asp:ListItem>
                        <asp:ListItem Value="12">Dec</asp:ListItem>
                    </asp:DropDownList>
                    <asp:TextBox ID="txtMonth" runat="server" ReadOnly="true" Columns="4" />
                    <asp:TextBox ID="txtBirthdayYY" runat="server" MaxLength="4" Columns="5" />
                    <asp:Label ID="lblAge" runat="server" />
                </td>
            </tr>
        </table>

        <h4>Contact Details</h4>
        <table>
            <tr>
                <td>Postal Code</td>
                <%-- Changing the postal code posts back; its TextChanged handler fills the address. --%>
                <td><asp:TextBox ID="txtPostalCode" runat="server" AutoPostBack="true" MaxLength="10" /></td>
            </tr>
            <tr>
                <td>Country</td>
                <td>
                    <ictl:iDropDownList ID="ddlCountry" runat="server"
                        SQLString="SELECT Description FROM tblCtcLookup WHERE LookupCat='Countries' ORDER BY Description" />
                    <asp:TextBox ID="txtCountry" runat="server" ReadOnly="true" />
                </td>
            </tr>
            <tr>
                <td>House / Block No.</td>
                <td><asp:TextBox ID="txtAddrP1" runat="server" /></td>
            </tr>
            <tr>
                <td>Unit No.</td>
                <td><asp:TextBox ID="txtAddrP2" runat="server" /></td>
            </tr>
            <tr>
                <td>City</td>
                <td><asp:TextBox ID="txtCity" runat="server" /></td>
            </tr>
            <tr>
                <td>Street</td>
                <td><asp:TextBox ID="txtAddrP3" runat="server" /></td>
            </tr>
            <tr>
                <td>State</td>
                <td><asp:TextBox ID="txtState" runat="server" /></td>
            </tr>
            <tr>
                <td>Building</td>
                <td><asp:TextBox ID="txtAddrP4" runat="server" /></td>
            </tr>
            <tr>
                <td>Tel 1</td>
                <td><asp:TextBox ID="txtTel1" runat="server" MaxLength="20" /></td>
            </tr>
            <tr>
                <td>Mobile</td>
                <td><asp:TextBox ID="txtMobile" runat="server" MaxLength="20" /></td>
            </tr>
            <tr>
                <td>Tel 2</td>
                <td><asp:TextBox ID="txtTel2" runat="server" MaxLength="20" /></td>
            </tr>
            <tr>
                <td>Fax</td>
                <td><asp:TextBox ID="txtFax" runat="server" MaxLength="20" /></td>
            </tr>
            <tr>
                <td>Email 1
                    <asp:RegularExpressionValidator ID="revEmail1" runat="server" ControlToValidate="txtEmail1"
                        ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"
                        ErrorMessage="Email 1 is not a valid e-mail address." Text="*" />
                </td>
                <td><asp:TextBox ID="txtEmail1" runat="server" MaxLength="100" /></td>
            </tr>
            <tr>
                <td>Email 2
                    <asp:RegularExpressionValidator ID="revEmail2" runat="server" ControlToValidate="txtEmail2"
                        ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"
                        ErrorMessage="Email 2 is not a valid e-mail address." Text="*" />
                </td>
                <td><asp:TextBox ID="txtEmail2" runat="server" MaxLength="100" /></td>
            </tr>
        </table>

        <input type="hidden" id="hScript" runat="server" />
        <p>
            <asp:Button ID="btnSave" runat="server" Text="Save" Visible="false" />
            <asp:Button ID="btnCancel" runat="server" Text="Cancel" Visible="false" CausesValidation="false" />
        </p>

        <h4>Groups</h4>
        <%-- Shown instead of gvGroups when tblCtcLookup's UseOldGroups says so. --%>
        <asp:GridView ID="dgNormalGroups" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundField DataField="TagName" HeaderText="Groups" />
            </Columns>
        </asp:GridView>
        <%-- One row per role name; its dgGroups lists that role's groups (the code sets dgGroups' first header
             and appends the GroupID to each link's URL). --%>
        <asp:GridView ID="gvGroups" runat="server" AutoGenerateColumns="false" ShowHeader="false" GridLines="None">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:GridView ID="dgGroups" runat="server" AutoGenerateColumns="false" GridLines="None">
                            <Columns>
                                <asp:TemplateField HeaderText="Groups">
                                    <ItemTemplate>
                                        <igw:RedirectLinkButton ID="rlbtnGroup" runat="server" CausesValidation="false"
                                            URL="../iContact/Groups/GroupTabs1.aspx?GroupID=" />
                                        <igw:RedirectLinkButton ID="rlbtnAttendance" runat="server" CausesValidation="false"
                                            Text="Take attendance" URL="../EventAttendance/EventAttendance.aspx?GroupID=" />
                                    </ItemTemplate>
                                </asp:TemplateField>
                            </Columns>
                        </asp:GridView>
                    </ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
