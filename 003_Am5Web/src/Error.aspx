<%@ Page Language="VB" AutoEventWireup="false" Inherits="Am5Web._Error" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Error</title>
    <link rel="stylesheet" href="Am5Web.css" />
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadFormDecorator ID="RadFormDecorator1" runat="server" />
        <div class="error">
            <h2><asp:Label ID="Label2" runat="server" Text="An error occurred" /></h2>
            <p><asp:Label ID="Label1" runat="server" CssClass="message" /></p>
            <p><asp:Label ID="msg2Label" runat="server" /></p>
            <p>
                <a href="Home.aspx"><asp:Label ID="HomeLabel" runat="server" Text="Back to the home page" /></a> |
                <a href="Login.aspx?action=logout"><asp:Label ID="RestartLabel" runat="server" Text="Sign in again" /></a>
            </p>
        </div>
    </form>
</body>
</html>
