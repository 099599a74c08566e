<%@ Page Title="Monthly Consumption Forecast List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.MonthlyConsumptionForecastListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="ActionPanel" runat="server"></asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20" AllowSorting="true"
        OnPageIndexChanging="OnPageIndexChanging" OnSorting="OnSorting" EmptyDataText="No consumption forecast found.">
        <Columns>
            <asp:TemplateField HeaderText="ID" SortExpression="id">
                <ItemTemplate><asp:Label ID="lblId" runat="server" Text='<%# Eval("id") %>'></asp:Label></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="maingroup" HeaderText="Main Group" SortExpression="maingroup" />
            <asp:BoundField DataField="itmgroup" HeaderText="Item Group" SortExpression="itmgroup" />
            <asp:BoundField DataField="dtAdded" HeaderText="Date" SortExpression="dtAdded" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
</asp:Content>
