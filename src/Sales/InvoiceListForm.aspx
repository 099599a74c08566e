<%@ Page Title="Invoice List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InvoiceListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="pnlSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Search by number, customer or reference"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Panel ID="ActionPanel" runat="server" style="display: inline"></asp:Panel>
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        AllowSorting="true" OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No A/R invoices.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transNo" HeaderText="Document No." SortExpression="transNo" />
            <asp:BoundField DataField="transdate" HeaderText="Date" SortExpression="transdateSort" />
            <asp:BoundField DataField="customer" HeaderText="Customer" SortExpression="customer" />
            <asp:BoundField DataField="totalPaymentDue" HeaderText="Total Payment Due" SortExpression="totalPaymentDueSort" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="amountPaid" HeaderText="Amount Paid" SortExpression="amountPaidSort" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="amountBalance" HeaderText="Balance" SortExpression="amountBalanceSort" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" />
            <asp:BoundField DataField="approvalStat" HeaderText="Approval" SortExpression="approvalStat" />
        </Columns>
    </asp:GridView>
</asp:Content>
