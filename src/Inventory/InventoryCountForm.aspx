<%@ Page Title="Inventory Count" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InventoryCountForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">.popup { background: #fff; border: 1px solid #999; padding: 12px; }</style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc">
        <tr><td>Branch</td><td><asp:DropDownList ID="cboBranch" runat="server" AutoPostBack="true"></asp:DropDownList></td></tr>
        <tr><td>Status</td><td><asp:Label ID="lblStatus" runat="server"></asp:Label></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Start Inventory Count" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnAddNew" ConfirmText="Start a new inventory count for this branch?" />
        <asp:Button ID="btnAddItem" runat="server" Text="Count Items" />
        <asp:Button ID="btnPost" runat="server" Text="Initial Report / Post" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" Visible="false" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" Visible="false" />
    </p>
    <ajaxToolkit:ModalPopupExtender ID="mpe" runat="server" TargetControlID="btnYes" PopupControlID="pnlPopup" CancelControlID="btnNo" BackgroundCssClass="modal" />
    <asp:Panel ID="pnlPopup" runat="server" CssClass="popup" style="display: none">
        <asp:Button ID="btnYes" runat="server" Text="Yes" /> <asp:Button ID="btnNo" runat="server" Text="No" />
    </asp:Panel>
    <asp:Panel ID="pnlPopups" runat="server" CssClass="popup" style="display: none">
        <asp:Button ID="btnYess" runat="server" Text="Yes" /> <asp:Button ID="btnNos" runat="server" Text="No" />
    </asp:Panel>
    <asp:Button ID="btnMessagePopupTargetButton" runat="server" style="display: none" />
    <ajaxToolkit:ModalPopupExtender ID="mpeMessagePopup" runat="server" TargetControlID="btnMessagePopupTargetButton" PopupControlID="pnlMessageBox" OkControlID="btnOk" BackgroundCssClass="modal" />
    <asp:Panel ID="pnlMessageBox" runat="server" CssClass="popup" style="display: none">
        <asp:Label ID="lblMessagePopupHeading" runat="server" Font-Bold="true"></asp:Label>
        <asp:LinkButton ID="LinkButton1" runat="server" Text="&times;" OnClientClick="return false;"></asp:LinkButton><br />
        <asp:Literal ID="ltrMessagePopupImage" runat="server"></asp:Literal>
        <asp:Label ID="lblMessagePopupText" runat="server"></asp:Label><br />
        <asp:LinkButton ID="btnOk" runat="server" Text="OK" OnClientClick="return false;"></asp:LinkButton>
    </asp:Panel>
</asp:Content>
