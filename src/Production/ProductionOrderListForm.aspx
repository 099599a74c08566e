<%@ Page Title="Production Order List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ProductionOrderListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <p><asp:Button ID="btnNewBranch" runat="server" Text="Create New" /></p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No production orders.">
        <Columns>
            <asp:BoundField DataField="transno" HeaderText="Document No." />
            <asp:BoundField DataField="transdate" HeaderText="Date" />
            <asp:BoundField DataField="productNo" HeaderText="Product No." />
            <asp:BoundField DataField="itmnme" HeaderText="Product" />
            <asp:BoundField DataField="productionStat" HeaderText="Status" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
</asp:Content>
