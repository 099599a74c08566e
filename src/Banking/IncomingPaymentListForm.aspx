<%@ Page Title="Incoming Payment List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.IncomingPaymentListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Document no., customer code or name"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
    </asp:Panel>
    <asp:Panel ID="ActionPanel" runat="server" style="margin-top: 6px"></asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="20" CssClass="grid"
        OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No incoming payments.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transno" HeaderText="Document No." SortExpression="transno" />
            <asp:BoundField DataField="transdate" HeaderText="Date" SortExpression="transdate" />
            <asp:BoundField DataField="customer" HeaderText="Customer" SortExpression="customer" />
            <asp:BoundField DataField="totalPaymentDue" HeaderText="Amount Paid" SortExpression="totalPaymentDue" />
            <asp:BoundField DataField="docType" HeaderText="Type" SortExpression="docType" />
            <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" />
            <asp:BoundField DataField="approvalStat" HeaderText="Approval" SortExpression="approvalStat" />
        </Columns>
    </asp:GridView>
</asp:Content>
