<%@ Page Title="Inventory Aging" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InventoryAging" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Inventory Aging</h3>
    <div class="criteria">
        Warehouse <asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList>
        Item Group <asp:DropDownList ID="cboItemgroup" runat="server"></asp:DropDownList>
        <asp:Button ID="btnOk" runat="server" Text="OK" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" OnClick="btnPrint_Click" />
    </div>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true" CssClass="grid"
        OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="itmnme" HeaderText="Item" SortExpression="itmnme" />
            <asp:BoundField DataField="qty" HeaderText="Qty" SortExpression="qty" />
            <asp:BoundField DataField="description" HeaderText="Item Group" SortExpression="description" />
            <asp:BoundField DataField="serialNo" HeaderText="Serial No." SortExpression="serialNo" />
            <asp:BoundField DataField="warehouseName" HeaderText="Warehouse" SortExpression="warehouseName" />
            <asp:BoundField DataField="dtAdded" HeaderText="Date Added" SortExpression="dtAdded" />
            <asp:BoundField DataField="Age" HeaderText="Age (days)" SortExpression="Age" />
        </Columns>
    </asp:GridView>
</asp:Content>
