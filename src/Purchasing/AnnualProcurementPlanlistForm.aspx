<%@ Page Title="Annual Procurement Plan List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.AnnualProcurementPlanListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Button ID="btnNewBranch" runat="server" Text="New Annual Procurement Plan" />
    <asp:Button ID="btnPrint" runat="server" Text="Print" Visible="false" />
    <br /><br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No procurement plan found.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transNo" HeaderText="Document No." />
            <asp:BoundField DataField="transdate" HeaderText="Date" />
            <asp:BoundField DataField="budgetYear" HeaderText="Budget Year" />
            <asp:BoundField DataField="totalPaymentDue" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="stat" HeaderText="Status" />
        </Columns>
    </asp:GridView>
</asp:Content>
