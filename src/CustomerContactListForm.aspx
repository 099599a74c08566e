<%@ Page Title="Customer Contacts" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.CustomerContactListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Code or name"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No contacts.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="contactID" HeaderText="ID" />
            <asp:BoundField DataField="name" HeaderText="Name" />
            <asp:BoundField DataField="title" HeaderText="Title" />
            <asp:BoundField DataField="position" HeaderText="Position" />
            <asp:BoundField DataField="tel1" HeaderText="Tel. No." />
            <asp:BoundField DataField="tel2" HeaderText="Tel. No. 2" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNew" runat="server" Text="New" />
    <asp:Button ID="btnBack" runat="server" Text="Back" />
</asp:Content>
