<%@ Page Title="Contract Template List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ContractTemplateList" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <p>
        <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:BoundField DataField="TmpltName" HeaderText="Template Name" />
            <asp:BoundField DataField="Description" HeaderText="Description" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNewTemplate" runat="server" Text="New" />
</asp:Content>
