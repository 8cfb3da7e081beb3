<%@ Page Language="VB" AutoEventWireup="false" MasterPageFile="~/Default.Master" Inherits="Am5Web.ManualActions1" %>
<asp:Content ID="ManualActionsContent" ContentPlaceHolderID="Content" runat="server">
    <telerik:RadTabStrip ID="RadTabStrip1" runat="server" MultiPageID="RadMultiPage1" CssClass="tabs">
        <Tabs>
            <telerik:RadTab Text="Execute an action" Value="actionTab" />
            <telerik:RadTab Text="Execute a process" Value="processTab" />
            <telerik:RadTab Text="Relays" Value="relaysTab" />
            <telerik:RadTab Text="Input groups" Value="inputGroupTab" />
        </Tabs>
    </telerik:RadTabStrip>
    <telerik:RadMultiPage ID="RadMultiPage1" runat="server" CssClass="pages">
        <telerik:RadPageView ID="ExecuteActionPageView" runat="server">
            <asp:Label ID="Label2" runat="server" Text="Action" />
            <telerik:RadComboBox ID="RadComboBox2" runat="server" DataSourceID="ObjectDataSource2" DataTextField="Name" DataValueField="ID" />
            <asp:ObjectDataSource ID="ObjectDataSource2" runat="server" TypeName="Am5Web.orm.IDName" SelectMethod="SelectList">
                <SelectParameters>
                    <asp:Parameter Name="TableName" Type="String" DefaultValue="Action" />
                </SelectParameters>
            </asp:ObjectDataSource>
            <telerik:RadButton ID="RadButton2" runat="server" Text="Execute" />
        </telerik:RadPageView>
        <telerik:RadPageView ID="ExecuteProcessPageView" runat="server">
            <asp:Label ID="Label1" runat="server" Text="Process" />
            <telerik:RadComboBox ID="RadComboBox1" runat="server" DataSourceID="ObjectDataSource1" DataTextField="Name" DataValueField="ID" />
            <asp:ObjectDataSource ID="ObjectDataSource1" runat="server" TypeName="Am5Web.orm.IDName" SelectMethod="SelectList">
                <SelectParameters>
                    <asp:Parameter Name="TableName" Type="String" DefaultValue="Process" />
                </SelectParameters>
            </asp:ObjectDataSource>
            <telerik:RadButton ID="RadButton1" runat="server" Text="Execute" />
        </telerik:RadPageView>
        <telerik:RadPageView ID="RelaysControlPageView" runat="server">
            <asp:Label ID="Label3" runat="server" Text="Relay" />
            <telerik:RadComboBox ID="RadComboBox3" runat="server" DataSourceID="ObjectDataSource3" DataTextField="Name" DataValueField="ID" />
            <asp:Label ID="Label5" runat="server" Text="State" />
            <telerik:RadComboBox ID="RelayStateComboBox" runat="server">
                <Items>
                    <telerik:RadComboBoxItem Text="Normal" Value="1" />
                    <telerik:RadComboBoxItem Text="Activate for a delay" Value="100" />
                    <telerik:RadComboBoxItem Text="Constant on" Value="6" />
                    <telerik:RadComboBoxItem Text="Constant off" Value="7" />
                </Items>
            </telerik:RadComboBox>
            <telerik:RadTextBox ID="DelayTextBox" runat="server" Text="3" Columns="4" />
            <asp:Label ID="Label6" runat="server" Text="seconds" />
            <asp:ObjectDataSource ID="ObjectDataSource3" runat="server" TypeName="Am5Web.orm.IDName" SelectMethod="SelectList">
                <SelectParameters>
                    <asp:Parameter Name="TableName" Type="String" DefaultValue="Relay" />
                </SelectParameters>
            </asp:ObjectDataSource>
            <telerik:RadButton ID="RadButton3" runat="server" Text="Execute" />
        </telerik:RadPageView>
        <telerik:RadPageView ID="InputControlGroupPageView" runat="server">
            <asp:Label ID="Label4" runat="server" Text="Disarm for 30 minutes the input group" />
            <telerik:RadComboBox ID="RadComboBox4" runat="server" DataSourceID="ObjectDataSource4" DataTextField="Name" DataValueField="ID" />
            <asp:ObjectDataSource ID="ObjectDataSource4" runat="server" TypeName="Am5Web.orm.IDName" SelectMethod="SelectList">
                <SelectParameters>
                    <asp:Parameter Name="TableName" Type="String" DefaultValue="InputGroup" />
                </SelectParameters>
            </asp:ObjectDataSource>
            <telerik:RadButton ID="RadButton4" runat="server" Text="Execute" />
        </telerik:RadPageView>
    </telerik:RadMultiPage>
    <fieldset id="statusFielset" runat="server" style="display: none">
        <asp:Label ID="StatusLabel" runat="server" CssClass="message" />
    </fieldset>
</asp:Content>
