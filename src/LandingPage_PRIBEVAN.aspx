<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="LandingPage_PRIBEVAN.aspx.vb" Inherits="VelsaVel.LandingPage_PRIBEVAN" %>

<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Welcome</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="lblStatus" runat="server" />

        <asp:Panel ID="pnlTakeAtt" runat="server">
            <asp:Image ID="TakeAtt" runat="server" AlternateText="Take Attendance" />
            <h3>Take Attendance</h3>
            <igw:RedirectLinkButton ID="TakeAtt1" runat="server" /><br />
            <igw:RedirectLinkButton ID="TakeAtt2" runat="server" /><br />
            <igw:RedirectLinkButton ID="TakeAtt3" runat="server" /><br />
        </asp:Panel>

        <asp:Panel ID="pnlMyCtc" runat="server">
            <asp:Image ID="MyCtc" runat="server" AlternateText="My Groups" />
            <h3>My Groups</h3>
            <igw:RedirectLinkButton ID="MyCtc1" runat="server" /><br />
            <igw:RedirectLinkButton ID="MyCtc2" runat="server" /><br />
            <igw:RedirectLinkButton ID="MyCtc3" runat="server" /><br />
        </asp:Panel>

        <asp:Panel ID="pnlEditHist" runat="server">
            <asp:Image ID="EditHist" runat="server" AlternateText="Edit Attendance History" />
            <h3>Edit Attendance History</h3>
            <igw:RedirectLinkButton ID="EditHist1" runat="server" /><br />
            <igw:RedirectLinkButton ID="EditHist2" runat="server" /><br />
            <igw:RedirectLinkButton ID="EditHist3" runat="server" /><br />
        </asp:Panel>

        <asp:Panel ID="pnlUpdProfile" runat="server">
            <asp:HyperLink ID="UpdProfile" runat="server" NavigateUrl="MyProfile.aspx" Text="Update My Profile" />
        </asp:Panel>

        <asp:Panel ID="pnlDLCell" runat="server">
            <asp:HyperLink ID="DLCell" runat="server" Text="Download Materials" />
        </asp:Panel>

        <asp:Panel ID="pnlNotification" runat="server">
            <asp:Image ID="Image1" runat="server" AlternateText="Notifications" />
            <h3>Notifications</h3>
            <igw:RedirectLinkButton ID="Notification1" runat="server" Text="Notification 1" /><br />
            <igw:RedirectLinkButton ID="Notification2" runat="server" Text="Notification 2" /><br />
        </asp:Panel>

        <asp:Panel ID="pnlContactZP" runat="server">
            Zone Pastor: <asp:Label ID="lblContactZP" runat="server" />
            <asp:HyperLink ID="ContactZP" runat="server" Text="Contact Zone Pastor" />
        </asp:Panel>

        <asp:Panel ID="pnlViewRpts" runat="server">
            <asp:ImageButton ID="ViewRpts" runat="server" AlternateText="View Reports" />
        </asp:Panel>

        <asp:Panel ID="pnlContactDP" runat="server">
            <asp:HyperLink ID="ContactDP" runat="server" Text="Contact District Pastor" />
        </asp:Panel>

        <asp:Panel ID="pnlContactDJCL" runat="server">
            <asp:HyperLink ID="ContactDJCL" runat="server" Text="Contact DJCL" />
        </asp:Panel>

        <asp:Panel ID="pnlCollection" runat="server">
            <asp:HyperLink ID="Collection" runat="server" Text="Collection" />
        </asp:Panel>

        <%-- Shown by the code only for members of the Finance Report security group. --%>
        <asp:Panel ID="pnlGroupReg" runat="server" Visible="false">
            <asp:HyperLink ID="HyperLink1" runat="server" Text="Finance Report" />
        </asp:Panel>
    </form>
</body>
</html>
