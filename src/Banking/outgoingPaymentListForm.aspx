<%@ Page Title="Outgoing Payment List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.OutgoingPaymentListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Document no., vendor code or name"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNewBranch" runat="server" Text="Create New" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No outgoing payments.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transno" HeaderText="Document No." />
            <asp:BoundField DataField="transdate" HeaderText="Date" />
            <asp:BoundField DataField="vendorName" HeaderText="Vendor" />
            <asp:BoundField DataField="totalPaymentDue" HeaderText="Amount Paid" DataFormatString="{0:#,##0.00}" />
        </Columns>
    </asp:GridView>
</asp:Content>
