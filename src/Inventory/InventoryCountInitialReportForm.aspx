<%@ Page Title="Inventory Count Initial Report" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InventoryCountInitialReportForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">.popup { background: #fff; border: 1px solid #999; padding: 12px; }</style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <p>
        <asp:Button ID="btnPrintPreview" runat="server" Text="Print Preview" OnClientClick="window.print(); return false;" />
        <asp:Button ID="btnPost" runat="server" Text="Post Inventory Count" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbes" runat="server" TargetControlID="btnPost" ConfirmText="Post this inventory count?" />
        <ajaxToolkit:ModalPopupExtender ID="mpes" runat="server" TargetControlID="btnYess" PopupControlID="pnlPopups" CancelControlID="btnNos" BackgroundCssClass="modal" />
        <asp:Button ID="btnExport" runat="server" Text="Export to Excel" CssClass="noloader" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>
    <asp:Table ID="tblInventoryBalanceReport" runat="server" CssClass="grid">
        <asp:TableHeaderRow>
            <asp:TableHeaderCell>Item Code</asp:TableHeaderCell>
            <asp:TableHeaderCell>Description</asp:TableHeaderCell>
            <asp:TableHeaderCell>In Stock</asp:TableHeaderCell>
            <asp:TableHeaderCell>Counted</asp:TableHeaderCell>
            <asp:TableHeaderCell>Variance</asp:TableHeaderCell>
        </asp:TableHeaderRow>
    </asp:Table>
    <asp:Panel ID="pnlPopups" runat="server" CssClass="popup" style="display: none">
        <asp:Button ID="btnYess" runat="server" Text="Yes" /> <asp:Button ID="btnNos" runat="server" Text="No" />
    </asp:Panel>
</asp:Content>
