<%@ Page Title="Equipment Cards" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.EquipmentCardListForm" %>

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
            <asp:BoundField DataField="insID" HeaderText="ID" />
            <asp:BoundField DataField="manufSN" HeaderText="Mfr. Serial No." />
            <asp:BoundField DataField="internalSN" HeaderText="Serial No." />
            <asp:BoundField DataField="itemCode" HeaderText="Item Code" />
            <asp:BoundField DataField="itemName" HeaderText="Item Name" />
            <asp:BoundField DataField="custmrName" HeaderText="Customer" />
            <asp:BoundField DataField="status" HeaderText="Status" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNewBranch" runat="server" Text="New" />
</asp:Content>
