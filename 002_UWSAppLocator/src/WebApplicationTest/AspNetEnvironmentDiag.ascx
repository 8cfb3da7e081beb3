<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="AspNetEnvironmentDiag.ascx.cs" Inherits="WebApplicationTest.AspNetEnvironmentDiag" %>
<table class="aspNetEnvironmentDiag">
    <tr><th colspan="2">ASP.NET environment</th></tr>
    <tr><td>CLR version</td><td><%= Environment.Version %></td></tr>
    <tr><td>Operating system</td><td><%= Environment.OSVersion %></td></tr>
    <tr><td>64-bit process</td><td><%= Environment.Is64BitProcess %></td></tr>
    <tr><td>Machine</td><td><%= HttpUtility.HtmlEncode(Environment.MachineName) %></td></tr>
    <tr><td>Process user</td><td><%= HttpUtility.HtmlEncode(Environment.UserName) %></td></tr>
    <tr><td>Request user</td><td><%= HttpUtility.HtmlEncode(Context.User == null ? string.Empty : Context.User.Identity.Name) %></td></tr>
    <tr><td>Application path</td><td><%= HttpUtility.HtmlEncode(Request.ApplicationPath) %></td></tr>
    <tr><td>Physical path</td><td><%= HttpUtility.HtmlEncode(Request.PhysicalApplicationPath) %></td></tr>
    <tr><td>Server</td><td><%= HttpUtility.HtmlEncode(Request.ServerVariables["SERVER_SOFTWARE"]) %></td></tr>
</table>
