<%@ Page Title="Sales Person Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.SalesPersonForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .form-group label, .form-group span { display: block; }
    </style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%">
        <tr>
            <td id="tdMain" runat="server" style="width: 75%; vertical-align: top">
    <table class="form">
        <tr><td>Code</td><td><asp:TextBox ID="txtCode" runat="server"></asp:TextBox></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Branch</td><td><asp:DropDownList ID="cboBranch" runat="server"></asp:DropDownList></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkInactive" runat="server" Text="Inactive" /></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAdd" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </p>
            </td>
            <td id="tdUDF" runat="server" style="vertical-align: top">
                <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
            </td>
        </tr>
    </table>
</asp:Content>
