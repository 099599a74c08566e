<%@ Page Title="Cash Sales List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InvoicePaymentListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transno" HeaderText="Trans. No." />
            <asp:BoundField DataField="invno" HeaderText="Invoice No." />
            <asp:BoundField DataField="orno" HeaderText="OR No." />
            <asp:BoundField DataField="transDate" HeaderText="Date" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNewBranch" runat="server" Text="New" />
</asp:Content>
