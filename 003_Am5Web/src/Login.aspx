<%@ Page Language="VB" AutoEventWireup="false" Inherits="Am5Web.Login" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Sign in</title>
    <link rel="stylesheet" href="Am5Web.css" />
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <div class="header">
            <asp:Image ID="AppImage" runat="server" ImageUrl="~/images/blank.gif" AlternateText="" />
            <asp:Label ID="AppLabel" runat="server" CssClass="app" />
            <asp:Label ID="AppLabel2" runat="server" />
            <asp:Image ID="LogoImage" runat="server" ImageUrl="~/images/blank.gif" AlternateText="" CssClass="logo" />
        </div>
        <div class="login">
            <asp:Image ID="Image1" runat="server" ImageUrl="~/images/blank.gif" AlternateText="" />
            <p>
                <asp:Label ID="Label1" runat="server" /><asp:Label ID="LoginStatus" runat="server" />
                (<asp:HyperLink ID="DisconnectLink" runat="server" NavigateUrl="~/Login.aspx?action=logout" />)
                <a href="Home.aspx"><asp:Label ID="GoToHomePageLabel" runat="server" Text="Go to the home page" /></a>
            </p>
            <asp:BulletedList ID="WarningList" runat="server" CssClass="warnings" />
            <table>
                <tr><td><asp:Label ID="Label4" runat="server" Text="User:" /></td>
                    <td><input type="text" id="Email" name="Email" autofocus="autofocus" /></td></tr>
                <tr><td><asp:Label ID="Label5" runat="server" Text="Password:" /></td>
                    <td><input type="password" id="Passwd" name="Passwd" /></td></tr>
                <tr><td></td><td><asp:Button ID="signIn" runat="server" Text="Sign in" /></td></tr>
            </table>
            <asp:Label ID="LoginErrorLabel" runat="server" CssClass="message" />
            <p class="version"><asp:Label ID="VersionInfo" runat="server" /></p>
        </div>
    </form>
</body>
</html>
