<%@ Page Title="Dispatch Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.DispatchForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .doc .lbl { color: #555; white-space: nowrap; }
        .gvText { border: none; background: transparent; }
        .gvTextEdit { border: 1px solid #999; background: #fff; }
    </style>
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowForApproval() { ShowPopup('divForApproval'); }
        function HideForApproval() { HidePopup('divForApproval'); }
        function confirmLineDelete(link, uniqueId) { return confirm('Delete this line?'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc">
        <tr>
            <td class="lbl">Driver</td>
            <td><asp:TextBox ID="txtDriver" runat="server"></asp:TextBox></td>
            <td class="lbl">Document No.</td>
            <td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox>
                <asp:Label ID="lblStatus" runat="server"></asp:Label>
                <asp:Label ID="lblApprovalStatus" runat="server"></asp:Label>
                <asp:Label ID="lblAddedByUser" runat="server" style="display: none"></asp:Label></td>
        </tr>
        <tr>
            <td class="lbl">Plate No.</td>
            <td><asp:TextBox ID="txtPlate" runat="server"></asp:TextBox></td>
            <td class="lbl">Posting Date</td>
            <td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td></td><td></td>
            <td class="lbl">Delivery Date</td>
            <td><asp:TextBox ID="txtDeliveryDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDeliveryDate" Format="MM/dd/yyyy" /></td>
        </tr>
    </table>

    <p>
        <asp:Button ID="btnAddItem" runat="server" Text="Add Delivery / Transfer" OnClientClick="ShowSearchItem(); return false;" />
        Delivery No. <asp:TextBox ID="txtDrNo" runat="server"></asp:TextBox>
        <asp:Button ID="btnAddItemByDrNo" runat="server" Text="Add" />
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnRowDataBound="OnRowDataBound">
        <Columns>
            <asp:TemplateField HeaderText="Customer">
                <ItemTemplate>
                    <asp:Label ID="lblLid" runat="server" Text='<%# Eval("lid") %>' style="display: none"></asp:Label>
                    <%# Eval("customercode") %>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="deltransno" HeaderText="Document No." />
            <asp:BoundField DataField="customerName" HeaderText="Name" />
            <asp:TemplateField HeaderText="Address">
                <ItemTemplate>
                    <asp:Label ID="lblAddress" runat="server" Text='<%# Eval("address") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtAddress" runat="server" Text='<%# Eval("address") %>' Width="250px"></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Amount Collected">
                <ItemTemplate><asp:TextBox ID="txtAmountCollected" runat="server" Text='<%# Eval("amountCollected") %>'></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord" CommandArgument='<%# Eval("lid") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="customerrefNo" HeaderText="Reference" />
        </Columns>
    </asp:GridView>
    <asp:GridView ID="gvInvoiceSchedule" runat="server" Visible="false"></asp:GridView>

    <p>Remarks<br /><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Width="400px"></asp:TextBox></p>

    <asp:Panel ID="ActionPanel" runat="server">
        <asp:Button ID="btnEdit" runat="server" Text="Edit" Visible="false" />
        <asp:Button ID="btnSaveAsDraft" runat="server" Text="Save as Draft" OnClientClick="ShowLoader();" />
        <asp:Button ID="btnPost" runat="server" Text="Post" OnClientClick="ShowLoader();" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close Document" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" onclick="ToggleDropdown('ulPrint');">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu" style="left: 0; right: auto"></ul>
        </span>
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </asp:Panel>

    <%-- driver (customer) search --%>
    <div id="divSearchCustomer" class="modal"><div class="modal-content">
        <h5>Search</h5>
        <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvCustomerList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- deliveries and transfers not yet dispatched --%>
    <div id="divSearchItem" class="modal"><div class="modal-content">
        <h5>Search Delivery / Transfer</h5>
        <asp:UpdatePanel ID="UpdatePanelItem" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                    <asp:BoundField DataField="transNo" HeaderText="Document No." />
                    <asp:BoundField DataField="refno" HeaderText="Reference" />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="customername" HeaderText="Customer" />
                    <asp:BoundField DataField="address" HeaderText="Address" />
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnSelect" runat="server" Text="Add Selected" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnSelect" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- approval request --%>
    <div id="divForApproval" class="modal"><div class="modal-content">
        <h5>This document needs approval</h5>
        Remarks<br />
        <asp:TextBox ID="txtApprovalRemarks" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox>
        <p><asp:Button ID="btnForApproval" runat="server" Text="Send for Approval" />
            <input type="button" value="Cancel" onclick="HideForApproval();" /></p>
    </div></div>
</asp:Content>
