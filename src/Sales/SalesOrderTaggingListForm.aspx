<%@ Page Title="Sales Order Tagging" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.SalesOrderTaggingListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="pnlSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Search by number, customer or status"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Panel ID="ActionPanel" runat="server" style="display: inline"></asp:Panel>
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="50"
        AllowSorting="true" OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" OnRowDataBound="OnRowDataBound"
        EmptyDataText="No open documents.">
        <Columns>
            <asp:TemplateField HeaderText="For Picking">
                <ItemTemplate>
                    <asp:DropDownList ID="cboPick" runat="server">
                        <asp:ListItem Value="N" Text="No"></asp:ListItem>
                        <asp:ListItem Value="Y" Text="Yes"></asp:ListItem>
                    </asp:DropDownList>
                    <asp:Label ID="lblPick" runat="server" Text='<%# Eval("U_ForPicking") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="transNo" HeaderText="Document No." SortExpression="transNo" />
            <asp:BoundField DataField="Document" HeaderText="Document" SortExpression="Document" />
            <asp:BoundField DataField="transdate" HeaderText="Date" SortExpression="transdate" />
            <asp:BoundField DataField="customer" HeaderText="Customer" SortExpression="customer" />
            <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" />
            <asp:BoundField DataField="totalPaymentDue" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="amountPaid" HeaderText="Paid" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="amountBalance" HeaderText="Balance" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="approvalStat" HeaderText="Approval" />
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkTransno" runat="server" Text='<%# Eval("transNo") %>' OnClick="RedirectToDocument"
                        CommandArgument='<%# Eval("transNo") + ";" + Eval("Document") %>' CssClass="noloader"></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:CommandField ShowSelectButton="true" SelectText="Open Order" />
        </Columns>
    </asp:GridView>
</asp:Content>
