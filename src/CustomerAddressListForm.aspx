<%@ Page Title="Customer Addresses" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.CustomerAddressListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:DropDownList ID="cboAdresType" runat="server" Enabled="false">
            <asp:ListItem Value="B" Text="Bill To"></asp:ListItem>
            <asp:ListItem Value="S" Text="Ship To"></asp:ListItem>
        </asp:DropDownList>
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Address"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No addresses.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="Address" HeaderText="Address" />
            <asp:BoundField DataField="Street" HeaderText="Street" />
            <asp:BoundField DataField="Block" HeaderText="Block" />
            <asp:BoundField DataField="ZipCode" HeaderText="Zip Code" />
            <asp:BoundField DataField="City" HeaderText="City" />
            <asp:BoundField DataField="Country" HeaderText="Country" />
            <asp:BoundField DataField="State" HeaderText="State" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNew" runat="server" Text="New" />
    <asp:Button ID="btnBack" runat="server" Text="Back" />
</asp:Content>
