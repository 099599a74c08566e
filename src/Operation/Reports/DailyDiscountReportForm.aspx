<%@ Page Title="Discount Report" AutoEventWireup="false" Inherits="BeldeTix.DailyDiscountReportForm" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Discount Report</title>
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
            <h3>Discount Report</h3>
            <div>Branch: <asp:Label ID="lblBranch" runat="server"></asp:Label></div>
            <div>From <asp:Label ID="lblStartDate" runat="server"></asp:Label> to <asp:Label ID="lblEndDate" runat="server"></asp:Label></div>
            <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No records.">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Trans. No" />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="brnme" HeaderText="Branch" />
                    <asp:BoundField DataField="serno" HeaderText="Serial No" />
                    <asp:BoundField DataField="itemnm" HeaderText="Item" />
                    <asp:BoundField DataField="price" HeaderText="Price" />
                    <asp:BoundField DataField="discount" HeaderText="Discount" />
                    <asp:BoundField DataField="usercd" HeaderText="User" />
                    <asp:BoundField DataField="sempnm" HeaderText="Sales Person" />
                    <asp:BoundField DataField="discountApprovedBy" HeaderText="Approved By" />
                </Columns>
            </asp:GridView>
            <p class="noprint"><input type="button" value="Print" onclick="window.print();" /></p>
        </asp:Panel>
    </form>
</body>
</html>
