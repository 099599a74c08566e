<%@ Page Title="Return Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.NewReturnForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .gvText { border: none; background: transparent; }
        .gvTextEdit { background: #fffde7; }
        .modal-content.wide { max-width: 900px; }
    </style>
    <script type="text/javascript">
        function ShowCopyFrom() { ShowPopup('divCopyFrom'); }
        function HideCopyFrom() { HidePopup('divCopyFrom'); }
        function ShowCopyFromSO() { ShowPopup('divCopyFromSO'); }
        function HideCopyFromSO() { HidePopup('divCopyFromSO'); }
        function ShowSerialPop() { ShowPopup('divSerial'); }
        function HideSerialPop() { HidePopup('divSerial'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchDimension() { ShowPopup('divSearchDimension'); }
        function HideSearchDimension() { HidePopup('divSearchDimension'); }
        function ShowSearchWarranty() { ShowPopup('divSearchWarranty'); }
        function HideSearchWarranty() { HidePopup('divSearchWarranty'); }
        function ShowForApproval() { ShowPopup('divForApproval'); }
        function HideForApproval() { HidePopup('divForApproval'); }
        function ShowDownPaymentPop() { ShowPopup('divDownPayment'); }
        function HideDownPaymentPop() { HidePopup('divDownPayment'); }
        function ShowWithHoldingTaxPop() { ShowPopup('divWithHoldingTax'); }
        function HideWithHoldingTaxPop() { HidePopup('divWithHoldingTax'); }
        function ShowSearchWTax() { ShowPopup('divSearchWTax'); }
        function HideSearchWTax() { HidePopup('divSearchWTax'); }
        // the line (row index of gvList) a dimension or warranty search is for
        function LineIndex(el) {
            var tr = el.closest('tr'), rows = tr.parentNode.children, n = -1;
            for (var i = 0; i < rows.length; i++) { if (rows[i].querySelector('th') == null) n++; if (rows[i] === tr) return n; }
            return n;
        }
        function OpenSearchDimension(el, dimCode) {
            ctl('txtRow').value = LineIndex(el); ctl('txtDimCode').value = dimCode; ShowSearchDimension(); return false;
        }
        function OpenSearchWarranty(el) { ctl('txtRow').value = LineIndex(el); ShowSearchWarranty(); return false; }
        // copy from deliveries: the ticked lines go to hdnSelected as transno|itemcd|qty|dellID@
        function CollectDeliveryLines() {
            var v = '', boxes = document.querySelectorAll('input.chkDelLine:checked');
            for (var i = 0; i < boxes.length; i++) v += boxes[i].value + '@';
            ctl('hdnSelected').value = v;
            return true;
        }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc" style="width: 100%">
        <tr>
            <td id="tdMain" runat="server" style="width: 75%">
                <div>Status <asp:Label ID="lblStatus" runat="server" Font-Bold="true"></asp:Label>
                    &nbsp; Approval <asp:Label ID="lblApprovalStatus" runat="server"></asp:Label>
                    &nbsp; Added by <asp:Label ID="lblAddedByUser" runat="server"></asp:Label></div>
                <table>
                    <tr>
                        <td>Customer</td>
                        <td><asp:TextBox ID="txtCustomerCode" runat="server" ReadOnly="true"></asp:TextBox>
                            <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td>
                        <td>No.</td>
                        <td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Name</td>
                        <td><asp:TextBox ID="txtCustomerName" runat="server" ReadOnly="true"></asp:TextBox></td>
                        <td>Posting Date</td>
                        <td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td>
                    </tr>
                    <tr>
                        <td>Payment Terms</td>
                        <td><asp:UpdatePanel ID="UpdatePanelTransDate" runat="server"><ContentTemplate>
                            <asp:DropDownList ID="cboPaymentTerms" runat="server" AutoPostBack="true"></asp:DropDownList>
                            </ContentTemplate></asp:UpdatePanel></td>
                        <td>Due Date</td>
                        <td><asp:TextBox ID="txtDeliveryDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDeliveryDate" Format="MM/dd/yyyy" /></td>
                    </tr>
                    <tr>
                        <td>Customer Ref. No.</td>
                        <td><asp:TextBox ID="txtCustomerRefNo" runat="server"></asp:TextBox></td>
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
                            Rate <asp:TextBox ID="txtExchangeRate" runat="server" Width="60px" Text="1"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Warehouse</td>
                        <td><asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList></td>
                        <td>Return Type</td>
                        <td><asp:DropDownList ID="cboReturnType" runat="server">
                                <asp:ListItem Value="" Text="- Select return type -"></asp:ListItem>
                                <asp:ListItem Value="Return" Text="Return to Stock"></asp:ListItem>
                                <asp:ListItem Value="ExchangeItem" Text="Exchange Item"></asp:ListItem>
                                <asp:ListItem Value="ReschedDel" Text="Reschedule Delivery"></asp:ListItem>
                            </asp:DropDownList>
                            <asp:DropDownList ID="DropDownList2" runat="server" Visible="false"></asp:DropDownList></td>
                    </tr>
                </table>
                <div style="display: none">
                    <asp:TextBox ID="txtRow" runat="server"></asp:TextBox>
                    <asp:TextBox ID="txtDimCode" runat="server"></asp:TextBox>
                </div>
            </td>
            <td id="tdUDF" runat="server" style="width: 25%">
                <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
            </td>
        </tr>
    </table>

    <div>
        <asp:Button ID="btnAddItem" runat="server" Text="Add Item" OnClientClick="ShowSearchItem(); return false;" />
        Serial / barcode <asp:TextBox ID="txtItemSerialNo" runat="server"></asp:TextBox>
        <asp:Button ID="btnAddItemBySerial" runat="server" Text="Add by Serial" />
    </div>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" DataKeyNames="bomID"
        OnRowDataBound="OnRowDataBound">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkSerial" runat="server" CommandName="Select" Text="Serial/Batch"></asp:LinkButton>
                    <asp:ImageButton ID="imgShowHide" runat="server" CommandArgument="Show" AlternateText="Components" ImageUrl="~/images/plus.png" OnClick="Show_Hide_ChildGrid" />
                    <asp:Label ID="lblDellID" runat="server" Text='<%# Eval("dellID") %>' Visible="false"></asp:Label>
                    <asp:Label ID="lblWrhse" runat="server" Text='<%# Eval("wrhse") %>' Visible="false"></asp:Label>
                    <asp:Label ID="lblBomClass" runat="server" Text='<%# Eval("bomClass") %>' Visible="false"></asp:Label>
                    <asp:Label ID="lblBomID" runat="server" Text='<%# Eval("bomID") %>' Visible="false"></asp:Label>
                    <asp:Panel ID="pnlRawmaterials" runat="server" Visible="false">
                        <asp:GridView ID="gvRawmaterials" runat="server" AutoGenerateColumns="false" CssClass="grid" ShowFooter="true"
                            OnSelectedIndexChanged="gvRawmaterials_OnSelectedItemIndexChanged">
                            <Columns>
                                <asp:BoundField DataField="itemcd" HeaderText="Component" />
                                <asp:BoundField DataField="itemnm" HeaderText="Name" />
                                <asp:BoundField DataField="qty" HeaderText="Quantity" />
                                <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
                                <asp:BoundField DataField="bomQty" HeaderText="BOM Qty" />
                                <asp:TemplateField HeaderText="Unit Price">
                                    <ItemTemplate><asp:TextBox ID="txtRMUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Width="80px"></asp:TextBox></ItemTemplate>
                                </asp:TemplateField>
                                <asp:BoundField DataField="lineTotal" HeaderText="Line Total" />
                            </Columns>
                        </asp:GridView>
                    </asp:Panel>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itemnm" HeaderText="Item Name" />
            <asp:TemplateField HeaderText="Quantity">
                <ItemTemplate>
                    <asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>' Width="70px"></asp:TextBox>
                    <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="UoM">
                <ItemTemplate>
                    <asp:DropDownList ID="cboGvUom" runat="server"></asp:DropDownList>
                    <asp:TextBox ID="txtUOM" runat="server" Text='<%# Eval("UoMCode") %>' Width="60px"></asp:TextBox>
                    <asp:Label ID="lblUOM" runat="server" Text='<%# Eval("UgpEntry") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="UoMCode" HeaderText="UoM Code" />
            <asp:TemplateField HeaderText="Items per Unit">
                <ItemTemplate>
                    <asp:TextBox ID="txtItemsPerUnit" runat="server" Text='<%# Eval("ItemsPerUnit") %>' Width="60px"></asp:TextBox>
                    <asp:Label ID="lblItemsPerUnit" runat="server" Text='<%# Eval("ItemsPerUnit") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Warehouse">
                <ItemTemplate>
                    <asp:DropDownList ID="cboGvWarehouse" runat="server"></asp:DropDownList>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord"
                        CommandArgument='<%# Eval("itemcd") + ";" + Eval("bomClass") + ";" + Eval("bomID") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="manageItemBy" HeaderText="Managed By" />
            <asp:TemplateField HeaderText="Serials">
                <ItemTemplate>
                    <asp:LinkButton ID="lnkViewSerial" runat="server" Text="View" OnClick="ViewSeialBatch"
                        CommandArgument='<%# Eval("itemcd") + ";" + Eval("itemnm") + ";" + Eval("qty") + ";" + Eval("manageItemBy") + ";" + Eval("dellID") + ";" + Eval("wrhse") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Reason">
                <ItemTemplate>
                    <asp:DropDownList ID="cboGvReason" runat="server"></asp:DropDownList>
                    <asp:Label ID="lblGvReason" runat="server" Text='<%# Eval("returnReason") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="noOfSerial" HeaderText="Serials Entered" />
            <asp:BoundField DataField="uprice" HeaderText="Unit Price" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="lineTotal" HeaderText="Line Total" ItemStyle-HorizontalAlign="Right" />
            <asp:TemplateField HeaderText="Dimension 1">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode" runat="server" Text='<%# Eval("ocrCode") %>' Width="70px"></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenSearchDimension(this, 1);">...</a>
                    <asp:Label ID="lblOcrCode" runat="server" Text='<%# Eval("ocrCode") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 2">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode2" runat="server" Text='<%# Eval("ocrCode2") %>' Width="70px"></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenSearchDimension(this, 2);">...</a>
                    <asp:Label ID="lblOcrCode2" runat="server" Text='<%# Eval("ocrCode2") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 3">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode3" runat="server" Text='<%# Eval("ocrCode3") %>' Width="70px"></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenSearchDimension(this, 3);">...</a>
                    <asp:Label ID="lblOcrCode3" runat="server" Text='<%# Eval("ocrCode3") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 4">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode4" runat="server" Text='<%# Eval("ocrCode4") %>' Width="70px"></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenSearchDimension(this, 4);">...</a>
                    <asp:Label ID="lblOcrCode4" runat="server" Text='<%# Eval("ocrCode4") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 5">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode5" runat="server" Text='<%# Eval("ocrCode5") %>' Width="70px"></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenSearchDimension(this, 5);">...</a>
                    <asp:Label ID="lblOcrCode5" runat="server" Text='<%# Eval("ocrCode5") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    <div>
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
    </div>

    <table class="doc">
        <tr>
            <td>Sales Employee<br /><asp:DropDownList ID="cbosalesPerson" runat="server"></asp:DropDownList><br />
                Remarks<br /><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="40"></asp:TextBox><br />
                <asp:Label ID="lblTotalQty" runat="server"></asp:Label>
            </td>
            <td>
                <table>
                    <tr><td>Total Before Discount</td><td><asp:TextBox ID="txtTotalBeforeDiscount" runat="server" ReadOnly="true" Text="0.00"></asp:TextBox></td></tr>
                    <tr><td>Discount</td><td><asp:TextBox ID="txtDiscount" runat="server" Text="0.00"></asp:TextBox></td></tr>
                    <tr><td>Freight</td><td><asp:TextBox ID="txtFreight" runat="server" Text="0.00"></asp:TextBox></td></tr>
                    <tr><td>Tax</td><td><asp:TextBox ID="txtTax" runat="server" Text="0.00"></asp:TextBox></td></tr>
                    <tr><td>Total Payment Due</td><td><asp:TextBox ID="txtTotalPaymentDue" runat="server" ReadOnly="true" Text="0.00"></asp:TextBox></td></tr>
                </table>
            </td>
        </tr>
    </table>

    <asp:Panel ID="ActionPanel" runat="server">
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSaveAsDraft" runat="server" Text="Save as Draft" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCopyFrom" runat="server" Text="Copy from Delivery" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" class="noloader" onclick="ToggleDropdown('ulPrint'); return false;">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu" style="left: 0; right: auto"></ul>
        </span>
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </asp:Panel>

    <%-- customer search --%>
    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Customer</h5>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server" UpdateMode="Conditional"><ContentTemplate>
                <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                    <Columns>
                        <asp:BoundField DataField="code" HeaderText="Code" />
                        <asp:BoundField DataField="customerName" HeaderText="Name" />
                        <asp:BoundField DataField="paymentTerms" HeaderText="Payment Terms" />
                        <asp:BoundField DataField="currencyCode" HeaderText="Currency" />
                        <asp:CommandField ShowSelectButton="true" />
                    </Columns>
                </asp:GridView>
            </ContentTemplate>
            <Triggers><asp:PostBackTrigger ControlID="gvCustomerList" /></Triggers>
            </asp:UpdatePanel>
        </div>
    </div>

    <%-- copy from delivery --%>
    <div id="divCopyFrom" class="modal">
        <div class="modal-content wide">
            <h5>Copy from Delivery</h5>
            <asp:TextBox ID="txtFindTransNo" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchTransNo" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideCopyFrom();" />
            <asp:UpdatePanel ID="UpdatePanelCopyFrom" runat="server" UpdateMode="Conditional"><ContentTemplate>
                <asp:GridView ID="gvCopyFrom" runat="server" AutoGenerateColumns="false" CssClass="grid">
                    <Columns>
                        <asp:BoundField DataField="transNo" HeaderText="Delivery No." />
                        <asp:BoundField DataField="transdate" HeaderText="Date" />
                        <asp:BoundField DataField="customerName" HeaderText="Customer" />
                        <asp:CommandField ShowSelectButton="true" SelectText="Copy" />
                    </Columns>
                </asp:GridView>
            </ContentTemplate>
            <Triggers><asp:PostBackTrigger ControlID="gvCopyFrom" /></Triggers>
            </asp:UpdatePanel>
        </div>
    </div>
    <%-- serial / batch selection --%>
    <div id="divSerial" class="modal">
        <div class="modal-content wide">
            <h5>Serial / Batch Numbers</h5>
            Item <asp:TextBox ID="txtItemCodePop" runat="server" ReadOnly="true"></asp:TextBox>
            <asp:TextBox ID="txtItemNamePop" runat="server" ReadOnly="true"></asp:TextBox><br />
            Quantity <asp:TextBox ID="txtItemQtyPop" runat="server" ReadOnly="true" Width="70px"></asp:TextBox>
            <asp:Label ID="lblUOMPop" runat="server"></asp:Label>
            Items per unit <asp:TextBox ID="txtItemsPerUnitPop" runat="server" ReadOnly="true" Width="60px" Text="1"></asp:TextBox>
            <span style="display: none"><asp:TextBox ID="txtLineIDPop" runat="server"></asp:TextBox><asp:TextBox ID="txtOperation" runat="server"></asp:TextBox></span>
            <table>
                <tr><td>Auto create</td><td>prefix <asp:TextBox ID="txtString" runat="server" Width="80px"></asp:TextBox>
                    start no. <asp:TextBox ID="txtNumber" runat="server" Width="80px"></asp:TextBox>
                    <asp:Button ID="btnAutoCreate" runat="server" Text="Auto Create" /></td></tr>
                <tr><td>Serial / batch</td><td><asp:TextBox ID="txtSerialNoPop" runat="server"></asp:TextBox>
                    qty <asp:TextBox ID="txtQtyPop" runat="server" Width="60px" Text="1"></asp:TextBox>
                    expiry <asp:TextBox ID="txtExpirationDate" runat="server" Width="90px"></asp:TextBox>
                    <ajaxToolkit:CalendarExtender ID="CalendarExtender4" runat="server" TargetControlID="txtExpirationDate" Format="MM/dd/yyyy" />
                    <asp:Button ID="btnManualAddSerialNoPop" runat="server" Text="Add" /></td></tr>
            </table>
            <div><asp:Label ID="lblSerialPopStat" runat="server" ForeColor="#d32f2f"></asp:Label></div>
            <asp:GridView ID="gvSerial" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                    <asp:BoundField DataField="serialNo" HeaderText="Serial / Batch" />
                    <asp:BoundField DataField="expirationdate" HeaderText="Expiration" />
                    <asp:BoundField DataField="remqty" HeaderText="Available" />
                    <asp:TemplateField HeaderText="Selected">
                        <ItemTemplate><asp:TextBox ID="txtSelected" runat="server" Text='<%# Eval("qty") %>' Width="60px"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
            Selected <asp:Label ID="lblTotalSelected" runat="server"></asp:Label> <asp:Label ID="lblUoMSelected" runat="server"></asp:Label>
            <p><asp:Button ID="btnAddSerialNoPop" runat="server" Text="Save Selection" />
                <input type="button" value="Close" onclick="HideSerialPop();" /></p>
        </div>
    </div>

    <%-- item search --%>
    <div id="divSearchItem" class="modal">
        <div class="modal-content">
            <h5>Search Item</h5>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:UpdatePanel ID="UpdatePanelItem" runat="server" UpdateMode="Conditional"><ContentTemplate>
                <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                    <Columns>
                        <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                        <asp:BoundField DataField="itmcode" HeaderText="Code" />
                        <asp:BoundField DataField="itmnme" HeaderText="Name" />
                    </Columns>
                </asp:GridView>
            </ContentTemplate></asp:UpdatePanel>
            <asp:Button ID="btnSelect" runat="server" Text="Add Selected" />
        </div>
    </div>

    <%-- dimension search --%>
    <div id="divSearchDimension" class="modal">
        <div class="modal-content">
            <h5>Search Dimension</h5>
            <asp:TextBox ID="txtSearchDimension" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchDimension" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchDimension();" />
            <asp:UpdatePanel ID="UpdatePanelDimension" runat="server" UpdateMode="Conditional"><ContentTemplate>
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
            </ContentTemplate>
            <Triggers><asp:PostBackTrigger ControlID="gvDimensionList" /></Triggers>
            </asp:UpdatePanel>
        </div>
    </div>

    <%-- send for approval --%>
    <div id="divForApproval" class="modal">
        <div class="modal-content">
            <h5>This document needs approval</h5>
            Remarks<br /><asp:TextBox ID="txtApprovalRemarks" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox>
            <p><asp:Button ID="btnForApproval" runat="server" Text="Send for Approval" />
                <input type="button" value="Close" onclick="HideForApproval();" /></p>
        </div>
    </div>

</asp:Content>
