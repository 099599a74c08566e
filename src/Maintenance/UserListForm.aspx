<%@ Page Title="User Setup" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.UserListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="User code, name or department"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNewBranch" runat="server" Text="Create New" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No users found.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="usercd" HeaderText="User Code" />
            <asp:BoundField DataField="usernm" HeaderText="User Name" />
            <asp:BoundField DataField="brnme" HeaderText="Branch" />
            <asp:BoundField DataField="departmentname" HeaderText="Department" />
            <asp:BoundField DataField="admin" HeaderText="Admin" />
            <asp:BoundField DataField="inactive" HeaderText="Inactive" />
        </Columns>
    </asp:GridView>
</asp:Content>
