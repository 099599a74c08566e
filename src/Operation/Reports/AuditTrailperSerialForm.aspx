<%@ Page Title="Audit Trail per Serial" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.AuditTrailPerSerialForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div class="criteria">
        Serial No. <asp:TextBox ID="txtItem" runat="server"></asp:TextBox>
        <asp:Button ID="btnRefresh" runat="server" Text="Refresh" />
        <asp:Button ID="btnPrintPreview" runat="server" Text="Print" OnClientClick="window.print(); return false;" />
    </div>
    <asp:Table ID="tblInventoryBalanceReport" runat="server" CssClass="grid"></asp:Table>
</asp:Content>
