<%@ Page Title="Service Vehicles" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PlateNoListForm" %>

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
            <asp:BoundField DataField="pID" HeaderText="ID" SortExpression="pID" />
            <asp:BoundField DataField="driverName" HeaderText="Driver" SortExpression="driverName" />
            <asp:BoundField DataField="plateType" HeaderText="Plate Type" SortExpression="plateType" />
            <asp:BoundField DataField="plateNo" HeaderText="Plate No." SortExpression="plateNo" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Panel ID="ActionPanel" runat="server"></asp:Panel>
</asp:Content>
