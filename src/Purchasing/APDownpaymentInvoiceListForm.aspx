<%@ Page Title="A/P Down Payment Invoice List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.APDownPaymentInvoiceListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="pnlSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Document no. or vendor"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNewBranch" runat="server" Text="New A/P Down Payment Invoice" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No A/P down payment invoice found.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transno" HeaderText="Document No." />
            <asp:BoundField DataField="transdate" HeaderText="Date" />
            <asp:BoundField DataField="vendorName" HeaderText="Vendor" />
            <asp:BoundField DataField="totalPaymentDue" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="amountPaid" HeaderText="Paid" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="amountBalance" HeaderText="Balance" ItemStyle-HorizontalAlign="Right" />
        </Columns>
    </asp:GridView>
</asp:Content>
