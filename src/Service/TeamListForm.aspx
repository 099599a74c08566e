<%@ Page Title="Service Teams" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.TeamListForm" %>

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
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="teamID" HeaderText="Team ID" SortExpression="teamID" />
            <asp:BoundField DataField="teamName" HeaderText="Team Name" SortExpression="teamName" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Panel ID="ActionPanel" runat="server"></asp:Panel>
</asp:Content>
