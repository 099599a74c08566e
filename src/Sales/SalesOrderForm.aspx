<%@ Page Title="Sales Order Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.SalesOrderForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .doc .lbl { color: #555; white-space: nowrap; }
        .gvText { border: none; background: transparent; }
        .gvTextEdit { border: 1px solid #999; background: #fff; }
        table.grid input[type=text] { width: 80px; }
    </style>
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowSearchDimension() { ShowPopup('divSearchDimension'); }
        function HideSearchDimension() { HidePopup('divSearchDimension'); }
        function ShowSearchWarranty() { ShowPopup('divSearchWarranty'); }
        function HideSearchWarranty() { HidePopup('divSearchWarranty'); }
        function ShowCopyFrom() { ShowPopup('divCopyFrom'); }
        function HideCopyFrom() { HidePopup('divCopyFrom'); }
        function ShowForApproval() { ShowPopup('divForApproval'); }
        function HideForApproval() { HidePopup('divForApproval'); }
        function ShowCloseDocument() { ShowPopup('divCloseDocument'); }
        function HideCloseDocument() { HidePopup('divCloseDocument'); }
        function confirmLineDelete(link, uniqueId) { return confirm('Delete this line?'); }
        function RowOf(e) { return e.closest('tr').rowIndex - 1; }
        function OpenDimension(e, dimCode) {
            ctl('txtRow').value = RowOf(e); ctl('txtDimCode').value = dimCode; ShowSearchDimension(); return false;
        }
        function OpenWarranty(e) { ctl('txtRow').value = RowOf(e); ShowSearchWarranty(); return false; }
        function CollectSelected() {
            var v = '', boxes = document.querySelectorAll('input.copyline:checked');
            for (var i = 0; i < boxes.length; i++) v += boxes[i].value + '@';
            ctl('hdnSelected').value = v;
        }
        function SaveSession() {
            PageMethods.SaveSessionWeb(ctl('txtDeliveryDate').value, ctl('txtDocumentDate').value, ctl('txtCustomerCode').value,
                ctl('txtCustomerName').value, ctl('cboPaymentTerms').value, ctl('txtCustomerRefNo').value, ctl('txtDiscount').value,
                ctl('txtFreight').value, ctl('txtTax').value, ctl('cbosalesPerson').value, ctl('txtRemarks').value);
        }
        // the header's values are kept in the session as they change, so a reload shows them again
        WhenReady(function () {
            var ids = ['txtDeliveryDate', 'txtDocumentDate', 'txtCustomerRefNo', 'txtDiscount', 'txtFreight', 'txtTax', 'cbosalesPerson', 'txtRemarks', 'cboPaymentTerms'];
            for (var i = 0; i < ids.length; i++) { var c = ctl(ids[i]); if (c) c.addEventListener('change', SaveSession); }
        });
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%"><tr>
    <td id="tdMain" runat="server" style="width: 75%; vertical-align: top">
    <table class="doc">
        <tr>
            <td class="lbl">Customer</td>
            <td><asp:TextBox ID="txtCustomerCode" runat="server" ReadOnly="true"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td>
            <td class="lbl">Document No.</td>
            <td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox>
                <asp:Label ID="lblStatus" runat="server"></asp:Label>
                <asp:Label ID="lblApprovalStatus" runat="server"></asp:Label>
                <asp:Label ID="lblAddedByUser" runat="server" style="display: none"></asp:Label></td>
        </tr>
        <tr>
            <td class="lbl">Name</td>
            <td><asp:TextBox ID="txtCustomerName" runat="server" ReadOnly="true" Width="250px"></asp:TextBox></td>
            <td class="lbl">Posting Date</td>
            <td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td class="lbl">Child BP</td>
            <td><asp:DropDownList ID="cboChildBP" runat="server"></asp:DropDownList></td>
            <td class="lbl">Payment Terms</td>
            <td><asp:UpdatePanel ID="UpdatePanelTransDate" runat="server"><ContentTemplate>
                <asp:DropDownList ID="cboPaymentTerms" runat="server" AutoPostBack="true"></asp:DropDownList>
                </ContentTemplate></asp:UpdatePanel></td>
        </tr>
        <tr>
            <td class="lbl">Customer Ref. No.</td>
            <td><asp:TextBox ID="txtCustomerRefNo" runat="server"></asp:TextBox></td>
            <td class="lbl">Delivery Date</td>
            <td><asp:TextBox ID="txtDeliveryDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDeliveryDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td class="lbl">Document Type</td>
            <td><asp:DropDownList ID="cboDocType" runat="server">
                    <asp:ListItem Value="Item" Text="Item"></asp:ListItem>
                    <asp:ListItem Value="Service" Text="Service"></asp:ListItem>
                </asp:DropDownList></td>
            <td class="lbl">Document Date</td>
            <td><asp:TextBox ID="txtDocumentDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtDocumentDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td class="lbl">Currency</td>
            <td><asp:DropDownList ID="cboCurrency" runat="server"></asp:DropDownList>
                Rate <asp:TextBox ID="txtExchangeRate" runat="server" Width="70px"></asp:TextBox></td>
            <td class="lbl">Warehouse</td>
            <td><asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList></td>
        </tr>
        <tr>
            <td class="lbl">Ship To</td>
            <td><asp:DropDownList ID="cboShipTo" runat="server"></asp:DropDownList></td>
            <td class="lbl">Default VAT Inc.</td>
            <td><asp:DropDownList ID="cboDefVatInc" runat="server">
                    <asp:ListItem Value="" Text=""></asp:ListItem>
                    <asp:ListItem Value="Y" Text="Yes" Selected="True"></asp:ListItem>
                    <asp:ListItem Value="N" Text="No"></asp:ListItem>
                </asp:DropDownList></td>
        </tr>
        <tr>
            <td class="lbl">Bill To</td>
            <td><asp:DropDownList ID="cboBillTo" runat="server"></asp:DropDownList></td>
            <td></td><td></td>
        </tr>
    </table>
    </td>
    <td id="tdUDF" runat="server" style="vertical-align: top">
        <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
    </td>
    </tr></table>

    <div style="display: none">
        <asp:TextBox ID="txtRow" runat="server"></asp:TextBox>
        <asp:TextBox ID="txtDimCode" runat="server"></asp:TextBox>
    </div>

    <p>
        <asp:Button ID="btnAddItem" runat="server" Text="Add Item" OnClientClick="ShowSearchItem(); return false;" />
        Barcode <asp:TextBox ID="txtItemSerialNo" runat="server"></asp:TextBox>
        <asp:Button ID="btnAddItemBySerial" runat="server" Text="Add" />
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
    </p>
    <div style="overflow-x: auto">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" DataKeyNames="bomID"
        OnRowDataBound="OnRowDataBound" AllowSorting="true" OnSorting="OnSorting">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:ImageButton ID="imgShowHide" runat="server" CommandArgument="Show" ImageUrl="~/images/plus.png" AlternateText="+" OnClick="Show_Hide_ChildGrid" />
                    <asp:Label ID="lblSolID" runat="server" Text='<%# Eval("solID") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblBomID" runat="server" Text='<%# Eval("bomID") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblBomClass" runat="server" Text='<%# Eval("bomClass") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblItemGroup" runat="server" Text='<%# Eval("itmsgrpcod") %>' style="display: none"></asp:Label>
                    <asp:Panel ID="pnlRawmaterials" runat="server" Visible="false">
                        <asp:GridView ID="gvRawmaterials" runat="server" AutoGenerateColumns="false" CssClass="grid" ShowFooter="true"
                            OnSelectedIndexChanged="gvRawmaterials_OnSelectedItemIndexChanged">
                            <Columns>
                                <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
                                <asp:BoundField DataField="itemnm" HeaderText="Description" />
                                <asp:BoundField DataField="bomQty" HeaderText="BOM Qty" />
                                <asp:BoundField DataField="qty" HeaderText="Qty" />
                                <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
                                <asp:TemplateField HeaderText="Unit Price">
                                    <ItemTemplate><asp:TextBox ID="txtRMUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Enabled="false"></asp:TextBox></ItemTemplate>
                                </asp:TemplateField>
                                <asp:BoundField DataField="lineTotal" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
                            </Columns>
                        </asp:GridView>
                    </asp:Panel>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" SortExpression="itemcd" />
            <asp:BoundField DataField="name" HeaderText="Description" SortExpression="name" />
            <asp:TemplateField HeaderText="Details">
                <ItemTemplate>
                    <asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("itemnm") %>' Width="200px"></asp:TextBox>
                    <asp:Label ID="lblDescription" runat="server" Text='<%# Eval("itemnm") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="UoM">
                <ItemTemplate>
                    <asp:Label ID="lblUOM" runat="server" Text='<%# Eval("UgpEntry") %>' Visible="false"></asp:Label>
                    <asp:DropDownList ID="cboGvUom" runat="server"></asp:DropDownList>
                    <asp:TextBox ID="txtUOM" runat="server" Text='<%# Eval("UoMCode") %>'></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Items per Unit">
                <ItemTemplate>
                    <asp:Label ID="lblItemsPerUnit" runat="server" Text='<%# Eval("ItemsPerUnit") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtItemsPerUnit" runat="server" Text='<%# Eval("ItemsPerUnit") %>'></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Warehouse">
                <ItemTemplate>
                    <asp:Label ID="lblWrhse" runat="server" Text='<%# Eval("wrhse") %>' Visible="false"></asp:Label>
                    <asp:DropDownList ID="cboGvWarehouse" runat="server"></asp:DropDownList>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Warranty">
                <ItemTemplate>
                    <asp:TextBox ID="txtWarranty" runat="server" Text='<%# Eval("WarrntTmpl") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenWarranty(this);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Inventory UoM">
                <ItemTemplate><asp:Label ID="lblInventoryUoM" runat="server" Text='<%# Eval("inventoryUoM") %>'></asp:Label></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Quantity">
                <ItemTemplate>
                    <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>' OnTextChanged="OnTextChanged"></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Unit Price">
                <ItemTemplate>
                    <asp:Label ID="lblUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtUnitPrice" runat="server" Text='<%# Eval("uprice") %>'></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Discount %">
                <ItemTemplate>
                    <asp:Label ID="lblDiscount" runat="server" Text='<%# Eval("discount") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtDiscount" runat="server" Text='<%# Eval("discount") %>'></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Discount Amount">
                <ItemTemplate>
                    <asp:Label ID="lblDiscountAmount" runat="server" Text='<%# Eval("discountamount") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtDiscountAmount" runat="server" Text='<%# Eval("discountamount") %>'></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="VAT Inc.">
                <ItemTemplate>
                    <asp:Label ID="lblVATInc" runat="server" Text='<%# Eval("vatinc") %>' Visible="false"></asp:Label>
                    <asp:DropDownList ID="cboVATInc" runat="server"></asp:DropDownList>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Tax Code">
                <ItemTemplate>
                    <asp:Label ID="lblTaxCode" runat="server" Text='<%# Eval("taxCode") %>' Visible="false"></asp:Label>
                    <asp:DropDownList ID="cboGvTaxCode" runat="server"></asp:DropDownList>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="taxAmount" HeaderText="Tax Amount" ItemStyle-HorizontalAlign="Right" />
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord"
                        CommandArgument='<%# Eval("solID") + ";" + Eval("bomClass") + ";" + Eval("bomID") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="lineTotal" HeaderText="Total" ItemStyle-HorizontalAlign="Right" SortExpression="lineTotal" />
            <asp:BoundField DataField="lineCurrency" HeaderText="Currency" />
            <asp:BoundField DataField="serNo" HeaderText="Serial No." />
            <asp:TemplateField HeaderText="Dimension 1">
                <ItemTemplate>
                    <asp:Label ID="lblOcrCode" runat="server" Text='<%# Eval("ocrCode") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtOcrCode" runat="server" Text='<%# Eval("ocrCode") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 1);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 2">
                <ItemTemplate>
                    <asp:Label ID="lblOcrCode2" runat="server" Text='<%# Eval("ocrCode2") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtOcrCode2" runat="server" Text='<%# Eval("ocrCode2") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 2);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 3">
                <ItemTemplate>
                    <asp:Label ID="lblOcrCode3" runat="server" Text='<%# Eval("ocrCode3") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtOcrCode3" runat="server" Text='<%# Eval("ocrCode3") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 3);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 4">
                <ItemTemplate>
                    <asp:Label ID="lblOcrCode4" runat="server" Text='<%# Eval("ocrCode4") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtOcrCode4" runat="server" Text='<%# Eval("ocrCode4") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 4);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 5">
                <ItemTemplate>
                    <asp:Label ID="lblOcrCode5" runat="server" Text='<%# Eval("ocrCode5") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtOcrCode5" runat="server" Text='<%# Eval("ocrCode5") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 5);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    </div>

    <table class="doc" style="width: 100%"><tr>
        <td style="width: 50%">
            <table class="doc">
                <tr><td class="lbl">Sales Person</td><td><asp:DropDownList ID="cbosalesPerson" runat="server"></asp:DropDownList></td></tr>
                <tr><td class="lbl">Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Width="300px"></asp:TextBox></td></tr>
            </table>
        </td>
        <td>
            <table class="doc">
                <tr><td class="lbl">Currency</td><td><asp:TextBox ID="txtDocCurrency" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                <tr><td class="lbl">Total Before Discount</td><td><asp:TextBox ID="txtTotalBeforeDiscount" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                <tr><td class="lbl">Discount %</td><td><asp:TextBox ID="txtDiscountPercentage" runat="server" Text="0" AutoPostBack="true" OnTextChanged="txtDiscountPercentage_TextChanged"></asp:TextBox></td></tr>
                <tr><td class="lbl">Discount</td><td><asp:TextBox ID="txtDiscount" runat="server"></asp:TextBox></td></tr>
                <tr><td class="lbl">Freight</td><td><asp:TextBox ID="txtFreight" runat="server"></asp:TextBox></td></tr>
                <tr><td class="lbl">Tax</td><td><asp:TextBox ID="txtTax" runat="server"></asp:TextBox></td></tr>
                <tr><td class="lbl">Total Payment Due</td><td><asp:TextBox ID="txtTotalPaymentDue" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            </table>
        </td>
    </tr></table>

    <asp:Panel ID="ActionPanel" runat="server">
        <asp:Button ID="btnEdit" runat="server" Text="Edit" Visible="false" />
        <asp:Button ID="btnSaveAsDraft" runat="server" Text="Save as Draft" OnClientClick="ShowLoader();" />
        <asp:Button ID="btnPost" runat="server" Text="Post" OnClientClick="ShowLoader();" />
        <asp:Button ID="btnCopyFrom" runat="server" Text="Copy From Sales Quotation" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close Document" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" onclick="ToggleDropdown('ulPrint');">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu" style="left: 0; right: auto"></ul>
        </span>
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </asp:Panel>

    <%-- customer search --%>
    <div id="divSearchCustomer" class="modal"><div class="modal-content">
        <h5>Search Customer</h5>
        <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
                    <asp:BoundField DataField="paymentTerms" HeaderText="Terms" />
                    <asp:BoundField DataField="currencyCode" HeaderText="Currency" />
                    <asp:BoundField DataField="groupCode" HeaderText="Group" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvCustomerList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- item search --%>
    <div id="divSearchItem" class="modal"><div class="modal-content">
        <h5>Search Item</h5>
        <asp:UpdatePanel ID="UpdatePanelItem" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                    <asp:BoundField DataField="itmcode" HeaderText="Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Name" />
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnSelect" runat="server" Text="Add Selected" OnClientClick="ShowLoader();" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnSelect" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- dimension search --%>
    <div id="divSearchDimension" class="modal"><div class="modal-content">
        <h5>Search Dimension</h5>
        <asp:UpdatePanel ID="UpdatePanelDimension" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchDimension" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchDimension" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchDimension();" />
            <asp:GridView ID="gvDimensionList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="prcCode" HeaderText="Code" />
                    <asp:BoundField DataField="prcName" HeaderText="Name" />
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:Label ID="lblGvDimcoded" runat="server" Text='<%# Eval("dimcode") %>' style="display: none"></asp:Label>
                            <asp:Label ID="lblGvRow" runat="server" Text='<%# Eval("iRow") %>' style="display: none"></asp:Label>
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvDimensionList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- warranty search --%>
    <div id="divSearchWarranty" class="modal"><div class="modal-content">
        <h5>Search Warranty Template</h5>
        <asp:UpdatePanel ID="UpdatePanelWarranty" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchWarranty" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchWarranty" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchWarranty();" />
            <asp:GridView ID="gvWarranty" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="TmpltName" HeaderText="Template" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvWarranty" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- copy from sales quotation --%>
    <div id="divCopyFrom" class="modal"><div class="modal-content">
        <h5>Copy From Sales Quotation</h5>
        <asp:UpdatePanel ID="UpdatePanelCopyFrom" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtFindTransNo" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchTransNo" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideCopyFrom();" />
            <asp:HiddenField ID="hdnSelected" runat="server" />
            <asp:GridView ID="gvCopyFrom" runat="server" AutoGenerateColumns="false" CssClass="grid" DataKeyNames="transNo"
                OnRowDataBound="OnRowDataBoundLine">
                <Columns>
                    <asp:CommandField ShowSelectButton="true" SelectText="Copy All" />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="transNo" HeaderText="Quotation No." />
                    <asp:BoundField DataField="customerName" HeaderText="Customer" />
                    <asp:TemplateField HeaderText="Lines">
                        <ItemTemplate>
                            <asp:GridView ID="gvLine" runat="server" AutoGenerateColumns="false" CssClass="grid">
                                <Columns>
                                    <asp:TemplateField>
                                        <ItemTemplate><input type="checkbox" class="copyline" value='<%# Eval("transno") + "|" + Eval("itemcd") + "|" + Eval("openQty") + "|" + Eval("sqlID") %>' /></ItemTemplate>
                                    </asp:TemplateField>
                                    <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
                                    <asp:BoundField DataField="itemnm" HeaderText="Description" />
                                    <asp:BoundField DataField="openQty" HeaderText="Open Qty" />
                                </Columns>
                            </asp:GridView>
                        </ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnChoose" runat="server" Text="Copy Selected Lines" OnClientClick="CollectSelected();" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvCopyFrom" /><asp:PostBackTrigger ControlID="btnChoose" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- approval request --%>
    <div id="divForApproval" class="modal"><div class="modal-content">
        <h5>This document needs approval</h5>
        Remarks<br />
        <asp:TextBox ID="txtApprovalRemarks" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox>
        <p><asp:Button ID="btnForApproval" runat="server" Text="Send for Approval" />
            <input type="button" value="Cancel" onclick="HideForApproval();" /></p>
    </div></div>

    <%-- close document --%>
    <div id="divCloseDocument" class="modal"><div class="modal-content">
        <h5>Close Document</h5>
        <asp:UpdatePanel ID="UpdatePanelCloseDocument" runat="server"><ContentTemplate>
            <asp:GridView ID="gvCloseDocumentList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
                    <asp:BoundField DataField="itemnm" HeaderText="Description" />
                    <asp:TemplateField HeaderText="Open Qty">
                        <ItemTemplate>
                            <asp:Label ID="lblopenQty" runat="server" Text='<%# Eval("openQty") %>'></asp:Label>
                            <asp:Label ID="lblGVLineID" runat="server" Text='<%# Eval("solID") %>' style="display: none"></asp:Label>
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Reason">
                        <ItemTemplate><asp:DropDownList ID="cboGvReason" runat="server"></asp:DropDownList></ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnCloseDocument" runat="server" Text="Close Document" />
            <input type="button" value="Cancel" onclick="HideCloseDocument();" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnCloseDocument" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
