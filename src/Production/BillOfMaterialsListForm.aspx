<%@ Page Title="Bill of Materials List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.BillOfMaterialsListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="pnlSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Search by product, name or type"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNewBranch" runat="server" Text="Create New" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No bills of materials.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="productNo" HeaderText="Product No." />
            <asp:BoundField DataField="bomName" HeaderText="BOM Name" />
            <asp:BoundField DataField="bomType" HeaderText="BOM Type" />
        </Columns>
    </asp:GridView>
</asp:Content>
