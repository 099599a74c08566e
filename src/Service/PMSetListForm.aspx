<%@ Page Title="PM Sets" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PMSetListForm" %>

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
            <asp:BoundField DataField="setName" HeaderText="Set Name" SortExpression="setName" />
            <asp:BoundField DataField="firstPM" HeaderText="1st PM" SortExpression="firstPM" />
            <asp:BoundField DataField="secondPM" HeaderText="2nd PM" SortExpression="secondPM" />
            <asp:BoundField DataField="thirdPM" HeaderText="3rd PM" SortExpression="thirdPM" />
            <asp:BoundField DataField="fourthPM" HeaderText="4th PM" SortExpression="fourthPM" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Panel ID="ActionPanel" runat="server"></asp:Panel>
</asp:Content>
