<%@ Page Title="Transfer In List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.TransferInListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="pnlSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Search by number or reference"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Panel ID="ActionPanel" runat="server" style="display: inline"></asp:Panel>
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        AllowSorting="true" OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No transfer-ins.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transno" HeaderText="Document No." SortExpression="transno" />
            <asp:BoundField DataField="fromWarehouse" HeaderText="From Warehouse" SortExpression="fromWarehouse" />
            <asp:BoundField DataField="toWarehouse" HeaderText="To Warehouse" SortExpression="toWarehouse" />
            <asp:BoundField DataField="transdate" HeaderText="Date" SortExpression="transdate" />
            <asp:BoundField DataField="ttlqty" HeaderText="Total Qty" SortExpression="ttlqty" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" />
        </Columns>
    </asp:GridView>
</asp:Content>
