<%@ Page Title="For Barcode Printing Setup" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ItemForBarcodeListForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">.popup { background: #fff; border: 1px solid #999; padding: 12px; }</style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <%-- items from one item code to another (in code order) are listed and exported for the label printer --%>
    <p>
        From item <asp:TextBox ID="txtFromItem" runat="server"></asp:TextBox>
        <asp:HiddenField ID="hfFromItemId" runat="server" />
        to item <asp:TextBox ID="txtToItem" runat="server"></asp:TextBox>
        <asp:HiddenField ID="hfToItemId" runat="server" />
        <asp:Button ID="btnExtract" runat="server" Text="Show Items" />
        <asp:Button ID="btnExport" runat="server" Text="Export for Barcode Printing" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="Enter the first and the last item code.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="Itemcode" HeaderText="Item Code" />
            <asp:BoundField DataField="Stockcode" HeaderText="Stock Code" />
            <asp:BoundField DataField="Itemname" HeaderText="Description" />
            <asp:BoundField DataField="Weight" HeaderText="Grams" />
            <asp:BoundField DataField="Karat" HeaderText="Karat" />
            <asp:BoundField DataField="GoldType" HeaderText="Gold Type" />
            <asp:BoundField DataField="GoldKarat" HeaderText="Gold Karat" />
            <asp:BoundField DataField="DiamondCarat" HeaderText="Diamond Carat" />
            <asp:BoundField DataField="UoM" HeaderText="UoM" />
            <asp:BoundField DataField="SRP" HeaderText="Price" />
        </Columns>
    </asp:GridView>

    <asp:Button ID="btnMessagePopupTargetButton" runat="server" style="display: none" />
    <ajaxToolkit:ModalPopupExtender ID="mpeMessagePopup" runat="server" TargetControlID="btnMessagePopupTargetButton" PopupControlID="pnlMessageBox" OkControlID="btnOk" BackgroundCssClass="modal" />
    <asp:Panel ID="pnlMessageBox" runat="server" CssClass="popup" style="display: none">
        <asp:Label ID="lblMessagePopupHeading" runat="server" Font-Bold="true"></asp:Label>
        <asp:LinkButton ID="LinkButton1" runat="server" Text="&times;" OnClientClick="return false;"></asp:LinkButton><br />
        <asp:Literal ID="ltrMessagePopupImage" runat="server"></asp:Literal>
        <asp:Label ID="lblMessagePopupText" runat="server"></asp:Label><br />
        <asp:LinkButton ID="btnOk" runat="server" Text="OK" OnClientClick="return false;"></asp:LinkButton>
        <asp:LinkButton ID="btnOk2" runat="server" Text="OK" Visible="false" OnClientClick="return false;"></asp:LinkButton>
    </asp:Panel>
</asp:Content>
