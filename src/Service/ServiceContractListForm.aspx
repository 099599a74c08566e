<%@ Page Title="Service Contract List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ServiceContractListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <p>
        <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:BoundField DataField="contractID" HeaderText="Contract No." />
            <asp:BoundField DataField="CstmrCode" HeaderText="Customer" />
            <asp:BoundField DataField="CstmrName" HeaderText="Name" />
            <asp:BoundField DataField="Descriptio" HeaderText="Description" />
            <asp:BoundField DataField="status" HeaderText="Status" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNewBranch" runat="server" Text="New" />
</asp:Content>
