<%@ Page Language="VB" AutoEventWireup="false" MasterPageFile="~/Default.Master" Inherits="Am5Web.Home" %>
<asp:Content ID="HomeContent" ContentPlaceHolderID="Content" runat="server">
    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <script type="text/javascript">
            function copyLog() {
                var grid = document.getElementById("<%= RadGrid1.ClientID %>");
                if (grid && navigator.clipboard) navigator.clipboard.writeText(grid.innerText);
            }
        </script>
    </telerik:RadCodeBlock>
    <div class="toolbar">
        <telerik:RadButton ID="autoRefresh" runat="server" ToggleType="CheckBox" Checked="true" Text="Auto refresh" />
        <input type="button" id="CopyButton" runat="server" value="Copy" onclick="copyLog()" />
        <asp:Label ID="ShowLastLabel" runat="server" Text="Show last" />
        <telerik:RadComboBox ID="RadComboBox1" runat="server" AllowCustomText="true" AutoPostBack="true">
            <Items>
                <telerik:RadComboBoxItem Text="10" />
                <telerik:RadComboBoxItem Text="20" />
                <telerik:RadComboBoxItem Text="50" />
                <telerik:RadComboBoxItem Text="100" />
            </Items>
        </telerik:RadComboBox>
        <asp:Label ID="RecordsLabel" runat="server" Text="records" />
        <asp:Label ID="warningLabel" runat="server" CssClass="message" Visible="false" Text="Please enter a whole number above 0" />
    </div>
    <telerik:RadAjaxPanel ID="RadAjaxPanel1" runat="server" LoadingPanelID="RadAjaxLoadingPanel1">
        <asp:Timer ID="Timer1" runat="server" Interval="30000" />
        <asp:ObjectDataSource ID="ObjectDataSource1" runat="server" TypeName="Am5Web.orm.LogRecord" SelectMethod="SelectLastRecords">
            <SelectParameters>
                <asp:Parameter Name="count" Type="Int32" />
            </SelectParameters>
        </asp:ObjectDataSource>
        <telerik:RadGrid ID="RadGrid1" runat="server" DataSourceID="ObjectDataSource1" CssClass="log">
            <MasterTableView AutoGenerateColumns="false">
                <Columns>
                    <telerik:GridBoundColumn DataField="Text" HeaderText="Events" />
                </Columns>
            </MasterTableView>
        </telerik:RadGrid>
    </telerik:RadAjaxPanel>
    <telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel1" runat="server" />
</asp:Content>
