<%@ Page Title="Pick List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PicklistListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="pnlSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Search by pick list, picker, document or customer"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNewBranch" runat="server" Text="Create New" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No pick lists.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="ID" HeaderText="Pick List No." />
            <asp:BoundField DataField="pickdate" HeaderText="Pick Date" />
            <asp:BoundField DataField="picker" HeaderText="Picker" />
            <asp:BoundField DataField="stat" HeaderText="Status" />
            <asp:BoundField DataField="soNumber" HeaderText="Documents" />
            <asp:BoundField DataField="customer" HeaderText="Customers" />
            <asp:BoundField DataField="remarks" HeaderText="Remarks" />
        </Columns>
    </asp:GridView>
</asp:Content>
