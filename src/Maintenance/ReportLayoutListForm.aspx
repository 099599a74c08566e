<%@ Page Title="Report Layout List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ReportLayoutListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Layout ID or name"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnCreateNewTop" runat="server" Text="Create New" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No layouts found.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="layoutID" HeaderText="Layout ID" />
            <asp:BoundField DataField="layoutName" HeaderText="Layout Name" />
            <asp:BoundField DataField="moduleName" HeaderText="Module" />
            <asp:BoundField DataField="reportType" HeaderText="Type" />
        </Columns>
    </asp:GridView>
    <p><asp:Button ID="btnNew" runat="server" Text="Create New" /></p>
</asp:Content>
