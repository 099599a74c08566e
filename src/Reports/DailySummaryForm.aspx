<%@ Page Title="Daily Summary" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.DailySummaryForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Daily Summary</h3>
    <table class="criteria">
        <tr><td>Report</td><td><asp:DropDownList ID="ddlType" runat="server">
            <asp:ListItem Value="sumSales" Text="Daily Sales"></asp:ListItem>
            <asp:ListItem Value="sumTax" Text="Tax and Service"></asp:ListItem>
            <asp:ListItem Value="sumTenderTotals" Text="Tenders Total"></asp:ListItem>
            <asp:ListItem Value="FinancialTemp" Text="Financial"></asp:ListItem>
            <asp:ListItem Value="HourlyPMIXTemp" Text="Hourly Product Mix"></asp:ListItem>
            <asp:ListItem Value="DaypartPMIXTemp" Text="Daypart Product Mix"></asp:ListItem>
        </asp:DropDownList></td></tr>
        <tr><td>Branch</td><td><asp:DropDownList ID="ddlBranch" runat="server"></asp:DropDownList></td></tr>
        <tr><td>From</td><td><asp:TextBox ID="txtFrom" runat="server"></asp:TextBox>
            <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtFrom" Format="yyyy/MM/dd" /></td></tr>
        <tr><td>To</td><td><asp:TextBox ID="txtTo" runat="server"></asp:TextBox>
            <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtTo" Format="yyyy/MM/dd" /></td></tr>
    </table>
    <p><asp:Button ID="btnPrintReportForm" runat="server" Text="Print" /></p>
    <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
</asp:Content>
