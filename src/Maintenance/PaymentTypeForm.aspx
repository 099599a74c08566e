<%@ Page Title="Payment Type Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PaymentTypeForm" %>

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
        <tr><td>Type</td><td><asp:DropDownList ID="cboType" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Price List</td><td><asp:DropDownList ID="cboPricelist" runat="server"></asp:DropDownList></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkHold" runat="server" Text="Hold" /></td></tr>
    </table>
    <p>
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </p>
</asp:Content>
