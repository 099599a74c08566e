<%@ Page Title="A/P Invoice List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.APInvoiceListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Button ID="btnNewBranch" runat="server" Text="New A/P Invoice" />
    <br /><br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No A/P invoice found.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transno" HeaderText="Document No." />
            <asp:BoundField DataField="referrenceNo" HeaderText="Reference No." />
            <asp:BoundField DataField="transDate" HeaderText="Date" />
            <asp:BoundField DataField="totaldue" HeaderText="Total Due" ItemStyle-HorizontalAlign="Right" />
        </Columns>
    </asp:GridView>
</asp:Content>
