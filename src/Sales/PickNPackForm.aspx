<%@ Page Title="Pick and Pack Manager" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PickNPackForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .doc .lbl { color: #555; white-space: nowrap; }
        table.grid input[type=text] { width: 70px; }
    </style>
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchCustomerTo() { ShowPopup('divSearchCustomerTo'); }
        function HideSearchCustomerTo() { HidePopup('divSearchCustomerTo'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table id="tblFilter" runat="server" class="doc">
        <tr>
            <td class="lbl">Source Documents</td>
            <td><asp:CheckBox ID="chkSalesOrder" runat="server" Text="Sales Orders" Checked="true" />
                <asp:CheckBox ID="chkReserve" runat="server" Text="A/R Reserve Invoices" /></td>
        </tr>
        <tr>
            <td class="lbl">Delivery Date</td>
            <td>From <asp:TextBox ID="txtDeliveryDateFrom" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDeliveryDateFrom" Format="MM/dd/yyyy" />
                To <asp:TextBox ID="txtDeliveryDateTo" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtDeliveryDateTo" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td class="lbl">Customer</td>
            <td>From <asp:TextBox ID="txtCustomerFrom" runat="server"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a>
                To <asp:TextBox ID="txtCustomerTo" runat="server"></asp:TextBox>
                <a id="lnkSearchCustomer2" runat="server" href="#" class="noloader" onclick="ShowSearchCustomerTo(); return false;">Search</a></td>
        </tr>
        <tr>
            <td class="lbl">Customer Group</td>
            <td><asp:DropDownList ID="cboCustomerGroup" runat="server"></asp:DropDownList></td>
        </tr>
        <tr>
            <td class="lbl">Sales Order No.</td>
            <td><asp:TextBox ID="txtSoNO" runat="server"></asp:TextBox>
                A/R Reserve No. <asp:TextBox ID="txtARNo" runat="server"></asp:TextBox>
                Customer Ref. No. <asp:TextBox ID="txtCustomerRefNo" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td class="lbl">Warehouses</td>
            <td><asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnRowDataBound="OnRowDataBound">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkWrhse" runat="server" /></ItemTemplate></asp:TemplateField>
                    <asp:BoundField DataField="warehouseCode" HeaderText="Code" />
                    <asp:BoundField DataField="warehouseName" HeaderText="Warehouse" />
                </Columns>
            </asp:GridView></td>
        </tr>
        <tr>
            <td></td>
            <td><asp:Button ID="btnOK" runat="server" Text="OK" />
                <asp:Button ID="btnCancel" runat="server" Text="Cancel" /></td>
        </tr>
    </table>

    <table id="tblResult" runat="server" style="display: none; width: 100%">
        <tr><td>
            <asp:Panel ID="pnlSearch" runat="server" DefaultButton="btnSearch">
                <asp:TextBox ID="txtSearch" runat="server" placeholder="Search customer or item"></asp:TextBox>
                <asp:Button ID="btnSearch" runat="server" Text="Search" />
            </asp:Panel>
            <asp:GridView ID="gvSO" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No open lines.">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkItem" runat="server" /></ItemTemplate></asp:TemplateField>
                    <asp:BoundField DataField="customercode" HeaderText="Customer" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
                    <asp:BoundField DataField="customerRefNo" HeaderText="Reference" />
                    <asp:BoundField DataField="transNo" HeaderText="Document No." />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="lineID" HeaderText="Line" />
                    <asp:BoundField DataField="itemcode" HeaderText="Item Code" />
                    <asp:BoundField DataField="itemname" HeaderText="Description" />
                    <asp:BoundField DataField="uomcode" HeaderText="UoM" />
                    <asp:BoundField DataField="itemsperUnit" HeaderText="Items per Unit" />
                    <asp:TemplateField HeaderText="Ordered">
                        <ItemTemplate><asp:Label ID="lblOrderedQty" runat="server" Text='<%# Eval("orderedQty") %>'></asp:Label></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Available">
                        <ItemTemplate>
                            <asp:Label ID="lblAvailableQty" runat="server" Text='<%# Eval("availableQty") %>'></asp:Label>
                            <asp:Label ID="lblInvType" runat="server" Text='<%# Eval("invType") %>' style="display: none"></asp:Label>
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Release">
                        <ItemTemplate><asp:TextBox ID="txtReleaseQty" runat="server" Text='<%# Eval("orderedQty") %>'></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:BoundField DataField="wrhse" HeaderText="Warehouse" />
                    <asp:BoundField DataField="transType" HeaderText="Source" />
                </Columns>
            </asp:GridView>
            <p><asp:Button ID="btnRelease" runat="server" Text="Release" />
                <asp:Button ID="btnReturn" runat="server" Text="Return" />
                <asp:Button ID="btnDone" runat="server" Text="Done" /></p>
        </td></tr>
    </table>

    <div id="divSearchCustomer" class="modal"><div class="modal-content">
        <h5>Customer From</h5>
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

    <div id="divSearchCustomerTo" class="modal"><div class="modal-content">
        <h5>Customer To</h5>
        <asp:UpdatePanel ID="UpdatePanelCustomerTo" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchCustomerTo" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomerTo" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomerTo();" />
            <asp:GridView ID="gvCustomerListTo" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvCustomerListTo" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
