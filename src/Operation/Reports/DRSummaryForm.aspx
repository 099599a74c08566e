<%@ Page Title="Delivery Receipt Summary" AutoEventWireup="false" Inherits="BeldeTix.DRSummaryForm" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Delivery Receipt Summary</title>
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
            <h3>Delivery Receipt Summary</h3>
            <div>Branch: <asp:Label ID="lblBranch" runat="server"></asp:Label></div>
            <div>From <asp:Label ID="lblStartDate" runat="server"></asp:Label> to <asp:Label ID="lblEndDate" runat="server"></asp:Label></div>
            <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No records.">
                <Columns>
                    <asp:BoundField DataField="transno" HeaderText="Trans. No" />
                    <asp:BoundField DataField="transDate" HeaderText="Date" />
                    <asp:BoundField DataField="Origin" HeaderText="Origin" />
                    <asp:BoundField DataField="qty" HeaderText="Qty" />
                    <asp:BoundField DataField="nobox" HeaderText="No. of Boxes" />
                    <asp:BoundField DataField="remarks" HeaderText="Remarks" />
                </Columns>
            </asp:GridView>
            <p class="noprint"><input type="button" value="Print" onclick="window.print();" /></p>
        </asp:Panel>
    </form>
</body>
</html>
