<%@ Page Title="Customer Contact" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.CustomerContactForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .completion { background: #fff; border: 1px solid #999; }
    </style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="form">
        <tr><td>Contact ID</td><td><asp:TextBox ID="txtCode" runat="server" Enabled="false"></asp:TextBox></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtName" runat="server" Width="260px"></asp:TextBox></td></tr>
        <tr><td>Last Name</td><td><asp:TextBox ID="txtLastName" runat="server"></asp:TextBox></td></tr>
        <tr><td>First Name</td><td><asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Middle Name</td><td><asp:TextBox ID="txtMiddleName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Title</td><td><asp:TextBox ID="txtTitle" runat="server"></asp:TextBox></td></tr>
        <tr><td>Position</td><td><asp:TextBox ID="txtPosition" runat="server"></asp:TextBox></td></tr>
        <tr><td>Tel. No.</td><td><asp:TextBox ID="txtTelNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Tel. No. 2</td><td><asp:TextBox ID="txtTelNo2" runat="server"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnDelete" runat="server" Text="Delete" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </p>
    <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnDelete" ConfirmText="Delete this contact?" />

    <%-- message pop-up --%>
    <asp:Button ID="btnMessagePopupTargetButton" runat="server" style="display: none" />
    <ajaxToolkit:ModalPopupExtender ID="mpeMessagePopup" runat="server" TargetControlID="btnMessagePopupTargetButton"
        PopupControlID="pnlMessageBox" OkControlID="btnOk" DropShadow="true" />
    <asp:Panel ID="pnlMessageBox" runat="server" CssClass="modal-content">
        <h5><asp:Label ID="lblMessagePopupHeading" runat="server"></asp:Label>
            <asp:LinkButton ID="LinkButton1" runat="server" CssClass="float-right noloader" OnClientClick="ajt.hide(this.parentNode.parentNode.id); return false;">&times;</asp:LinkButton></h5>
        <asp:Literal ID="ltrMessagePopupImage" runat="server"></asp:Literal>
        <asp:Label ID="lblMessagePopupText" runat="server"></asp:Label>
        <p><asp:LinkButton ID="btnOk" runat="server" Text="OK" CssClass="noloader"></asp:LinkButton>
            <asp:LinkButton ID="btnOk2" runat="server" Text="OK" CssClass="noloader" Visible="false"></asp:LinkButton></p>
    </asp:Panel>

    <%-- yes/no pop-up --%>
    <ajaxToolkit:ModalPopupExtender ID="mpe" runat="server" TargetControlID="btnMessagePopupTargetButton" PopupControlID="pnlPopup" CancelControlID="btnNo" />
    <asp:Panel ID="pnlPopup" runat="server" CssClass="modal-content">
        <p>Are you sure?</p>
        <asp:Button ID="btnYes" runat="server" Text="Yes" />
        <asp:Button ID="btnNo" runat="server" Text="No" />
    </asp:Panel>
</asp:Content>
