<%@ Page Title="Inventory Count Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InventoryCountDetailsForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">.popup { background: #fff; border: 1px solid #999; padding: 12px; }</style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc">
        <tr><td>Branch</td><td><asp:Label ID="lblBranch" runat="server"></asp:Label></td>
            <td>Document No.</td><td><asp:TextBox ID="txtTransNo" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        <tr><td></td><td></td>
            <td>Date</td><td><asp:TextBox ID="txtTransDate" runat="server" ReadOnly="true"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td></tr>
    </table>

    <asp:LinkButton ID="AddItemLink" runat="server" Text="Count an Item" OnClientClick="return false;"></asp:LinkButton>
    <ajaxToolkit:ModalPopupExtender ID="ModalPopupExtender1" runat="server" TargetControlID="AddItemLink" PopupControlID="Panel1" BackgroundCssClass="modal" />
    <asp:Panel ID="Panel1" runat="server" CssClass="popup" DefaultButton="btnAddItem">
        Item / Serial No. <asp:TextBox ID="txtSerialNo" runat="server"></asp:TextBox>
        Qty <asp:TextBox ID="txtQty" runat="server" Text="1" Width="50px"></asp:TextBox>
        Code <asp:TextBox ID="txtCode" runat="server"></asp:TextBox>
        Description <asp:TextBox ID="txtDescription" runat="server"></asp:TextBox>
        <asp:Button ID="btnAddItem" runat="server" Text="Add" />
    </asp:Panel>

    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="Nothing counted yet.">
        <Columns>
            <asp:TemplateField></asp:TemplateField>
            <asp:BoundField DataField="serNo" HeaderText="Serial No." />
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itemnm" HeaderText="Description" />
            <asp:BoundField DataField="qty" HeaderText="Qty" />
            <asp:TemplateField>
                <ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord" CommandArgument='<%# Eval("itemcd") %>'></asp:LinkButton></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    <p>Total: <asp:Label ID="lblTotalQty" runat="server"></asp:Label></p>
    <p>
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnPost" ConfirmText="Post the counted items?" />
        <ajaxToolkit:ModalPopupExtender ID="mpe" runat="server" TargetControlID="btnYes" PopupControlID="pnlPopup" CancelControlID="btnNo" BackgroundCssClass="modal" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbes" runat="server" TargetControlID="btnCancel" ConfirmText="Remove the items counted and not posted?" />
        <ajaxToolkit:ModalPopupExtender ID="mpes" runat="server" TargetControlID="btnYess" PopupControlID="pnlPopups" CancelControlID="btnNos" BackgroundCssClass="modal" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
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
