<%@ Page Title="Daily Sales Report" MasterPageFile="~/Site.Master" AutoEventWireup="false" EnableEventValidation="false" Inherits="BeldeTix.SaleReportForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function PrintPreview() {
            var b = ctl('cboBranch');
            var url = 'DailySalesReportForm.aspx?b=' + encodeURIComponent(b.value) + '&bn=' + encodeURIComponent(b.options[b.selectedIndex].text) +
                '&s=' + encodeURIComponent(ctl('txtStartDate').value) + '&e=' + encodeURIComponent(ctl('txtEndDate').value);
            window.open(url, '_blank');
            return false;
        }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div class="criteria">
        Branch <asp:DropDownList ID="cboBranch" runat="server"></asp:DropDownList>
        From <asp:TextBox ID="txtStartDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="txtStartDate_CalendarExtender" runat="server" TargetControlID="txtStartDate" Format="MM/dd/yyyy" />
        To <asp:TextBox ID="txtEndDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="txtEndDate_CalendarExtender" runat="server" TargetControlID="txtEndDate" Format="MM/dd/yyyy" />
        <asp:Button ID="btnRefresh" runat="server" Text="Refresh" />
        <asp:Button ID="btnPrintPreview" runat="server" Text="Print Preview" OnClientClick="return PrintPreview();" />
        <asp:Button ID="btnExport" runat="server" Text="Export to Excel" OnClick="ExportToExcel" CssClass="noloader" />
    </div>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Print" />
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
            <asp:GridView ID="gripPay" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No payments.">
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
</asp:Content>
