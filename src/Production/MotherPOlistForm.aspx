<%@ Page Title="Parent Production List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.MotherPOListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="ActionPanel" runat="server"></asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        AllowSorting="true" OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No parent production orders.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="docEntry" HeaderText="Document No." SortExpression="docEntry" />
            <asp:BoundField DataField="productionDate" HeaderText="Production Date" SortExpression="productionDate" />
            <asp:BoundField DataField="productionDueDate" HeaderText="Due Date" SortExpression="productionDueDate" />
            <asp:BoundField DataField="plant" HeaderText="Plant" SortExpression="plant" />
            <asp:BoundField DataField="shift" HeaderText="Shift" SortExpression="shift" />
            <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" />
        </Columns>
    </asp:GridView>
</asp:Content>
