<%@ Page Title="Item Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ItemForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .form-group label, .form-group span { display: block; }
    </style>
    <script type="text/javascript">
        function ShowDetails() { ShowPopup('divDetails'); }
        function HideDetails() { HidePopup('divDetails'); }
        // The conversion row takes the inventory UoM as its base.
        function ShowConversion() {
            ctl('txtBaseUoM').value = ctl('cboUoMInventory').value;
            ctl('trUoMConversion').style.display = 'table-row';
        }
        function ManagedByChanged(cbo) {
            var d = (cbo.value == 'None' || cbo.value == '') ? 'none' : 'table-row';
            ctl('trManagementMethod').style.display = d;
            ctl('trIssuePrimarilyBy').style.display = d;
        }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%">
        <tr>
            <td id="tdMain" runat="server" style="width: 75%; vertical-align: top">
                <table class="form">
                    <tr><td>Item Code</td><td><asp:TextBox ID="txtCode" runat="server"></asp:TextBox></td>
                        <td>Item Type</td><td><asp:DropDownList ID="cboItemType" runat="server">
                            <asp:ListItem Value="Items" Text="Items"></asp:ListItem>
                            <asp:ListItem Value="Labor" Text="Labor"></asp:ListItem>
                            <asp:ListItem Value="Travel" Text="Travel"></asp:ListItem>
                        </asp:DropDownList></td></tr>
                    <tr><td>Description</td><td><asp:TextBox ID="txtDescription" runat="server" Width="260px"></asp:TextBox></td>
                        <td>Item Group</td><td><asp:DropDownList ID="cboItemGroup" runat="server"></asp:DropDownList></td></tr>
                    <tr><td>Foreign Description</td><td><asp:TextBox ID="txtForeignDescription" runat="server" Width="260px"></asp:TextBox></td>
                        <td>Preferred Vendor</td><td><asp:DropDownList ID="cboVendor" runat="server"></asp:DropDownList></td></tr>
                    <tr><td></td><td><asp:CheckBox ID="chkInventoryItem" runat="server" Text="Inventory Item" />
                            <asp:CheckBox ID="chkSalesItem" runat="server" Text="Sales Item" />
                            <asp:CheckBox ID="chkPurchaseItem" runat="server" Text="Purchase Item" />
                            <asp:CheckBox ID="chkVatableItem" runat="server" Text="Vatable" /></td>
                        <td>Barcode</td><td><asp:TextBox ID="txtBarcode" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Manufacturer</td><td><asp:DropDownList ID="cbomanufacturer" runat="server"></asp:DropDownList></td>
                        <td>Manage Item By</td><td><asp:DropDownList ID="cboManagedBy" runat="server" onchange="ManagedByChanged(this);">
                            <asp:ListItem Value="None" Text="None"></asp:ListItem>
                            <asp:ListItem Value="Serial" Text="Serial Numbers"></asp:ListItem>
                            <asp:ListItem Value="Batch" Text="Batches"></asp:ListItem>
                        </asp:DropDownList></td></tr>
                    <tr id="trManagementMethod" runat="server" style="display: none"><td></td><td></td>
                        <td>Management Method</td><td><asp:DropDownList ID="cboManagementMethod" runat="server">
                            <asp:ListItem Value="On Every Transaction" Text="On Every Transaction"></asp:ListItem>
                            <asp:ListItem Value="On Release Only" Text="On Release Only"></asp:ListItem>
                        </asp:DropDownList></td></tr>
                    <tr id="trIssuePrimarilyBy" runat="server" style="display: none"><td></td><td></td>
                        <td>Issue Primarily By</td><td><asp:DropDownList ID="cboIssuePrimarilyBy" runat="server">
                            <asp:ListItem Value="Serial and Batch Numbers" Text="Serial and Batch Numbers"></asp:ListItem>
                            <asp:ListItem Value="Bin Locations" Text="Bin Locations"></asp:ListItem>
                        </asp:DropDownList></td></tr>
                    <tr><td>Sales UoM</td><td><asp:DropDownList ID="cboUoMSales" runat="server"></asp:DropDownList>
                            Items per sales unit <asp:TextBox ID="txtNumInSales" runat="server" Width="60px"></asp:TextBox></td>
                        <td>Price List</td><td><asp:DropDownList ID="cboPriceList" runat="server"></asp:DropDownList></td></tr>
                    <tr><td>Purchasing UoM</td><td><asp:DropDownList ID="cboUoMPurchasing" runat="server"></asp:DropDownList>
                            Items per purchase unit <asp:TextBox ID="txtNumInBuy" runat="server" Width="60px"></asp:TextBox></td>
                        <td>Unit Price</td><td><asp:TextBox ID="txtUnitPrice" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Inventory UoM</td><td><asp:DropDownList ID="cboUoMInventory" runat="server"></asp:DropDownList>
                            <a href="#" class="noloader" onclick="ShowConversion(); return false;">Add UoM Conversion</a></td>
                        <td>Last Purchase Price</td><td><asp:TextBox ID="txtLastPurcahsePrice" runat="server"></asp:TextBox></td></tr>
                    <tr id="trUoMConversion" runat="server"><td>UoM Conversion</td><td colspan="3">
                        <table id="tblConversion" runat="server">
                            <tr><td><asp:TextBox ID="txtAltQty" runat="server" Width="60px" Text="1"></asp:TextBox></td>
                                <td><asp:DropDownList ID="cboAltUoM" runat="server"></asp:DropDownList></td>
                                <td>=</td>
                                <td><asp:TextBox ID="txtBaseQty" runat="server" Width="60px"></asp:TextBox></td>
                                <td><asp:TextBox ID="txtBaseUoM" runat="server" Width="80px"></asp:TextBox></td>
                                <td><asp:Button ID="btnAddConversion" runat="server" Text="Add Conversion" /></td></tr>
                        </table></td></tr>
                    <tr><td>On Hold</td><td><asp:DropDownList ID="cboOnHold" runat="server">
                            <asp:ListItem Value="0" Text="No"></asp:ListItem>
                            <asp:ListItem Value="1" Text="Yes"></asp:ListItem>
                        </asp:DropDownList></td>
                        <td>Warranty Template</td><td><asp:DropDownList ID="cboWarrantyTemplate" runat="server"></asp:DropDownList></td></tr>
                    <tr><td>Planning Method</td><td><asp:DropDownList ID="cboPlanningMethod" runat="server">
                            <asp:ListItem Value="NONE" Text="None"></asp:ListItem>
                            <asp:ListItem Value="MRP" Text="MRP"></asp:ListItem>
                        </asp:DropDownList></td>
                        <td>Procurement Method</td><td><asp:DropDownList ID="cboProcurementMethod" runat="server">
                            <asp:ListItem Value="BUY" Text="Buy"></asp:ListItem>
                            <asp:ListItem Value="MAKE" Text="Make"></asp:ListItem>
                        </asp:DropDownList></td></tr>
                    <tr><td>Discounts</td><td colspan="3"><asp:CheckBox ID="chkSenior" runat="server" Text="Senior Citizen" />
                            <asp:CheckBox ID="chkPWD" runat="server" Text="PWD" />
                            <asp:CheckBox ID="chkPromo" runat="server" Text="Promo" /></td></tr>
                </table>
                <h4>Stock per Warehouse</h4>
                <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No warehouses.">
                    <Columns>
                        <asp:BoundField DataField="whse" HeaderText="Warehouse" />
                        <asp:BoundField DataField="onHand" HeaderText="On Hand" />
                        <asp:TemplateField HeaderText="Committed">
                            <ItemTemplate>
                                <asp:LinkButton ID="lnkCommitted" runat="server" Text='<%# Eval("isComitted") %>'
                                    CommandArgument='<%# Eval("whseCode") + ";1" %>' OnClick="LoadDetails"></asp:LinkButton>
                            </ItemTemplate>
                        </asp:TemplateField>
                        <asp:TemplateField HeaderText="On Order">
                            <ItemTemplate>
                                <asp:LinkButton ID="lnkOnOrder" runat="server" Text='<%# Eval("onOrder") %>'
                                    CommandArgument='<%# Eval("whseCode") + ";2" %>' OnClick="LoadDetails"></asp:LinkButton>
                            </ItemTemplate>
                        </asp:TemplateField>
                        <asp:BoundField DataField="available" HeaderText="Available" />
                    </Columns>
                </asp:GridView>
                <p>
                    <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
                    <asp:Button ID="btnEdit" runat="server" Text="Edit" />
                    <asp:Button ID="btnDelete" runat="server" Text="Delete" />
                    <asp:Button ID="btnSave" runat="server" Text="Save" />
                    <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
                </p>
            </td>
            <td id="tdUDF" runat="server" style="vertical-align: top">
                <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
            </td>
        </tr>
    </table>

    <%-- committed / on order details --%>
    <div id="divDetails" class="modal">
        <div class="modal-content">
            <asp:UpdatePanel ID="UpdatePanelList" runat="server">
                <ContentTemplate>
                    <h5 id="hDetails" runat="server"></h5>
                    <div id="wrHseCode" runat="server"></div>
                    <asp:GridView ID="gvDataList" runat="server" AutoGenerateColumns="false" CssClass="grid" Visible="false">
                        <Columns>
                            <asp:BoundField DataField="transno" HeaderText="Document No." />
                            <asp:BoundField DataField="openqty" HeaderText="Open Qty" />
                            <asp:BoundField DataField="deliveryDate" HeaderText="Delivery Date" />
                            <asp:BoundField DataField="BPName" HeaderText="Business Partner" />
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
            </asp:UpdatePanel>
            <p><input type="button" value="Close" onclick="HideDetails();" /></p>
        </div>
    </div>
    <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnDelete" ConfirmText="Delete this item?" />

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
