<%@ Page Title="Purchase Order Report" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PurchaseOrderReportForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Purchase Order Report</h3>
    <div class="criteria">
        From <asp:TextBox ID="txtFromDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtFromDate" Format="yyyy/MM/dd" />
        To <asp:TextBox ID="txtToDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtToDate" Format="yyyy/MM/dd" />
        Type <asp:DropDownList ID="cboDocType" runat="server">
            <asp:ListItem Value="" Text=""></asp:ListItem>
            <asp:ListItem Value="All" Text="All"></asp:ListItem>
            <asp:ListItem Value="Item" Text="Item"></asp:ListItem>
            <asp:ListItem Value="Service" Text="Service"></asp:ListItem>
        </asp:DropDownList>
        Status <asp:DropDownList ID="cboStatus" runat="server">
            <asp:ListItem Value="" Text=""></asp:ListItem>
            <asp:ListItem Value="All" Text="All"></asp:ListItem>
            <asp:ListItem Value="Draft" Text="Draft"></asp:ListItem>
            <asp:ListItem Value="Open" Text="Open"></asp:ListItem>
            <asp:ListItem Value="Closed" Text="Closed"></asp:ListItem>
            <asp:ListItem Value="Cancelled" Text="Cancelled"></asp:ListItem>
        </asp:DropDownList>
        <asp:Button ID="btnSearch" runat="server" Text="Search" OnClick="btnSearch_Click" />
        <asp:Button ID="btnClearFilter" runat="server" Text="Clear Filter" OnClick="btnClearFilter_Click" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" OnClick="btnPrint_Click" />
        <ul id="ulPrint" runat="server" class="dropdown-menu" style="display: none"></ul>
    </div>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true" CssClass="grid"
        OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transNo" HeaderText="Document No." SortExpression="transNo" />
            <asp:BoundField DataField="transdate" HeaderText="Posting Date" SortExpression="transdate" />
            <asp:BoundField DataField="doctype" HeaderText="Type" SortExpression="doctype" />
            <asp:BoundField DataField="supplier" HeaderText="Supplier" SortExpression="supplier" />
            <asp:BoundField DataField="totalPaymentDue" HeaderText="Total" SortExpression="totalPaymentDue" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" />
            <asp:BoundField DataField="approvalStat" HeaderText="Approval" SortExpression="approvalStat" />
            <asp:BoundField DataField="addedByUser" HeaderText="Added By" SortExpression="addedByUser" />
        </Columns>
    </asp:GridView>
</asp:Content>
