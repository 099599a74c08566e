<%@ Page Title="Reconciliation" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.Reconciliation" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Reconciliation</h3>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="50" CssClass="grid"
        ShowFooter="true" OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No open documents or payments.">
        <Columns>
            <asp:TemplateField HeaderText="">
                <ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="currencyCode" HeaderText="Currency" SortExpression="currencyCode" />
            <asp:BoundField DataField="transno" HeaderText="Document No." SortExpression="transno" />
            <asp:BoundField DataField="transdate" HeaderText="Date" SortExpression="transdate" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundField DataField="deliverydate" HeaderText="Due Date" SortExpression="deliverydate" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundField DataField="totalpaymentdue" HeaderText="Total" SortExpression="totalpaymentdue" DataFormatString="{0:#,##0.00}" />
            <asp:BoundField DataField="amountPaid" HeaderText="Paid" SortExpression="amountPaid" DataFormatString="{0:#,##0.00}" />
            <asp:TemplateField HeaderText="Amount to Apply">
                <ItemTemplate><asp:TextBox ID="txtAmountPaid" runat="server" Text="0" Enabled="false"></asp:TextBox></ItemTemplate>
                <FooterTemplate>Total <asp:TextBox ID="txtReconTotal" runat="server" ReadOnly="true"></asp:TextBox></FooterTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="amountBalance" HeaderText="Balance" SortExpression="amountBalance" DataFormatString="{0:0.00}" />
        </Columns>
    </asp:GridView>
    <asp:Panel ID="ActionPanel" runat="server" style="margin-top: 6px">
        <asp:Button ID="btnModify" runat="server" Text="Reconcile" />
        <asp:Button ID="btnReconcile" runat="server" Text="Save Reconciliation" Enabled="false" />
    </asp:Panel>
</asp:Content>
