<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="LandingPage_SOLNEZO.aspx.vb" Inherits="VelsaVel.LandingPage_SOLNEZO" %>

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
            <asp:HyperLink ID="UpdProfile" runat="server" NavigateUrl="MyProfile_SOLNEZO.aspx" Text="Update My Profile" />
        </asp:Panel>

        <asp:Panel ID="pnlDLCell" runat="server">
            <asp:HyperLink ID="DLCell" runat="server" Text="Download Materials" />
        </asp:Panel>
    </form>
</body>
</html>
