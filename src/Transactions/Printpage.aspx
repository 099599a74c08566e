<%@ Page Title="Print" AutoEventWireup="false" Inherits="BeldeTix.DRPrintPage" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Print</title>
    <style type="text/css">
        body { font-family: Arial, sans-serif; font-size: 12px; }
        .slip td { padding: 2px 8px; }
        .noprint { margin-bottom: 10px; }
        @media print { .noprint { display: none; } }
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <div class="noprint"><input type="button" value="Print" onclick="window.print();" /></div>

        <asp:Panel ID="PanelInvoicePayment" runat="server" Visible="false">
            <h3>Invoice + Payment</h3>
            <asp:Label ID="lblInvoicePayment" runat="server"></asp:Label>
        </asp:Panel>

        <asp:Panel ID="PanelTransferOut" runat="server" Visible="false">
            <h3>Transfer Out Slip</h3>
            <table class="slip">
                <tr><td>Transfer Out No.</td><td><asp:Label ID="lblTransOutNo" runat="server"></asp:Label></td>
                    <td>Date</td><td><asp:Label ID="lblTransOutDate" runat="server"></asp:Label></td></tr>
                <tr><td>From</td><td><asp:Label ID="lblTransOutFrom" runat="server"></asp:Label></td>
                    <td>To</td><td><asp:Label ID="lblTransOutTo" runat="server"></asp:Label></td></tr>
                <tr><td>No. of Boxes</td><td><asp:Label ID="lblTransOutBox" runat="server"></asp:Label></td>
                    <td>Total Qty</td><td><asp:Label ID="lblTransOutTotal" runat="server"></asp:Label></td></tr>
                <tr><td>Remarks</td><td colspan="3"><asp:Label ID="lblTransOutRemarks" runat="server"></asp:Label></td></tr>
            </table>
            <asp:Table ID="tblDetails" runat="server" CssClass="slip" Width="100%"></asp:Table>
        </asp:Panel>

        <asp:Panel ID="PanelExchange" runat="server" Visible="false">
            <h3>Exchange</h3>
            <table class="slip">
                <tr><td>Customer</td><td><asp:Label ID="lblCustomer" runat="server"></asp:Label></td>
                    <td>Contact No.</td><td><asp:Label ID="lblContact" runat="server"></asp:Label></td></tr>
                <tr><td>Date of Original Purchase</td><td><asp:Label ID="lblDtOrigPurchase" runat="server"></asp:Label></td>
                    <td>Amount</td><td><asp:Label ID="lblAmount" runat="server"></asp:Label></td></tr>
                <tr><td>Item</td><td><asp:Label ID="lblItemDesc" runat="server"></asp:Label></td>
                    <td>Serial No.</td><td><asp:Label ID="lblSerialNo" runat="server"></asp:Label></td></tr>
            </table>
            <asp:Table ID="tblExchangeDetails" runat="server" CssClass="slip" Width="100%"></asp:Table>
        </asp:Panel>
    </form>
</body>
</html>
