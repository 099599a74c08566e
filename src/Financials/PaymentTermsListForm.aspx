<%@ Page Title="Payment Terms List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PaymentTermsListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Code or due date basis"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNewItem" runat="server" Text="New" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No payment terms.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="paymentTypeCode" HeaderText="Code" />
            <asp:BoundField DataField="DueDateBasedOn" HeaderText="Due Date Based On" />
            <asp:BoundField DataField="StartMonths" HeaderText="Start (months)" />
            <asp:BoundField DataField="StartDays" HeaderText="Start (days)" />
            <asp:BoundField DataField="NoOfInstallments" HeaderText="Installments" />
        </Columns>
    </asp:GridView>
</asp:Content>
