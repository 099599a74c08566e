<%@ Page Title="Inventory Reports" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InventoryReportMenu" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Inventory Reports</h3>
    <ul class="report-menu">
        <li><asp:LinkButton ID="InventoryBalanceReportLink" runat="server">Inventory Balance Report</asp:LinkButton></li>
        <li><asp:LinkButton ID="InventoryBalanceReportperSerialLink" runat="server">Inventory Balance Report per Serial</asp:LinkButton></li>
        <li><asp:LinkButton ID="InventoryBalanceReportperBranchLink" runat="server">Inventory Balance Report per Branch</asp:LinkButton></li>
        <li><asp:LinkButton ID="InventoryBalanceReportperBranchWithAmountLink" runat="server">Inventory Balance Report per Branch (with Amount)</asp:LinkButton></li>
        <li><asp:LinkButton ID="InventoryCountedItemsLink" runat="server">Inventory Counted Items</asp:LinkButton></li>
        <li><asp:LinkButton ID="InventoryDetailsLink" runat="server">Inventory Count per Serial</asp:LinkButton></li>
        <li><asp:LinkButton ID="SearchItemLink" runat="server">Search Item</asp:LinkButton></li>
        <li><asp:LinkButton ID="SearchItemBySerialLink" runat="server">Search Item by Serial</asp:LinkButton></li>
        <li><asp:LinkButton ID="AuditTrailPerSerialLink" runat="server">Audit Trail per Serial</asp:LinkButton></li>
        <li><asp:LinkButton ID="DailyPullOutReportLink" runat="server">Daily Pull-Out Report</asp:LinkButton></li>
        <li><asp:LinkButton ID="DailyExpectedTransferLink" runat="server">Daily Expected Transfer</asp:LinkButton></li>
        <li><asp:LinkButton ID="DeliveyReceiptReportLink" runat="server">Delivery Receipt Report</asp:LinkButton></li>
    </ul>
</asp:Content>
