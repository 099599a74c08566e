<%@ Page Title="Inventory Counted Items" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InventoryCountedItemsReportForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div class="criteria">
        Count No. <asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox>
        <asp:Button ID="btnRefresh" runat="server" Text="Refresh" />
        <asp:Button ID="btnPrintPreview" runat="server" Text="Print" OnClientClick="window.print(); return false;" />
    </div>
    <asp:Table ID="tblInventoryBalanceReport" runat="server" CssClass="grid"></asp:Table>
</asp:Content>
