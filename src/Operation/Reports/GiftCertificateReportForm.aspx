<%@ Page Title="Gift Certificate Report" MasterPageFile="~/Site.Master" AutoEventWireup="false" EnableEventValidation="false" Inherits="BeldeTix.GiftCertificateReportForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function PrintPreview() {
            var b = ctl('cboBranch');
            var url = 'DailyCertificateReportForm.aspx?b=' + encodeURIComponent(b.value) + '&bn=' + encodeURIComponent(b.options[b.selectedIndex].text) +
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
            <asp:BoundField DataField="transno" HeaderText="Trans. No" />
            <asp:BoundField DataField="isbank" HeaderText="Bank" />
            <asp:BoundField DataField="transCode" HeaderText="Check No" />
            <asp:BoundField DataField="dtCheck" HeaderText="Check Date" />
            <asp:BoundField DataField="payamnt" HeaderText="Amount" />
        </Columns>
    </asp:GridView>
</asp:Content>
