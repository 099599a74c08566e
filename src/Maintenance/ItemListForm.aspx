<%@ Page Title="Item List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ItemListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Code, name or manufacturer"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnCreateNewTop" runat="server" Text="New" />
        <asp:Button ID="btnPrintTop" runat="server" Text="Print" Visible="false" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" OnSorting="OnSorting" EmptyDataText="No items.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="sempcd" HeaderText="Item Code" SortExpression="sempcd" />
            <asp:BoundField DataField="sempnm" HeaderText="Description" SortExpression="sempnm" />
            <asp:BoundField DataField="groupName" HeaderText="Item Group" SortExpression="groupName" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNewBranch" runat="server" Text="New" />
    <asp:Button ID="btnPrint" runat="server" Text="Print" Visible="false" />
</asp:Content>
