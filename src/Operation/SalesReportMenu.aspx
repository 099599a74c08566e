<%@ Page Title="Sales Reports" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.SalesReportMenu" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Sales Reports</h3>
    <ul class="report-menu">
        <li><asp:LinkButton ID="SalesReportLink" runat="server">Daily Sales Report</asp:LinkButton></li>
        <li><asp:LinkButton ID="SalesReportperItemLink" runat="server">Sales Report per Item</asp:LinkButton></li>
        <li><asp:LinkButton ID="SalesReportperItemwithSerialLink" runat="server">Sales Report per Item with Serial</asp:LinkButton></li>
        <li><asp:LinkButton ID="SalesReportperBranchLink" runat="server">Sales Report per Branch</asp:LinkButton></li>
        <li><asp:LinkButton ID="SalesReportperBranchWithAmountLink" runat="server">Sales Report per Branch (with Amount)</asp:LinkButton></li>
        <li><asp:LinkButton ID="ExchangeReportLink" runat="server">Daily Exchange Report</asp:LinkButton></li>
        <li><asp:LinkButton ID="ReturnReportLink" runat="server">Daily Return Report</asp:LinkButton></li>
        <li><asp:LinkButton ID="DiscountReportLink" runat="server">Discount Report</asp:LinkButton></li>
        <li><asp:LinkButton ID="CheckTransactionReportLink" runat="server">Check Transaction Report</asp:LinkButton></li>
        <li><asp:LinkButton ID="GiftCertificateReportLink" runat="server">Gift Certificate Report</asp:LinkButton></li>
        <li><asp:LinkButton ID="ChequeForDepositReportLink" runat="server">Cheque for Deposit Report</asp:LinkButton></li>
    </ul>
</asp:Content>
