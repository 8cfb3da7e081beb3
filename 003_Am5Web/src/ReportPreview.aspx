<%@ Page Language="VB" AutoEventWireup="false" Inherits="Am5Web.ReportPreview" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.ReportViewer.WebForms" Assembly="Telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Report</title>
    <link rel="stylesheet" href="Am5Web.css" />
    <style type="text/css">
        table.report { border-collapse: collapse; margin: 8px; }
        table.report td, table.report th { padding: 2px 8px; text-align: left; }
        table.report th.Title { font-size: 20px; }
        table.report th.Caption { background: #ddd; border-bottom: 1px solid #999; }
        table.report tr.detail td { border-bottom: 1px solid #ddd; }
        table.report tr.pageFooter > td { padding-top: 12px; }
        table.chart th, table.chart td { border: 1px solid #ccc; padding: 2px 8px; }
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <telerik:RadSkinManager ID="RadSkinManager1" runat="server" />
        <telerik:RadFormDecorator ID="RadFormDecorator1" runat="server" />
        <telerik:ReportViewer ID="ReportViewer1" runat="server" Width="100%" />
    </form>
</body>
</html>
