<%@ Page Title="Sales Opportunity List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.SalesOpportunityListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="ActionPanel" runat="server"></asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        AllowSorting="true" OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No sales opportunities.">
        <Columns>
            <asp:BoundField DataField="OpprId" HeaderText="No." SortExpression="OpprId" />
            <asp:BoundField DataField="name" HeaderText="Opportunity" SortExpression="name" />
            <asp:BoundField DataField="bpCode" HeaderText="Customer" SortExpression="bpCode" />
            <asp:BoundField DataField="custmrName" HeaderText="Name" SortExpression="custmrName" />
            <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" />
            <asp:BoundField DataField="OpenDate" HeaderText="Start Date" SortExpression="OpenDate" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundField DataField="CloseDate" HeaderText="Closing Date" SortExpression="CloseDate" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundField DataField="TerritoryName" HeaderText="Territory" />
            <asp:BoundField DataField="CloPrcnt" HeaderText="Closing %" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
</asp:Content>
