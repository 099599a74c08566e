<%@ Page Title="Change Password" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ChangePasswordForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="Panel1" runat="server" DefaultButton="btnSave" style="max-width: 360px; background: #fff; padding: 16px; border: 1px solid #ddd;">
        <p>New Password<br />
            <asp:TextBox ID="TxtNewPassword" runat="server" TextMode="Password" Width="95%" autocomplete="new-password"></asp:TextBox></p>
        <p>Re-enter New Password<br />
            <asp:TextBox ID="TxtRePassword" runat="server" TextMode="Password" Width="95%" autocomplete="new-password"></asp:TextBox></p>
        <p><asp:Label ID="LblNote" runat="server" ForeColor="#d32f2f"></asp:Label></p>
        <p>
            <asp:Button ID="btnSave" runat="server" Text="Save" />
            <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        </p>
    </asp:Panel>
</asp:Content>
