<%@ Page Title="Collection Assignment" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.CollectionAssignmentForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Collection Assignment</h3>
    <table>
        <tr><td>Customer Code</td><td><asp:TextBox ID="txtCode" runat="server"></asp:TextBox>
            <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td></tr>
        <tr><td>Customer / Contact</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Address</td><td><asp:TextBox ID="txtAddress" runat="server"></asp:TextBox></td></tr>
        <tr><td>Date Assigned</td><td><asp:TextBox ID="txtAssignedDate" runat="server"></asp:TextBox>
            <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtAssignedDate" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Collector</td><td><asp:DropDownList ID="cboUsers" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Status</td><td>
            <asp:DropDownList ID="cboStatus" runat="server">
                <asp:ListItem Value="0" Text="Please Select"></asp:ListItem>
                <asp:ListItem Value="1" Text="Open"></asp:ListItem>
                <asp:ListItem Value="2" Text="On Process"></asp:ListItem>
                <asp:ListItem Value="3" Text="Closed"></asp:ListItem>
            </asp:DropDownList></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnDelete" runat="server" Text="Delete" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnDelete" ConfirmText="Delete this assignment?" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </p>

    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Customer code or contact"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNewBranch" runat="server" Text="New Outgoing Payment" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No assignments.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="id" HeaderText="No." />
            <asp:BoundField DataField="customercode" HeaderText="Customer" />
            <asp:BoundField DataField="customerContactPerson" HeaderText="Name" />
            <asp:BoundField DataField="customerAddress" HeaderText="Address" ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="dtAssign" HeaderText="Date Assigned" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundField DataField="usercd" HeaderText="Collector" />
            <asp:BoundField DataField="stats1" HeaderText="Status" />
        </Columns>
    </asp:GridView>

    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Customer</h5>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server">
                <ContentTemplate>
                    <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                        <Columns>
                            <asp:BoundField DataField="code" HeaderText="Code" />
                            <asp:BoundField DataField="customerName" HeaderText="Name" />
                            <asp:BoundField DataField="U_BilltoAddress" HeaderText="Bill-to Address" ConvertEmptyStringToNull="false" />
                            <asp:CommandField ShowSelectButton="true" />
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btnSearchCustomer" EventName="Click" />
                    <asp:PostBackTrigger ControlID="gvCustomerList" />
                </Triggers>
            </asp:UpdatePanel>
        </div>
    </div>
</asp:Content>
