<%@ Page Language="VB" AutoEventWireup="false" MasterPageFile="~/Default.Master" Inherits="Am5Web.Reports" %>
<asp:Content ID="ReportsContent" ContentPlaceHolderID="Content" runat="server">
    <style type="text/css">
        .filters { display: inline-block; vertical-align: top; margin: 0 16px 8px 0; }
        .filters h4 { margin: 4px 0; }
        .filters label { display: block; }
    </style>
    <telerik:RadTabStrip ID="RadTabStrip1" runat="server" CssClass="tabs">
        <Tabs>
            <telerik:RadTab Text="Simple journal" Value="Report1" Selected="true" />
            <telerik:RadTab Text="Top 10 events" Value="Report2" />
        </Tabs>
    </telerik:RadTabStrip>
    <telerik:RadMultiPage ID="RadMultiPage1" runat="server">
        <telerik:RadPageView ID="SimpleJournalPageView" runat="server">
            <div id="DateFilterPanel" runat="server" class="filters">
                <h4><asp:Label ID="DateFilterLabel" runat="server" Text="Date" /></h4>
                <telerik:RadAjaxPanel ID="RadAjaxPanel1" runat="server">
                    <table>
                        <tr><td><asp:CheckBox ID="FromCheckBox" runat="server" Text="From" /></td>
                            <td><telerik:RadDateTimePicker ID="FromDate1" runat="server" /></td></tr>
                        <tr><td><asp:CheckBox ID="ToCheckBox" runat="server" Text="To" /></td>
                            <td><telerik:RadDateTimePicker ID="ToDate1" runat="server" /></td></tr>
                        <tr><td colspan="2">
                            <telerik:RadButton ID="TodayButton1" runat="server" Text="Today" />
                            <telerik:RadButton ID="LastWeekButton1" runat="server" Text="Last week" />
                            <telerik:RadButton ID="LastMonthButton1" runat="server" Text="Last month" />
                        </td></tr>
                        <tr><td id="showLastContainer" runat="server" colspan="2">
                            <asp:Label ID="ShowLastLabel" runat="server" Text="Show last" />
                            <telerik:RadComboBox ID="TopComboBox" runat="server" AllowCustomText="true" Text="100">
                                <Items>
                                    <telerik:RadComboBoxItem Text="10" />
                                    <telerik:RadComboBoxItem Text="50" />
                                    <telerik:RadComboBoxItem Text="100" />
                                    <telerik:RadComboBoxItem Text="500" />
                                    <telerik:RadComboBoxItem Text="1000" />
                                </Items>
                            </telerik:RadComboBox>
                            <asp:Label ID="RecordsLabel" runat="server" Text="records" />
                        </td></tr>
                    </table>
                </telerik:RadAjaxPanel>
            </div>
            <div id="SourceFilterPanel" runat="server" class="filters">
                <h4><asp:Label ID="SourceFilterLabel" runat="server" Text="From" /></h4>
                <telerik:RadListBox ID="SourceListBox" runat="server" CheckBoxes="true" DataSourceID="SqlDataSource1"
                    DataTextField="From" AppendDataBoundItems="true">
                    <Items>
                        <telerik:RadListBoxItem Text="All" Checked="true" />
                    </Items>
                </telerik:RadListBox>
                <asp:SqlDataSource ID="SqlDataSource1" runat="server" ProviderName="System.Data.OleDb"
                    ConnectionString="<%$ Code: Am5Web.orm.ORM.ConnectionString %>"
                    SelectCommand="SELECT DISTINCT [From] FROM rptJournalSimple ORDER BY [From]" />
            </div>
            <div id="EventFilterPanel" runat="server" class="filters">
                <h4><asp:Label ID="EventFilterLabel" runat="server" Text="Transaction" /></h4>
                <telerik:RadListBox ID="EventTypeListBox" runat="server" CheckBoxes="true" DataSourceID="SqlDataSource2"
                    DataTextField="Caption" AppendDataBoundItems="true">
                    <Items>
                        <telerik:RadListBoxItem Text="All" Checked="true" />
                    </Items>
                </telerik:RadListBox>
                <asp:SqlDataSource ID="SqlDataSource2" runat="server" ProviderName="System.Data.OleDb"
                    ConnectionString="<%$ Code: Am5Web.orm.ORM.ConnectionString %>"
                    SelectCommand="SELECT Caption FROM Log_Events WHERE Lang = (SELECT Lang FROM Parameters) ORDER BY Caption" />
            </div>
            <div id="OrderbyFilterPanel" runat="server" class="filters">
                <h4><asp:Label ID="OrderbyFilterLabel" runat="server" Text="Order by" /></h4>
                <%-- Value of each column: 0 not sorted, 1 ascending, 2 descending; the list order is the priority. --%>
                <telerik:RadListBox ID="RadListBox1" runat="server" AllowReorder="true">
                    <Items>
                        <telerik:RadListBoxItem Text="EventDate" Value="2" />
                        <telerik:RadListBoxItem Text="EventCaption" Value="0" />
                        <telerik:RadListBoxItem Text="[From]" Value="0" />
                        <telerik:RadListBoxItem Text="Data" Value="0" />
                    </Items>
                </telerik:RadListBox>
                <input type="button" value="&#x25B2;" title="Up" onclick="changeOrder(true)" />
                <input type="button" value="&#x25B2;&#x25BC;" title="Ascending / descending / none" onclick="changeOrder(false)" />
            </div>
        </telerik:RadPageView>
    </telerik:RadMultiPage>
    <div>
        <telerik:RadButton ID="ShowReportButton" runat="server" Text="Preview" Target="_blank" OnClientClicking="storeReportFilter" />
        <telerik:RadButton ID="ClearFieldsButton" runat="server" Text="Clear fields" />
    </div>
    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <script type="text/javascript">
            // Stores the filters as they are now (Reports.aspx?action=showReport) before the preview opens.
            function storeReportFilter() {
                var data = new URLSearchParams(new FormData(document.forms[0]));
                data.set("__EVENTTARGET", "");
                data.set("__EVENTARGUMENT", "");
                var xhr = new XMLHttpRequest();
                xhr.open("POST", "Reports.aspx?action=showReport", false);
                xhr.setRequestHeader("Content-Type", "application/x-www-form-urlencoded");
                xhr.send(data.toString());
            }

            // The order list: the checked column moves up, or its sort turns ascending, descending, none.
            function changeOrder(up) {
                var list = document.getElementById("<%= RadListBox1.ClientID %>");
                var state = list.querySelector("input[name$='_ClientState']"), picked = list.querySelector("input[type=radio]:checked");
                if (!state || !picked) return;
                var items = state.value.split(",");
                var i = items.map(function (p) { return p.split(":")[0]; }).indexOf(picked.value);
                var p = items[i].split(":");
                items.splice(i, 1);
                if (up) items.splice(Math.max(i - 1, 0), 0, p.join(":"));
                else items.splice(i, 0, p[0] + ":" + (parseInt(p[1], 10) + 1) % 3);
                state.value = items.join(",");
                showOrder();
            }

            function showOrder() {
                var list = document.getElementById("<%= RadListBox1.ClientID %>");
                var state = list && list.querySelector("input[name$='_ClientState']");
                if (!state) return;
                state.value.split(",").forEach(function (p) {
                    p = p.split(":");
                    var label = list.querySelector("input[type=radio][value='" + p[0] + "']").parentNode;
                    var mark = label.querySelector("span") || label.appendChild(document.createElement("span"));
                    mark.textContent = ["", " \u25B2", " \u25BC"][p[1]] || "";
                    list.appendChild(label);
                });
                Array.prototype.slice.call(list.getElementsByTagName("br")).forEach(function (b) { b.parentNode.removeChild(b); });
            }
            showOrder();
        </script>
    </telerik:RadCodeBlock>
</asp:Content>
