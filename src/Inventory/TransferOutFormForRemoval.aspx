<%@ Page Title="Transfer Out Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.TransferOutFormForRemoval" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .popup { background: #fff; border: 1px solid #999; padding: 12px; }
    </style>
    <script type="text/javascript">
        function SaveSession() {
            PageMethods.SaveSessionWeb(ctl('cboBranch').value, ctl('txtRemarks').value, ctl('txtNoofBox').value, ctl('txtPrfNo').value);
        }
        WhenReady(function () {
            var ids = ['cboBranch', 'txtRemarks', 'txtNoofBox', 'txtPrfNo'];
            for (var i = 0; i < ids.length; i++) { var c = ctl(ids[i]); if (c) c.addEventListener('change', SaveSession); }
        });
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <%-- the older transfer-out screen: nothing links to it (TransferOutForm is the one in use) --%>
    <table class="doc">
        <tr><td>To Branch</td><td><asp:DropDownList ID="cboBranch" runat="server"></asp:DropDownList></td>
            <td>Document No.</td><td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox> <asp:Label ID="lblStatus" runat="server"></asp:Label></td></tr>
        <tr><td></td><td></td>
            <td>Date</td><td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td></tr>
    </table>

    <asp:LinkButton ID="AddItemLink" runat="server" Text="Add Item" OnClientClick="return false;"></asp:LinkButton>
    <ajaxToolkit:ModalPopupExtender ID="ModalPopupExtender1" runat="server" TargetControlID="AddItemLink" PopupControlID="Panel1" BackgroundCssClass="modal" />
    <asp:Panel ID="Panel1" runat="server" CssClass="popup" style="display: none">
        Serial No. <asp:TextBox ID="txtSerialNo" runat="server"></asp:TextBox>
        Qty <asp:TextBox ID="txtQty" runat="server" Text="1"></asp:TextBox><br />
        Code <asp:TextBox ID="txtCode" runat="server"></asp:TextBox>
        Description <asp:TextBox ID="txtDescription" runat="server"></asp:TextBox>
        <asp:Button ID="btnAddItem" runat="server" Text="Add" />
    </asp:Panel>

    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid">
        <Columns>
            <asp:BoundField DataField="serNo" HeaderText="Serial No." />
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itemnm" HeaderText="Description" />
            <asp:BoundField DataField="qty" HeaderText="Qty" />
            <asp:TemplateField>
                <ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord" CommandArgument='<%# Eval("itemcd") %>'></asp:LinkButton></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>

    <table class="doc">
        <tr><td>Total Qty</td><td><asp:Label ID="lblTotalQty" runat="server"></asp:Label></td></tr>
        <tr><td>No. of Boxes</td><td><asp:TextBox ID="txtNoofBox" runat="server"></asp:TextBox></td></tr>
        <tr><td>PRF No.</td><td><asp:TextBox ID="txtPrfNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox></td></tr>
    </table>

    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnPost" ConfirmText="Post this transfer out?" />
        <ajaxToolkit:ModalPopupExtender ID="mpe" runat="server" TargetControlID="btnYes" PopupControlID="pnlPopup" CancelControlID="btnNo" BackgroundCssClass="modal" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbes" runat="server" TargetControlID="btnCancel" ConfirmText="Cancel this transfer out?" />
        <ajaxToolkit:ModalPopupExtender ID="mpes" runat="server" TargetControlID="btnYess" PopupControlID="pnlPopups" CancelControlID="btnNos" BackgroundCssClass="modal" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" Visible="false" />
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </p>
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
