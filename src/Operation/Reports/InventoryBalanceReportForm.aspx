<%@ Page Title="Inventory Balance Report" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InventoryBalanceReportForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function OpenDetails(brcode, itemCode) {
            window.open('InventoryBalancePopForm.aspx?brcode=' + encodeURIComponent(brcode) + '&itemCode=' + encodeURIComponent(itemCode), '_blank');
        }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div class="criteria">
        Branch <asp:DropDownList ID="cboBranch" runat="server"></asp:DropDownList>
        <asp:Button ID="btnRefresh" runat="server" Text="Refresh" />
        <asp:Button ID="btnPrintPreview" runat="server" Text="Print" OnClientClick="window.print(); return false;" />
    </div>
    <asp:Table ID="tblInventoryBalanceReport" runat="server" CssClass="grid"></asp:Table>
</asp:Content>
