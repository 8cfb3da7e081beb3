<%@ Page Title="UWS" Language="C#" MasterPageFile="~/Main.Master" AutoEventWireup="true" CodeBehind="GoToApplication.aspx.cs" Inherits="UWSAppLocator.GoToApplication" %>
<asp:Content ID="Content3" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <p><asp:Label ID="messageLabel" runat="server" /></p>
</asp:Content>
