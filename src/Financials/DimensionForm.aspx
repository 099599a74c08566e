<%@ Page Title="Dimensions" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.DimensionForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="grid">
        <tr><th>Dimension</th><th>Active</th><th>Description</th></tr>
        <tr><td>Dimension 1</td><td><asp:CheckBox ID="chkActivated1" runat="server" /></td><td><asp:TextBox ID="txtDimensionName1" runat="server"></asp:TextBox></td></tr>
        <tr><td>Dimension 2</td><td><asp:CheckBox ID="chkActivated2" runat="server" /></td><td><asp:TextBox ID="txtDimensionName2" runat="server"></asp:TextBox></td></tr>
        <tr><td>Dimension 3</td><td><asp:CheckBox ID="chkActivated3" runat="server" /></td><td><asp:TextBox ID="txtDimensionName3" runat="server"></asp:TextBox></td></tr>
        <tr><td>Dimension 4</td><td><asp:CheckBox ID="chkActivated4" runat="server" /></td><td><asp:TextBox ID="txtDimensionName4" runat="server"></asp:TextBox></td></tr>
        <tr><td>Dimension 5</td><td><asp:CheckBox ID="chkActivated5" runat="server" /></td><td><asp:TextBox ID="txtDimensionName5" runat="server"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnPost" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>
</asp:Content>
