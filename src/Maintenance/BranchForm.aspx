<%@ Page Title="Branch Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.BranchForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .form-group label, .form-group span { display: block; }
    </style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="form">
        <tr><td>Code</td><td><asp:TextBox ID="txtCode" runat="server"></asp:TextBox></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Type</td><td><asp:DropDownList ID="cboType" runat="server"><asp:ListItem Value="HO" Text="Head Office"></asp:ListItem><asp:ListItem Value="Branch" Text="Branch"></asp:ListItem><asp:ListItem Value="Service" Text="Service Center"></asp:ListItem></asp:DropDownList></td></tr>
    </table>
    <p>
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </p>
</asp:Content>
