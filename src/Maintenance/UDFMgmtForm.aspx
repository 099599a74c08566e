<%@ Page Title="User-Defined Fields" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.UDFMgmtForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3><asp:Label ID="lblHeader" runat="server"></asp:Label> &raquo; <asp:LinkButton ID="lnkBack" runat="server"></asp:LinkButton>
        &raquo; <asp:Label ID="lblHeader3" runat="server"></asp:Label></h3>
    <table>
        <tr><td>Alias</td><td>U_<asp:TextBox ID="txtAlias" runat="server" MaxLength="30"></asp:TextBox></td></tr>
        <tr><td>Description</td><td><asp:TextBox ID="txtDescription" runat="server"></asp:TextBox></td></tr>
        <tr><td>Data Type</td><td><asp:DropDownList ID="ddlDataType" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlDataType_SelectedIndexChanged">
                <asp:ListItem Value="A" Text="Alphanumeric"></asp:ListItem>
                <asp:ListItem Value="T" Text="Text"></asp:ListItem>
                <asp:ListItem Value="N" Text="Numeric"></asp:ListItem>
                <asp:ListItem Value="D" Text="Date/Time"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Structure</td><td><asp:DropDownList ID="ddlStructure" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Size</td><td><asp:TextBox ID="txtTypeSize" runat="server"></asp:TextBox></td></tr>
        <tr><td>Validation</td><td><asp:DropDownList ID="ddlValidationType" runat="server">
                <asp:ListItem Value="N" Text="None"></asp:ListItem>
                <asp:ListItem Value="V" Text="Valid Values"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkNotNull" runat="server" Text="Mandatory" />
            <asp:CheckBox ID="chkIndex" runat="server" Text="Indexed" /></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAdd" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Back to List" />
    </p>
</asp:Content>
