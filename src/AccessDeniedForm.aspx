<%@ Page Title="Access Denied" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.AccessDeniedForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Access Denied</h3>
    <p>You have no access to this page. Ask your administrator for access, or go back to the <a href="Default.aspx">main menu</a>.</p>
</asp:Content>
