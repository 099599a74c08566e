<%@ Page Title="Deposit List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.DepositListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <p><asp:Button ID="btnNewBranch" runat="server" Text="Create New" /></p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No deposits.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transno" HeaderText="Document No." />
            <asp:BoundField DataField="transdate" HeaderText="Date" />
            <asp:BoundField DataField="bankName" HeaderText="Bank" />
            <asp:BoundField DataField="totalPaymentDue" HeaderText="Amount" DataFormatString="{0:#,##0.00}" />
        </Columns>
    </asp:GridView>
</asp:Content>
