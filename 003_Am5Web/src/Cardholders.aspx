<%@ Page Language="VB" AutoEventWireup="false" MasterPageFile="~/Default.Master" Inherits="Am5Web.Cardholders1" %>
<asp:Content ID="CardholdersContent" ContentPlaceHolderID="Content" runat="server">
    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <script type="text/javascript">
            var filterTimer = null;
            function rebind() {
                __doPostBack("<%= RadGrid1.UniqueID %>", "RebindGrid;");
            }
            function filterKeyUp(box) {
                if (filterTimer) clearTimeout(filterTimer);
                filterTimer = setTimeout(function () {
                    __doPostBack("<%= RadGrid1.UniqueID %>", "doFilter;" + box.value);
                }, <%= filterTimeout %>);
            }
        </script>
    </telerik:RadCodeBlock>
    <telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel1" runat="server" />
    <telerik:RadGrid ID="RadGrid1" runat="server" AllowPaging="true" PageSize="10" CssClass="grid">
        <PagerStyle PagerTextFormat="Change page: {4} &amp;nbsp;Displaying page {0} of {1}, items {2} to {3} of {5}." PageSizeLabelText="Page size:" />
        <MasterTableView DataKeyNames="isID" AutoGenerateColumns="false" CommandItemDisplay="Top" NoMasterRecordsText="No cardholders to display.">
            <CommandItemTemplate>
                <div class="toolbar">
                    <telerik:RadTextBox ID="filterTxt" runat="server" EmptyMessage="Search a cardholder" onkeyup="filterKeyUp(this)" onkeydown="return event.keyCode != 13;" />
                    <telerik:RadComboBox ID="filterCombo" runat="server" Visible="false" />
                    <telerik:RadButton ID="btnNew" runat="server" Text="New" CommandName="InitInsert" />
                    <telerik:RadButton ID="btnEdit" runat="server" Text="Edit" CommandName="EditSelected" />
                    <telerik:RadButton ID="btnDelete" runat="server" Text="Delete" CommandName="DeleteSelected" OnClientClick="return confirm('Delete the selected cardholders?');" />
                    <telerik:RadButton ID="btnRefresh" runat="server" Text="Refresh" CommandName="RebindGrid" />
                </div>
            </CommandItemTemplate>
            <EditFormSettings EditFormType="WebUserControl" UserControlName="CardholdersEditForm.ascx" CaptionDataField="EmpName" CaptionFormatString="Cardholder: {0}" />
            <Columns>
                <telerik:GridClientSelectColumn UniqueName="ClientSelectColumn" />
                <telerik:GridEditCommandColumn UniqueName="EditCommandColumn" Text="Edit" />
                <telerik:GridBoundColumn DataField="Last_Name" HeaderText="Last name" UniqueName="Last_Name" />
                <telerik:GridBoundColumn DataField="First_Name" HeaderText="First name" UniqueName="First_Name" />
                <telerik:GridBoundColumn DataField="Num" HeaderText="Number" UniqueName="Num" />
                <telerik:GridBoundColumn DataField="Code" HeaderText="Badge" UniqueName="Code" />
                <telerik:GridBoundColumn DataField="Caption" HeaderText="Type" UniqueName="Caption" />
                <telerik:GridBoundColumn DataField="DPT_Name" HeaderText="Department" UniqueName="DPT_Name" />
                <telerik:GridButtonColumn CommandName="Delete" Text="Delete" UniqueName="DeleteColumn" ConfirmText="Delete this cardholder?" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
</asp:Content>
