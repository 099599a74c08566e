<%@ Page Title="Role Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.RoleForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>Role ID</td><td><asp:TextBox ID="txtCode" runat="server"></asp:TextBox></td></tr>
        <tr><td>Role Name</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAdd" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Back to List" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnRowDataBound="OnRowDataBound">
        <Columns>
            <asp:BoundField DataField="menuID" HeaderText="Module ID" />
            <asp:BoundField DataField="description" HeaderText="Module" />
            <asp:TemplateField HeaderText="Access">
                <ItemTemplate>
                    <asp:DropDownList ID="ddlAccess" runat="server"></asp:DropDownList>
                    <asp:Label ID="lblAccess" runat="server" Text='<%# Eval("accessType") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
</asp:Content>
