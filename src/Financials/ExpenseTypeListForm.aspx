<%@ Page Title="Expense Type List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ExpenseTypeListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Description"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNewBranch" runat="server" Text="New" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No expense types.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="expCode" HeaderText="Code" />
            <asp:BoundField DataField="expDesc" HeaderText="Description" />
            <asp:BoundField DataField="onhold" HeaderText="On Hold" />
        </Columns>
    </asp:GridView>
</asp:Content>
