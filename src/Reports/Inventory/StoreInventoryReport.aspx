<%@ Page Title="Store Inventory Report" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.StoreInventoryReport" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchItem'); }
        function HideSearchCustomer() { HidePopup('divSearchItem'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Store Inventory Report</h3>
    <table class="criteria">
        <tr><td>As of</td><td><asp:TextBox ID="txtFromDate" runat="server"></asp:TextBox>
            <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtFromDate" Format="yyyy/MM/dd" /></td></tr>
        <tr><td>Item</td><td><asp:TextBox ID="txtItemName" runat="server" ReadOnly="true"></asp:TextBox>
            <asp:TextBox ID="txtItemCode" runat="server" Text="All" ReadOnly="true"></asp:TextBox>
            <a id="A2" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td></tr>
        <tr><td>Warehouse</td><td><asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList></td></tr>
    </table>
    <p>
        <asp:Button ID="btnsearchPopulate" runat="server" Text="Search" OnClick="btnsearchPopulate_Click" />
        <asp:Button ID="ClearAll" runat="server" Text="Clear" OnClick="ClearAll_Click" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" OnClick="btnPrint_Click" />
    </p>
    <asp:GridView ID="gvlist2" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true" CssClass="grid"
        OnPageIndexChanging="gvlist2_PageIndexChanging" OnSorting="OnSorting" EmptyDataText="No records.">
        <Columns>
            <asp:BoundField DataField="transno" HeaderText="Trans. No" SortExpression="transno" />
            <asp:BoundField DataField="itemcode" HeaderText="Item Code" SortExpression="itemcode" />
            <asp:BoundField DataField="itemname" HeaderText="Item Name" SortExpression="itemname" />
            <asp:BoundField DataField="serialNo" HeaderText="Serial No." SortExpression="serialNo" />
            <asp:BoundField DataField="warehouseName" HeaderText="Warehouse" SortExpression="warehouseName" />
            <asp:BoundField DataField="endQty" HeaderText="Qty" DataFormatString="{0:N2}" SortExpression="endQty" />
            <asp:BoundField DataField="dtAdded" HeaderText="Date Added" SortExpression="dtAdded" />
        </Columns>
    </asp:GridView>

    <div id="divSearchItem" class="modal">
        <div class="modal-content">
            <h5>Search Item</h5>
            <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearch" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server" UpdateMode="Conditional"><ContentTemplate>
                <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                    <Columns>
                        <asp:BoundField DataField="itmcode" HeaderText="Item Code" />
                        <asp:BoundField DataField="itmnme" HeaderText="Item Name" />
                        <asp:CommandField ShowSelectButton="true" />
                    </Columns>
                </asp:GridView>
            </ContentTemplate>
            <Triggers><asp:PostBackTrigger ControlID="gvList" /></Triggers>
            </asp:UpdatePanel>
        </div>
    </div>
</asp:Content>
