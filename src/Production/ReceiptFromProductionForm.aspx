<%@ Page Title="Receipt from Production" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ReceiptFromProductionForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">.doc td { padding: 2px 6px; vertical-align: top; }</style>
    <script type="text/javascript">
        function ShowSearchProduct() { ShowPopup('divSearchProduct'); }
        function HideSearchProduct() { HidePopup('divSearchProduct'); }
        function ShowSerialPop() { ShowPopup('divSerial'); }
        function HideSerialPop() { HidePopup('divSerial'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <%-- the older receipt-from-production screen: nothing links to it (ReceiptFGForm is the one in use) --%>
    <table class="doc">
        <tr><td>Production Order</td>
            <td><asp:TextBox ID="txtProductionOrder" runat="server" ReadOnly="true"></asp:TextBox>
                <a href="#" class="noloader" onclick="ShowSearchProduct(); return false;">Search</a></td>
            <td>Document No.</td><td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox> <asp:Label ID="lblStatus" runat="server"></asp:Label></td></tr>
        <tr><td>Product</td>
            <td><asp:TextBox ID="txtProductCode" runat="server" ReadOnly="true" Width="100px"></asp:TextBox>
                <asp:TextBox ID="txtProduct" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:Label ID="lblManagedBy" runat="server"></asp:Label></td>
            <td>Posting Date</td><td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox></td></tr>
        <tr><td>Planned</td><td><asp:TextBox ID="txtPlanned" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Completed</td><td><asp:TextBox ID="txtCompleted" runat="server"></asp:TextBox>
                <a id="AddSerialLink" runat="server" href="#" class="noloader" onclick="ShowSerialPop(); return false;">Serials</a></td></tr>
        <tr><td>Rejected</td><td><asp:TextBox ID="txtRejected" runat="server"></asp:TextBox></td>
            <td>Reworked</td><td><asp:TextBox ID="txtReworked" runat="server"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" OnClick="lnkBtnDelete_Click" Visible="false" />
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </p>

    <div id="divSearchProduct" class="modal"><div class="modal-content">
        <h5>Released Production Orders</h5>
        <asp:UpdatePanel ID="UpdatePanelProduct" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchProduct" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchProduct" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchProduct();" />
            <asp:GridView ID="gvProductList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Production Order" />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="product" HeaderText="Product" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvProductList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <div id="divSerial" class="modal"><div class="modal-content">
        <h5>Serial Numbers</h5>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
            Item <asp:TextBox ID="txtItemCodePop" runat="server" ReadOnly="true"></asp:TextBox>
            <asp:TextBox ID="txtItemNamePop" runat="server" ReadOnly="true"></asp:TextBox>
            Qty <asp:TextBox ID="txtItemQtyPop" runat="server" ReadOnly="true"></asp:TextBox><br />
            Prefix <asp:TextBox ID="txtString" runat="server"></asp:TextBox>
            Starting No. <asp:TextBox ID="txtNumber" runat="server"></asp:TextBox>
            <asp:TextBox ID="txtOperation" runat="server" style="display: none"></asp:TextBox>
            <asp:Button ID="btnAutoCreate" runat="server" Text="Auto Create" /><br />
            Serial No. <asp:TextBox ID="txtSerialNoPop" runat="server"></asp:TextBox>
            Expiration <asp:TextBox ID="txtExpirationDate" runat="server"></asp:TextBox>
            <ajaxToolkit:CalendarExtender ID="CalendarExtender4" runat="server" TargetControlID="txtExpirationDate" Format="MM/dd/yyyy" />
            <asp:Button ID="btnAddSerialNoPop" runat="server" Text="Add" />
            <asp:GridView ID="gvSerial" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="serialNo" HeaderText="Serial No." />
                    <asp:TemplateField>
                        <ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" Text="Remove" OnClick="DeleteRecord" CommandArgument='<%# Eval("serialNo") %>'></asp:LinkButton></ItemTemplate>
                    </asp:TemplateField>
                    <asp:BoundField DataField="expirationdate" HeaderText="Expiration" />
                </Columns>
            </asp:GridView>
            <input type="button" value="Close" onclick="HideSerialPop();" />
        </ContentTemplate></asp:UpdatePanel>
    </div></div>

    <div style="display: none">
        <asp:TextBox ID="txtEditItemCode" runat="server"></asp:TextBox>
        <asp:TextBox ID="txtEditItemDescription" runat="server"></asp:TextBox>
        <asp:TextBox ID="txtEditIssued" runat="server"></asp:TextBox>
        <asp:Button ID="btnSaveEdit" runat="server" Text="Save" />
    </div>
</asp:Content>
