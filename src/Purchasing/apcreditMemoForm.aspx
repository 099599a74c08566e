<%@ Page Title="A/P Credit Memo" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.APCreditMemoForm" %>

<asp:Content ID="HeadContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { vertical-align: top; padding: 2px 6px; }
        .gvText { border: none; background: transparent; }
        .gvTextEdit { border: 1px solid #aaa; }
    </style>
    <script type="text/javascript">
        function ShowSearchVendor() { ShowPopup('divSearchVendor'); }
        function HideSearchVendor() { HidePopup('divSearchVendor'); }
        function ShowCopyFrom() { ShowPopup('divCopyFrom'); }
        function ShowCopyFromReturn() { ShowPopup('divCopyFromReturn'); }
        function HideCopyFromReturn() { HidePopup('divCopyFromReturn'); }
        function HideCopyFrom() { HidePopup('divCopyFrom'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowSerialPop() { ShowPopup('divSerial'); }
        function HideSerialPop() { HidePopup('divSerial'); }
        function ShowSearchDimension() { ShowPopup('divSearchDimension'); }
        function HideSearchDimension() { HidePopup('divSearchDimension'); }
        function ShowForApproval() { ShowPopup('divForApproval'); }
        function HideForApproval() { HidePopup('divForApproval'); }
        function ShowDownPaymentPop() { ShowPopup('divDownPayment'); }
        function HideDownPaymentPop() { HidePopup('divDownPayment'); }
        function ShowWithHoldingTaxPop() { ShowPopup('divWithHoldingTax'); }
        function HideWithHoldingTaxPop() { HidePopup('divWithHoldingTax'); }
        function ShowSearchWTax() { ShowPopup('divSearchWTax'); }
        function HideSearchWTax() { HidePopup('divSearchWTax'); }
        function clickUpload() { ShowPopup('divUpload'); }
        function HideclickUpload() { HidePopup('divUpload'); }
        // dimension search for one line: the row index and the dimension number go to txtRow / txtDimCode
        function SearchDimension(link, dimCode) {
            var tr = link.closest('tr'), rows = ctl('gvList').rows, row = 0;
            for (var i = 0; i < rows.length; i++) if (rows[i] === tr) row = i - 1;
            ctl('txtRow').value = row; ctl('txtDimCode').value = dimCode;
            ShowSearchDimension();
        }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc" style="width: 100%">
        <tr>
            <td id="tdMain" runat="server" style="width: 75%">
                <table class="doc">
                    <tr>
                        <td>Vendor</td>
                        <td><asp:TextBox ID="txtVendorCode" runat="server" ReadOnly="true"></asp:TextBox>
                            <a id="lnkSearchVendor" runat="server" href="#" class="noloader" onclick="ShowSearchVendor(); return false;">Search</a></td>
                        <td>Document No.</td>
                        <td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox>
                            <asp:Label ID="lblStatus" runat="server" Font-Bold="true"></asp:Label>
                            <asp:Label ID="lblApprovalStatus" runat="server"></asp:Label>
                            <asp:Label ID="lblAddedByUser" runat="server" Visible="false"></asp:Label></td>
                    </tr>
                    <tr>
                        <td>Name</td>
                        <td><asp:TextBox ID="txtVendorName" runat="server" ReadOnly="true"></asp:TextBox></td>
                        <td>Posting Date</td>
                        <td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td>
                    </tr>
                    <tr>
                        <td>Payment Terms</td>
                        <td><asp:DropDownList ID="cboPaymentTerms" runat="server" AutoPostBack="true"></asp:DropDownList></td>
                        <td>Due Date</td>
                        <td><asp:TextBox ID="txtDeliveryDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDeliveryDate" Format="MM/dd/yyyy" /></td>
                    </tr>
                    <tr>
                        <td>Vendor Ref. No.</td>
                        <td><asp:TextBox ID="txtVendorRefNo" runat="server"></asp:TextBox></td>
                        <td>Document Date</td>
                        <td><asp:TextBox ID="txtDocumentDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtDocumentDate" Format="MM/dd/yyyy" /></td>
                    </tr>
                    <tr>
                        <td>Document Type</td>
                        <td><asp:DropDownList ID="cboDocType" runat="server">
                                <asp:ListItem Value="Item" Text="Item"></asp:ListItem>
                                <asp:ListItem Value="Service" Text="Service"></asp:ListItem>
                            </asp:DropDownList></td>
                        <td>Currency</td>
                        <td><asp:DropDownList ID="cboCurrency" runat="server"></asp:DropDownList>
                            Rate <asp:TextBox ID="txtExchangeRate" runat="server" Text="1" Width="60px"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Warehouse</td>
                        <td><asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList></td>
                        <td>VAT Inclusive</td>
                        <td><asp:DropDownList ID="cboDefVatInc" runat="server">
                                <asp:ListItem Value="" Text=""></asp:ListItem>
                                <asp:ListItem Value="Y" Text="Yes"></asp:ListItem>
                                <asp:ListItem Value="N" Text="No" Selected="True"></asp:ListItem>
                            </asp:DropDownList></td>
                    </tr>
                </table>
            </td>
            <td id="tdUDF" runat="server">
                <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
            </td>
        </tr>
    </table>

    <p>
        <asp:Button ID="btnAddItem" runat="server" Text="Add Item" OnClientClick="ShowSearchItem(); return false;" />
        Barcode <asp:TextBox ID="txtItemSerialNo" runat="server"></asp:TextBox>
        <asp:Button ID="btnAddItemBySerial" runat="server" Text="Add" />
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
        <span style="display: none">
            <asp:TextBox ID="txtRow" runat="server"></asp:TextBox>
            <asp:TextBox ID="txtDimCode" runat="server"></asp:TextBox>
        </span>
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" DataKeyNames="bomID"
        OnRowDataBound="OnRowDataBound" EmptyDataText="No line.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:ImageButton ID="imgShowHide" runat="server" CommandArgument="Show" ImageUrl="~/images/plus.png" AlternateText="+"
                        OnClick="Show_Hide_ChildGrid" Visible='<%# IsFG(Eval("bomClass").ToString(), System.Convert.ToDouble(Eval("bomID"))) %>' />
                    <span style="display: none">
                        <asp:Label ID="lblBomClass" runat="server" Text='<%# Eval("bomClass") %>'></asp:Label>
                        <asp:Label ID="lblBomID" runat="server" Text='<%# Eval("bomID") %>'></asp:Label>
                        <asp:Label ID="lblID" runat="server" Text='<%# Eval("id") %>'></asp:Label>
                        <asp:Label ID="lblItemGroup" runat="server" Text='<%# Eval("itmsgrpcod") %>'></asp:Label>
                        <asp:Label ID="lblInventoryUoM" runat="server" Text='<%# Eval("inventoryUoM") %>'></asp:Label>
                        <asp:Label ID="lblUOM" runat="server" Text='<%# Eval("UgpEntry") %>'></asp:Label>
                        <asp:Label ID="lblItemsPerUnit" runat="server" Text='<%# Eval("ItemsPerUnit") %>'></asp:Label>
                        <asp:Label ID="lblDescription" runat="server" Text='<%# Eval("itemnm") %>'></asp:Label>
                        <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>'></asp:Label>
                        <asp:Label ID="lblUnitPrice" runat="server" Text='<%# Eval("uprice") %>'></asp:Label>
                        <asp:Label ID="lblDiscount" runat="server" Text='<%# Eval("discount") %>'></asp:Label>
                        <asp:Label ID="lblDiscountAmount" runat="server" Text='<%# Eval("discountamount") %>'></asp:Label>
                        <asp:Label ID="lblTaxCode" runat="server" Text='<%# Eval("taxCode") %>'></asp:Label>
                        <asp:Label ID="lblWrhse" runat="server" Text='<%# Eval("wrhse") %>'></asp:Label>
                        <asp:Label ID="lblVATInc" runat="server" Text='<%# Eval("vatinc") %>'></asp:Label>
                        <asp:Label ID="lblGvWtax" runat="server" Text='<%# Eval("wTax") %>'></asp:Label>
                        <asp:Label ID="lblOcrCode" runat="server" Text='<%# Eval("ocrCode") %>'></asp:Label>
                        <asp:Label ID="lblOcrCode2" runat="server" Text='<%# Eval("ocrCode2") %>'></asp:Label>
                        <asp:Label ID="lblOcrCode3" runat="server" Text='<%# Eval("ocrCode3") %>'></asp:Label>
                        <asp:Label ID="lblOcrCode4" runat="server" Text='<%# Eval("ocrCode4") %>'></asp:Label>
                        <asp:Label ID="lblOcrCode5" runat="server" Text='<%# Eval("ocrCode5") %>'></asp:Label>
                    </span>
                    <asp:Panel ID="pnlRawmaterials" runat="server" Visible="false">
                        <asp:GridView ID="gvRawmaterials" runat="server" AutoGenerateColumns="false" CssClass="grid" ShowFooter="true"
                            OnSelectedIndexChanged="gvRawmaterials_OnSelectedItemIndexChanged">
                            <Columns>
                                <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
                                <asp:BoundField DataField="itemnm" HeaderText="Description" />
                                <asp:BoundField DataField="openQty" HeaderText="Open Qty" />
                                <asp:BoundField DataField="qty" HeaderText="Qty" />
                                <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
                                <asp:TemplateField HeaderText="Unit Price">
                                    <ItemTemplate>
                                        <asp:TextBox ID="txtRMUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Width="80px"></asp:TextBox>
                                    </ItemTemplate>
                                </asp:TemplateField>
                                <asp:BoundField DataField="lineTotal" HeaderText="Total" />
                            </Columns>
                        </asp:GridView>
                    </asp:Panel>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="itemcd" HeaderText="Code" />
            <asp:TemplateField HeaderText="Description">
                <ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("itemnm") %>'></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Qty">
                <ItemTemplate><asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>' Width="70px"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="openQty" HeaderText="Open Qty" />
            <asp:TemplateField HeaderText="UoM">
                <ItemTemplate><asp:DropDownList ID="cboGvUom" runat="server"></asp:DropDownList>
                    <asp:TextBox ID="txtUOM" runat="server" Text='<%# Eval("UoMCode") %>' Width="50px"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Warehouse">
                <ItemTemplate><asp:DropDownList ID="cboGvWarehouse" runat="server"></asp:DropDownList></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Unit Price">
                <ItemTemplate><asp:TextBox ID="txtUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Width="90px"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Discount % / Amount">
                <ItemTemplate><asp:TextBox ID="txtDiscount" runat="server" Text='<%# Eval("discount") %>' Width="50px"></asp:TextBox>
                    <asp:TextBox ID="txtDiscountAmount" runat="server" Text='<%# Eval("discountamount") %>' Width="60px"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="VAT Inc.">
                <ItemTemplate><asp:DropDownList ID="cboVATInc" runat="server"></asp:DropDownList></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Tax Code">
                <ItemTemplate><asp:DropDownList ID="cboGvTaxCode" runat="server"></asp:DropDownList></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="WTax">
                <ItemTemplate><asp:DropDownList ID="cboGvWtax" runat="server"></asp:DropDownList></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="bomClass" HeaderText="BOM" />
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkDelete" runat="server" OnClick="DeleteRecord" Text="Delete"
                        CommandArgument='<%# Eval("id") + ";" + Eval("bomClass") + ";" + Eval("bomID") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Items per Unit">
                <ItemTemplate><asp:TextBox ID="txtItemsPerUnit" runat="server" Text='<%# Eval("ItemsPerUnit") %>' Width="50px"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="taxAmount" HeaderText="Tax" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="inventoryUoM" HeaderText="Inventory UoM" />
            <asp:BoundField DataField="lineTotal" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="lineCurrency" HeaderText="Currency" />
            <asp:BoundField DataField="manageItemBy" HeaderText="Managed By" />
            <asp:CommandField ShowSelectButton="true" SelectText="Serials" />
            <asp:TemplateField HeaderText="Dimension 1">
                <ItemTemplate><asp:TextBox ID="txtOcrCode" runat="server" Text='<%# Eval("ocrCode") %>' Width="70px"></asp:TextBox>
                    <a href="#" class="noloader" onclick="SearchDimension(this, 1); return false;">...</a></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 2">
                <ItemTemplate><asp:TextBox ID="txtOcrCode2" runat="server" Text='<%# Eval("ocrCode2") %>' Width="70px"></asp:TextBox>
                    <a href="#" class="noloader" onclick="SearchDimension(this, 2); return false;">...</a></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 3">
                <ItemTemplate><asp:TextBox ID="txtOcrCode3" runat="server" Text='<%# Eval("ocrCode3") %>' Width="70px"></asp:TextBox>
                    <a href="#" class="noloader" onclick="SearchDimension(this, 3); return false;">...</a></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 4">
                <ItemTemplate><asp:TextBox ID="txtOcrCode4" runat="server" Text='<%# Eval("ocrCode4") %>' Width="70px"></asp:TextBox>
                    <a href="#" class="noloader" onclick="SearchDimension(this, 4); return false;">...</a></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 5">
                <ItemTemplate><asp:TextBox ID="txtOcrCode5" runat="server" Text='<%# Eval("ocrCode5") %>' Width="70px"></asp:TextBox>
                    <a href="#" class="noloader" onclick="SearchDimension(this, 5); return false;">...</a></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>

    <table class="doc" style="width: 100%">
        <tr>
            <td style="width: 50%">
                Buyer <asp:DropDownList ID="cbosalesPerson" runat="server"></asp:DropDownList><br />
                Remarks<br />
                <asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Width="90%"></asp:TextBox><br />
                <asp:Label ID="lblTotalQty" runat="server"></asp:Label>
            </td>
            <td>
                <table class="doc">
                    <tr><td>Total Before Discount</td><td><asp:TextBox ID="txtTotalBeforeDiscount" runat="server" ReadOnly="true"></asp:TextBox>
                        <asp:TextBox ID="txtDocCurrency" runat="server" ReadOnly="true" Width="40px"></asp:TextBox></td></tr>
                    <tr><td>Discount</td><td><asp:TextBox ID="txtDiscount" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Freight</td><td><asp:TextBox ID="txtFreight" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Tax</td><td><asp:TextBox ID="txtTax" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                    <tr><td>Withholding Tax</td>
                        <td><asp:TextBox ID="txtWtaxAmount" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                    <tr><td>Down Payment</td>
                        <td><asp:TextBox ID="txtDownPayment" runat="server" Text="0" ReadOnly="true"></asp:TextBox></td></tr>
                    <tr><td>Total Payment Due</td><td><asp:TextBox ID="txtTotalPaymentDue" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                    <tr><td>Balance</td><td><asp:TextBox ID="txtBalance" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                </table>
            </td>
        </tr>
    </table>

    <asp:Panel ID="ActionPanel" runat="server">
        <asp:Button ID="btnEdit" runat="server" Text="Edit" Visible="false" />
        <asp:Button ID="btnSaveAsDraft" runat="server" Text="Save as Draft" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCopyFrom" runat="server" Text="Copy From A/P Invoice" />
        <asp:Button ID="btnCopyFromReturn" runat="server" Text="Copy From Goods Return" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close Document" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" onclick="ToggleDropdown('ulPrint');">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu"></ul>
        </span>
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </asp:Panel>

    <%-- vendor search --%>
    <div id="divSearchVendor" class="modal">
        <div class="modal-content">
            <h5>Search Vendor</h5>
            <asp:Panel ID="pnlSearchVendor" runat="server" DefaultButton="btnSearchVendor">
                <asp:TextBox ID="txtSearchVendor" runat="server"></asp:TextBox>
                <asp:Button ID="btnSearchVendor" runat="server" Text="Search" />
                <input type="button" value="Close" onclick="HideSearchVendor();" />
            </asp:Panel>
            <asp:GridView ID="gvVendorList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="VendorName" HeaderText="Name" />
                    <asp:BoundField DataField="paymentTerms" HeaderText="Payment Terms" />
                    <asp:BoundField DataField="currencyCode" HeaderText="Currency" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- copy from A/P invoice --%>
    <div id="divCopyFrom" class="modal">
        <div class="modal-content">
            <h5>Copy From A/P Invoice</h5>
            <asp:Panel ID="pnlgvCopyFrom" runat="server" DefaultButton="btnSearchTransNo">
                <asp:TextBox ID="txtFindTransNo" runat="server"></asp:TextBox>
                <asp:Button ID="btnSearchTransNo" runat="server" Text="Search" />
                <input type="button" value="Close" onclick="HidePopup('divCopyFrom');" />
            </asp:Panel>
            <asp:GridView ID="gvCopyFrom" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No open A/P invoice.">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Document No." />
                    <asp:BoundField DataField="refno" HeaderText="Ref. No." />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="vendorname" HeaderText="Vendor" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- copy from goods return (its search runs btnCopyFromReturn) --%>
    <div id="divCopyFromReturn" class="modal">
        <div class="modal-content">
            <h5>Copy From Goods Return</h5>
            <asp:Panel ID="pnlgvCopyFromReturn" runat="server" DefaultButton="btnSearchReturn">
                <asp:TextBox ID="txtFindTransNoReturn" runat="server"></asp:TextBox>
                <asp:Button ID="btnSearchReturn" runat="server" Text="Search" OnClientClick="ctl('btnCopyFromReturn').click(); return false;" />
                <input type="button" value="Close" onclick="HidePopup('divCopyFromReturn');" />
            </asp:Panel>
            <asp:GridView ID="gvCopyFromReturn" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No open goods return.">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Document No." />
                    <asp:BoundField DataField="refno" HeaderText="Ref. No." />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="vendorname" HeaderText="Vendor" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- item / GL account search --%>
    <div id="divSearchItem" class="modal">
        <div class="modal-content">
            <h5>Search Item / Account</h5>
            <asp:Panel ID="pnlSearchItem" runat="server" DefaultButton="btnSearchItem">
                <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
                <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
                <input type="button" value="Close" onclick="HideSearchItem();" />
            </asp:Panel>
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField>
                        <ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate>
                    </asp:TemplateField>
                    <asp:BoundField DataField="itmcode" HeaderText="Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Description" />
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnSelect" runat="server" Text="Add Selected" />
        </div>
    </div>

    <%-- serial / batch selection --%>
    <div id="divSerial" class="modal">
        <div class="modal-content">
            <h5>Serial / Batch Numbers</h5>
            <asp:TextBox ID="txtItemCodePop" runat="server" ReadOnly="true"></asp:TextBox>
            <asp:TextBox ID="txtItemNamePop" runat="server" ReadOnly="true"></asp:TextBox>
            Qty <asp:TextBox ID="txtItemQtyPop" runat="server" ReadOnly="true" Width="60px"></asp:TextBox>
            <asp:Label ID="lblUOMPop" runat="server"></asp:Label>
            per unit <asp:TextBox ID="txtItemsPerUnitPop" runat="server" ReadOnly="true" Width="50px"></asp:TextBox>
            <asp:TextBox ID="txtItemLineID" runat="server" style="display: none"></asp:TextBox>
            <div><asp:Label ID="lblSerialPopStat" runat="server" ForeColor="#d32f2f"></asp:Label></div>
            <asp:GridView ID="gvSerial" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField>
                        <ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate>
                    </asp:TemplateField>
                    <asp:BoundField DataField="serialNo" HeaderText="Serial / Batch No." />
                    <asp:BoundField DataField="expirationdate" HeaderText="Expiration" />
                    <asp:BoundField DataField="remqty" HeaderText="Remaining" />
                    <asp:TemplateField HeaderText="Selected">
                        <ItemTemplate><asp:TextBox ID="txtSelected" runat="server" Text='<%# Eval("qty") %>' Width="60px"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
            Total selected <asp:Label ID="lblTotalSelected" runat="server"></asp:Label> <asp:Label ID="lblUoMSelected" runat="server"></asp:Label>
            <asp:Button ID="btnAddSerialNoPop" runat="server" Text="Save" />
            <input type="button" value="Close" onclick="HideSerialPop();" />
        </div>
    </div>

    <%-- dimension (cost center) search --%>
    <div id="divSearchDimension" class="modal">
        <div class="modal-content">
            <h5>Search Dimension</h5>
            <asp:Panel ID="pnlSearchDimension" runat="server" DefaultButton="btnSearchDimension">
                <asp:TextBox ID="txtSearchDimension" runat="server"></asp:TextBox>
                <asp:Button ID="btnSearchDimension" runat="server" Text="Search" />
                <input type="button" value="Close" onclick="HideSearchDimension();" />
            </asp:Panel>
            <asp:GridView ID="gvDimensionList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="prcCode" HeaderText="Code" />
                    <asp:BoundField DataField="prcName" HeaderText="Name" />
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:Label ID="lblGvDimcoded" runat="server" Text='<%# Eval("dimcode") %>' Visible="false"></asp:Label>
                            <asp:Label ID="lblGvRow" runat="server" Text='<%# Eval("iRow") %>' Visible="false"></asp:Label>
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- request for approval --%>
    <div id="divForApproval" class="modal">
        <div class="modal-content">
            <h5>This document needs approval</h5>
            Remarks<br />
            <asp:TextBox ID="txtApprovalRemarks" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox><br />
            <asp:Button ID="btnForApproval" runat="server" Text="Send for Approval" />
            <input type="button" value="Close" onclick="HideForApproval();" />
        </div>
    </div>

</asp:Content>
