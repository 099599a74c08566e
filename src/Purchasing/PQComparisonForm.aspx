<%@ Page Title="Purchase Quotation Comparison" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PQComparisonForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowEditPop() { }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>Item</td><td><asp:TextBox ID="txtItemCode" runat="server"></asp:TextBox>
                <a href="#" class="noloader" onclick="ShowSearchItem(); return false;">Search</a>
                <asp:TextBox ID="txtDescription" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        <tr><td>Purchase Request</td><td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox>
                Line <asp:TextBox ID="txtLineID" runat="server" Width="60"></asp:TextBox>
                Department <asp:TextBox ID="txtDepartment" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        <tr><td>Vendor</td><td><asp:TextBox ID="txtVendorCode" runat="server"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td></tr>
    </table>
    <p>
        <asp:Button ID="btnFilter" runat="server" Text="Compare" />
        <asp:Button ID="btnClear" runat="server" Text="Clear" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No open quotations for this request line.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:CheckBox ID="chkPQ" runat="server" />
                    <asp:Label ID="lblLineID" runat="server" Text='<%# Eval("lineID") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="vendorCode" HeaderText="Vendor" />
            <asp:BoundField DataField="vendorName" HeaderText="Vendor Name" />
            <asp:BoundField DataField="transNo" HeaderText="Quotation No." />
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itemnm" HeaderText="Description" />
            <asp:BoundField DataField="qty" HeaderText="Quantity" />
            <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
            <asp:BoundField DataField="uprice" HeaderText="Unit Price" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="discount" HeaderText="Discount %" />
            <asp:BoundField DataField="taxCode" HeaderText="Tax Code" />
            <asp:BoundField DataField="lineTotal" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="lineCurrency" HeaderText="Currency" />
        </Columns>
    </asp:GridView>
    <p><asp:Button ID="btnApplyChanges" runat="server" Text="Create Purchase Order from the Selected Quotation" /></p>

    <%-- vendor search (ShowSearchCustomer) --%>
    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Vendor</h5>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
                    <asp:BoundField DataField="paymentTerms" HeaderText="Payment Terms" />
                    <asp:BoundField DataField="currencyCode" HeaderText="Currency" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- item search over open purchase request lines (ShowSearchItem) --%>
    <div id="divSearchItem" class="modal">
        <div class="modal-content">
            <h5>Search Item</h5>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="lineID" HeaderText="Line" />
                    <asp:BoundField DataField="transNo" HeaderText="Purchase Request" />
                    <asp:BoundField DataField="department" HeaderText="Department" />
                    <asp:BoundField DataField="itmcode" HeaderText="Item Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Description" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>
</asp:Content>
