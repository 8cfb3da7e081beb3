<%@ Page Title="UWS" Language="C#" MasterPageFile="~/Main.Master" AutoEventWireup="true" CodeBehind="Default.aspx.cs" Inherits="UWSAppLocator.Default" %>
<%@ Register Src="~/AspNetEnvironmentDiag.ascx" TagPrefix="uc1" TagName="AspNetEnvironmentDiag" %>
<asp:Content ID="Content2" ContentPlaceHolderID="siteHeaderContentPlaceHolder" runat="server">
    <img id="ProggyImage2" runat="server" src="~/Images/UWS.png" alt="UWS" />
</asp:Content>
<asp:Content ID="Content3" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <p>UWS version: <asp:Label ID="versionLabel" runat="server" /></p>
    <p><asp:HyperLink ID="winExplorerLink" runat="server" NavigateUrl="/admin/explorer/">UWS Explorer</asp:HyperLink></p>
    <uc1:AspNetEnvironmentDiag ID="AspNetEnvironmentDiag1" runat="server" />
</asp:Content>
