<%@ Page Title="Inventory Balance" AutoEventWireup="false" Inherits="BeldeTix.InventoryBalancePopForm" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Inventory Balance</title>
    <style type="text/css">
        body { font-family: Arial, sans-serif; font-size: 12px; }
        table { border-collapse: collapse; }
        td { padding: 2px 6px; }
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelInvoicePayment" runat="server" Visible="false">
            <asp:Label ID="lblInvoicePayment" runat="server"></asp:Label>
        </asp:Panel>
        <asp:Panel ID="PanelTransferOut" runat="server">
            <asp:Table ID="tblInventoryBalanceReport" runat="server"></asp:Table>
        </asp:Panel>
    </form>
</body>
</html>
