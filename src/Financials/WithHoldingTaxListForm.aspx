<%@ Page Title="Withholding Tax List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.WithHoldingTaxListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Code, name or account"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNew" runat="server" Text="New" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No withholding tax codes.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="code" HeaderText="Code" />
            <asp:BoundField DataField="Name" HeaderText="Name" />
            <asp:BoundField DataField="category" HeaderText="Category" />
            <asp:BoundField DataField="rate" HeaderText="Rate (%)" />
            <asp:BoundField DataField="account" HeaderText="Account" />
        </Columns>
    </asp:GridView>
</asp:Content>
