<%@ Page Title="Service Itinerary" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ServiceIteneraryListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <p>
        <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true" CssClass="grid"
        OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:BoundField DataField="id" HeaderText="ID" SortExpression="id" />
            <asp:BoundField DataField="teamName" HeaderText="Team" SortExpression="teamName" />
            <asp:BoundField DataField="driver" HeaderText="Driver" SortExpression="driver" />
            <asp:BoundField DataField="dtAdded" HeaderText="Date Added" SortExpression="dtAdded" />
            <asp:BoundField DataField="addedByUser" HeaderText="Added By" SortExpression="addedByUser" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Panel ID="ActionPanel" runat="server"></asp:Panel>
</asp:Content>
