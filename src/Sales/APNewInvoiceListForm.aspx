<%@ Page Title="A/P Invoice List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.APNewInvoiceListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="pnlSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Document no., vendor or ref. no."></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Panel ID="ActionPanel" runat="server" style="display: inline"></asp:Panel>
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20" AllowSorting="true"
        OnPageIndexChanging="OnPageIndexChanging" OnSorting="OnSorting" EmptyDataText="No A/P invoice found.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transNo" HeaderText="Document No." SortExpression="transNo" />
            <asp:BoundField DataField="transdate" HeaderText="Date" SortExpression="transdate" />
            <asp:BoundField DataField="vendorName" HeaderText="Vendor" SortExpression="vendorName" />
            <asp:BoundField DataField="totalPaymentDue" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="amountPaid" HeaderText="Paid" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="amountBalance" HeaderText="Balance" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" />
            <asp:BoundField DataField="approvalStat" HeaderText="Approval" />
        </Columns>
    </asp:GridView>
</asp:Content>
