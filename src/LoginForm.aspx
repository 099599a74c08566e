<%@ Page Title="Log In" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.LoginForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="Panel1" runat="server" DefaultButton="CmdLogIn" style="max-width: 360px; margin: 30px auto; background: #fff; padding: 16px; border: 1px solid #ddd;">
        <h3>Log In</h3>
        <p>Company<br />
            <asp:DropDownList ID="cboCompany" runat="server" Width="100%"></asp:DropDownList></p>
        <p>Username<br />
            <asp:TextBox ID="TxtUsername" runat="server" Width="95%" autocomplete="username"></asp:TextBox></p>
        <p>Password<br />
            <asp:TextBox ID="TxtPassword" runat="server" TextMode="Password" Width="95%" autocomplete="current-password"></asp:TextBox></p>
        <p><asp:Label ID="LblNote" runat="server" ForeColor="#d32f2f"></asp:Label></p>
        <p>
            <asp:Button ID="CmdLogIn" runat="server" Text="Log In" />
            <asp:Button ID="CmdCancel" runat="server" Text="Cancel" OnClientClick="this.form.reset(); return false;" />
        </p>
    </asp:Panel>
</asp:Content>
