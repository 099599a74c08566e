<%@ Page Title="User-Defined Fields" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.UDFMgmtTblListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid">
        <Columns>
            <asp:BoundField DataField="ctgid" HeaderText="Category" />
            <asp:BoundField DataField="subctgid" HeaderText="Table" />
            <asp:BoundField DataField="tableid" HeaderText="Table ID" />
            <asp:HyperLinkField DataTextField="field" DataNavigateUrlFields="url" HeaderText="Field" />
        </Columns>
    </asp:GridView>
</asp:Content>
