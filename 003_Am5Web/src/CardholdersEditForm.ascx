<%@ Control Language="VB" AutoEventWireup="false" Inherits="Am5Web.CardholdersEditForm" %>
<telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
    <script type="text/javascript">
        var badgeBefore = null;
        function badgeInput() {
            return document.querySelector("#<%= BadgeComboBox.ClientID %> input");
        }
        // Shows the latest card readings and puts the newest card in the badge.
        function getFromCard() {
            var xhr = new XMLHttpRequest();
            xhr.open("GET", "getFromCard.aspx?q=getLastCardReadings&lastLogId=0");
            xhr.onload = function () {
                var readings = JSON.parse(xhr.responseText);
                if (badgeBefore === null) badgeBefore = badgeInput().value;
                if (readings.length > 0) badgeInput().value = readings[0].Desc3;
                document.getElementById("cardsRead").style.display = "block";
            };
            xhr.send();
        }
        function closeCardsRead(keep) {
            if (!keep && badgeBefore !== null) badgeInput().value = badgeBefore;
            badgeBefore = null;
            document.getElementById("cardsRead").style.display = "none";
        }
    </script>
</telerik:RadCodeBlock>
<asp:HiddenField ID="isNewLbl" runat="server" />
<table class="editform">
    <tr>
        <td colspan="3"><asp:Label ID="GeneralLbl" runat="server" CssClass="section" Text="General" /></td>
    </tr>
    <tr>
        <td><asp:Label ID="Label3" runat="server" Text="Last name" /></td>
        <td><telerik:RadTextBox ID="txtLastName" runat="server" EmptyMessage="Required" Text='<%# DataBinder.Eval(Container, "DataItem.Last_Name") %>' /></td>
        <td rowspan="4">
            <asp:Image ID="Image1" runat="server" ImageUrl="~/images/blank.gif" AlternateText="" Width="80" Height="100" /><br />
            <asp:HyperLink ID="HyperLink2" runat="server" Text="Photo" Target="_blank" NavigateUrl='<%# Image1.ImageUrl %>' />
            <asp:HyperLink ID="HyperLink3" runat="server" Visible="false" />
            <asp:HyperLink ID="HyperLink4" runat="server" Visible="false" />
        </td>
    </tr>
    <tr>
        <td><asp:Label ID="Label4" runat="server" Text="First name" /></td>
        <td><telerik:RadTextBox ID="txtFirstName" runat="server" Text='<%# DataBinder.Eval(Container, "DataItem.First_Name") %>' /></td>
    </tr>
    <tr>
        <td><asp:Label ID="Label6" runat="server" Text="Number" /></td>
        <td><telerik:RadTextBox ID="txtNum" runat="server" EmptyMessage="Required" ReadOnly="true" Text='<%# DataBinder.Eval(Container, "DataItem.Num") %>' /></td>
    </tr>
    <tr>
        <td><asp:Label ID="Label5" runat="server" Text="Badge" /></td>
        <td>
            <telerik:RadComboBox ID="BadgeComboBox" runat="server" AllowCustomText="true" AppendDataBoundItems="true"
                DataSourceID="SqlDataSource1" DataTextField="Code" DataValueField="Code" Text='<%# DataBinder.Eval(Container, "DataItem.Code") %>'>
                <Items>
                    <telerik:RadComboBoxItem Text="None" Value="" />
                </Items>
            </telerik:RadComboBox>
            <telerik:RadButton ID="getFromCardButton" runat="server" Text="Read a card" OnClientClick="getFromCard(); return false;" />
            <asp:SqlDataSource ID="SqlDataSource1" runat="server" ProviderName="System.Data.OleDb" ConnectionString="<%$ Code: Am5Web.orm.ORM.ConnectionString %>"
                SelectCommand="SELECT Code FROM Badge WHERE Employee IS NULL AND Soc IN (SELECT SOC_ID FROM userSOC WHERE USER_ID = ? AND Mode > 0) ORDER BY Code">
                <SelectParameters>
                    <asp:Parameter Name="user" Type="Int64" DefaultValue="<%$ Code: Am5Web.orm.User.current().ID %>" />
                </SelectParameters>
            </asp:SqlDataSource>
            <div id="cardsRead" style="display: none">
                <telerik:RadGrid ID="CardsReadGrid" runat="server" DataSourceID="GetFromCardDataSource" CssClass="log">
                    <MasterTableView AutoGenerateColumns="false">
                        <Columns>
                            <telerik:GridBoundColumn DataField="Date" HeaderText="Date" UniqueName="Date" />
                            <telerik:GridBoundColumn DataField="From_Name" HeaderText="Reader" UniqueName="From_Name" />
                            <telerik:GridBoundColumn DataField="Desc3" HeaderText="Card" UniqueName="Desc3" />
                        </Columns>
                    </MasterTableView>
                </telerik:RadGrid>
                <telerik:RadButton ID="RadButton3" runat="server" Text="OK" OnClientClick="closeCardsRead(true); return false;" />
                <telerik:RadButton ID="RadButton2" runat="server" Text="Cancel" OnClientClick="closeCardsRead(false); return false;" />
                <asp:ObjectDataSource ID="GetFromCardDataSource" runat="server" TypeName="Am5Web.orm.ORM" SelectMethod="getFromCard">
                    <SelectParameters>
                        <asp:Parameter Name="lastID" Type="Int32" DefaultValue="0" />
                    </SelectParameters>
                </asp:ObjectDataSource>
            </div>
        </td>
    </tr>
    <tr>
        <td><asp:Label ID="Label7" runat="server" Text="Type" /></td>
        <td>
            <telerik:RadComboBox ID="TypeComboBox" runat="server" DataSourceID="SqlDataSource3" DataTextField="Caption" DataValueField="ID" />
            <asp:SqlDataSource ID="SqlDataSource3" runat="server" ProviderName="System.Data.OleDb" ConnectionString="<%$ Code: Am5Web.orm.ORM.ConnectionString %>"
                SelectCommand="SELECT ID, Caption FROM empType WHERE Lang = (SELECT Lang FROM Parameters) ORDER BY ID" />
        </td>
    </tr>
    <tr>
        <td><asp:Label ID="Label8" runat="server" Text="Department" /></td>
        <td>
            <telerik:RadComboBox ID="DepartmentCombo" runat="server" AppendDataBoundItems="true" DataSourceID="SqlDataSource2" DataTextField="Name" DataValueField="Name">
                <Items>
                    <telerik:RadComboBoxItem Text="None" Value="" />
                </Items>
            </telerik:RadComboBox>
            <asp:SqlDataSource ID="SqlDataSource2" runat="server" ProviderName="System.Data.OleDb" ConnectionString="<%$ Code: Am5Web.orm.ORM.ConnectionString %>"
                SelectCommand="SELECT Name FROM Department WHERE Soc IN (SELECT SOC_ID FROM userSOC WHERE USER_ID = ? AND Mode > 0) ORDER BY Name">
                <SelectParameters>
                    <asp:Parameter Name="user" Type="Int64" DefaultValue="<%$ Code: Am5Web.orm.User.current().ID %>" />
                </SelectParameters>
            </asp:SqlDataSource>
        </td>
    </tr>
    <tr>
        <td colspan="3"><asp:Label ID="Label2" runat="server" CssClass="section" Text="Access" /></td>
    </tr>
    <tr>
        <td colspan="3">
            <telerik:RadAjaxPanel ID="radAjaxPanel2" runat="server">
                <asp:Label ID="Label9" runat="server" Text="Access group" />
                <telerik:RadComboBox ID="agCombo" runat="server" DataSourceID="SqlDataSource4" DataTextField="Name" DataValueField="Name" />
                <asp:SqlDataSource ID="SqlDataSource4" runat="server" ProviderName="System.Data.OleDb" ConnectionString="<%$ Code: Am5Web.orm.ORM.ConnectionString %>"
                    SelectCommand="SELECT Name FROM AccessGroup WHERE Soc IN (SELECT SOC_ID FROM userSOC WHERE USER_ID = ? AND Mode > 0) ORDER BY Name">
                    <SelectParameters>
                        <asp:Parameter Name="user" Type="Int64" DefaultValue="<%$ Code: Am5Web.orm.User.current().ID %>" />
                    </SelectParameters>
                </asp:SqlDataSource>
                <telerik:RadButton ID="RadButton1" runat="server" Text="Add" CausesValidation="false" /><br />
                <asp:Label ID="Label10" runat="server" Text="Access groups of the cardholder" />
                <telerik:RadListBox ID="lstAccessGroups" runat="server" DataSourceID="agDataSource" DataTextField="Name" DataValueField="Name" />
                <asp:SqlDataSource ID="agDataSource" runat="server" ProviderName="System.Data.OleDb" ConnectionString="<%$ Code: Am5Web.orm.ORM.ConnectionString %>"
                    SelectCommand="SELECT a.Name FROM EmpAccessGroup g JOIN AccessGroup a ON a.ID = g.AccessGroup WHERE g.Employee = ? ORDER BY a.Name">
                    <SelectParameters>
                        <asp:Parameter Name="isID" Type="Int32" DefaultValue="0" />
                    </SelectParameters>
                </asp:SqlDataSource>
                <telerik:RadButton ID="deleteFromAGButton" runat="server" Text="Remove" CausesValidation="false" />
            </telerik:RadAjaxPanel>
        </td>
    </tr>
    <tr>
        <td><asp:Label ID="FromDateLabel" runat="server" Text="From" /></td>
        <td><telerik:RadDateTimePicker ID="FromDatePicker" runat="server" DateInput-DateFormat="yyyy-MM-dd HH:mm" SelectedDate='<%# n2n(DataBinder.Eval(Container, "DataItem.Start_Date")) %>' /></td>
    </tr>
    <tr>
        <td><asp:Label ID="ToDatelabel" runat="server" Text="To" /></td>
        <td><telerik:RadDateTimePicker ID="ToDatePicker" runat="server" DateInput-DateFormat="yyyy-MM-dd HH:mm" SelectedDate='<%# n2n(DataBinder.Eval(Container, "DataItem.TO_Date")) %>' /></td>
    </tr>
    <tr>
        <td></td>
        <td><asp:CheckBox ID="ValidCheckBox" runat="server" Text="Valid" Checked='<%# n2n(DataBinder.Eval(Container, "DataItem.Valid")) %>' /></td>
    </tr>
    <tr>
        <td colspan="3">
            <asp:Label ID="lblStatus" runat="server" CssClass="message" />
            <telerik:RadButton ID="OKButton" runat="server" Text="OK" CommandName="Update" />
            <telerik:RadButton ID="CancelButton" runat="server" Text="Cancel" CommandName="Cancel" CausesValidation="false" />
        </td>
    </tr>
</table>
