<%@ Page Title="Daily Sales Report" AutoEventWireup="false" Inherits="BeldeTix.DailySalesReportForm" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Daily Sales Report</title>
    <style type="text/css">
        body { font-family: Arial, sans-serif; font-size: 12px; }
        table.grid { border-collapse: collapse; width: 100%; }
        table.grid th, table.grid td { border: 1px solid #999; padding: 2px 4px; }
        @media print { .noprint { display: none; } }
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTransferOut" runat="server" Visible="false">
            <h3>Daily Sales Report</h3>
            <div>Branch: <asp:Label ID="lblBranch" runat="server"></asp:Label></div>
            <div>From <asp:Label ID="lblStartDate" runat="server"></asp:Label> to <asp:Label ID="lblEndDate" runat="server"></asp:Label></div>
            <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No records.">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Trans. No" />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="invNo" HeaderText="Invoice No" />
                    <asp:BoundField DataField="orNo" HeaderText="OR No" />
                    <asp:BoundField DataField="sempnm" HeaderText="Sales Person" />
                    <asp:BoundField DataField="amntpaid" HeaderText="Amount Paid" />
                    <asp:BoundField DataField="serno" HeaderText="Serial No" />
                    <asp:BoundField DataField="itemnm" HeaderText="Item" />
                    <asp:BoundField DataField="price" HeaderText="Price" />
                    <asp:BoundField DataField="discount" HeaderText="Discount" />
                    <asp:BoundField DataField="payType" HeaderText="Pay Type" />
                </Columns>
            </asp:GridView>
            <table class="totals">
                <tr><td>
                    <asp:GridView ID="gripPay" runat="server" AutoGenerateColumns="false" CssClass="grid">
                        <Columns>
                            <asp:BoundField DataField="paynm" HeaderText="Payment" />
                            <asp:BoundField DataField="payamnt" HeaderText="Amount" ItemStyle-HorizontalAlign="Right" />
                        </Columns>
                    </asp:GridView>
                </td><td>
                    <div>Total Cash: <asp:Label ID="lblTotalCash" runat="server"></asp:Label></div>
                    <div>Total Other: <asp:Label ID="lblTotalOther" runat="server"></asp:Label></div>
                    <div>Total Sales: <asp:Label ID="lblTotalSales" runat="server"></asp:Label></div>
                </td></tr>
            </table>
            <p class="noprint"><input type="button" value="Print" onclick="window.print();" /></p>
        </asp:Panel>
    </form>
</body>
</html>
