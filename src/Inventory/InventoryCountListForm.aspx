<%@ Page Title="Inventory Count List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InventoryCountListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <p><asp:Button ID="btnNewBranch" runat="server" Text="Inventory Count per Branch" /></p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No inventory counts.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transno" HeaderText="Document No." />
            <asp:BoundField DataField="Code" HeaderText="Branch" />
            <asp:BoundField DataField="Branch Name" HeaderText="Branch Name" />
            <asp:BoundField DataField="transdate" HeaderText="Date" />
        </Columns>
    </asp:GridView>
</asp:Content>
