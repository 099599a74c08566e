<%@ Page Title="Other Tender List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.OtherTenderListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Tender, account or account name"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
    </asp:Panel>
    <asp:Panel ID="ActionPanel" runat="server" style="margin-top: 6px"></asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="20" CssClass="grid"
        OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No other tenders.">
        <Columns>
            <asp:BoundField DataField="tenderID" HeaderText="ID" SortExpression="tenderID" />
            <asp:BoundField DataField="tenderName" HeaderText="Tender" SortExpression="tenderName" />
            <asp:BoundField DataField="glAccount" HeaderText="GL Account" SortExpression="glAccount" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
</asp:Content>
