<%@ Page Title="Cost Center List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.CostCenterListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Code, name, type or dimension"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNew" runat="server" Text="New" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No cost centers.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="prcCode" HeaderText="Code" />
            <asp:BoundField DataField="prcName" HeaderText="Name" />
            <asp:BoundField DataField="ccTypeCode" HeaderText="Type" />
            <asp:BoundField DataField="DimDesc" HeaderText="Dimension" />
            <asp:BoundField DataField="locked" HeaderText="On Hold" />
        </Columns>
    </asp:GridView>
</asp:Content>
