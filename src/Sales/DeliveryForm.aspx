<%@ Page Title="Delivery Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.DeliveryForm" %>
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
        function ShowCopyFrom() { ShowPopup('divCopyFrom'); }
        function HideCopyFrom() { HidePopup('divCopyFrom'); }
        function ShowForApproval() { ShowPopup('divForApproval'); }
        function HideForApproval() { HidePopup('divForApproval'); }
        function ShowCopyFromAR() { ShowPopup('divCopyFromAR'); }
        function HideCopyFromAR() { HidePopup('divCopyFromAR'); }
        function ShowEditPop() { ShowPopup('divEditPop'); }
        function ShowSerialPop() { ShowPopup('divSerialPop'); }
        function HideSerialPop() { HidePopup('divSerialPop'); }
        function confirmLineDelete(link, uniqueId) { return confirm('Delete this line?'); }
        function RowOf(e) { return e.closest('tr').rowIndex - 1; }
        function OpenDimension(e, dimCode) {
            ctl('txtRow').value = RowOf(e); ctl('txtDimCode').value = dimCode; ShowSearchDimension(); return false;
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
            <td class="lbl">DR No.</td>
            <td><asp:TextBox ID="txtDRNo" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td class="lbl">Ship To</td>
            <td><asp:DropDownList ID="cboShipTo" runat="server"></asp:DropDownList></td>
            <td></td><td></td>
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
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
    </p>
    <div style="overflow-x: auto">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" DataKeyNames="bomID"
        OnRowDataBound="OnRowDataBound">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:ImageButton ID="imgShow" runat="server" CommandArgument="Show" ImageUrl="~/images/plus.png" AlternateText="+" OnClick="Show_Hide_ChildGrid" />
                    <asp:Label ID="lblDellID" runat="server" Text='<%# Eval("dellID") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lbllineID" runat="server" Text='<%# Eval("dellID") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblItemsPerUnit" runat="server" Text='<%# Eval("ItemsPerUnit") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblBomID" runat="server" Text='<%# Eval("bomID") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblBomClass" runat="server" Text='<%# Eval("bomClass") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblWrhse" runat="server" Text='<%# Eval("wrhse") %>' style="display: none"></asp:Label>
                    <asp:Panel ID="pnlRawmaterials" runat="server" Visible="false">
                        <asp:GridView ID="gvRawmaterials" runat="server" AutoGenerateColumns="false" CssClass="grid" ShowFooter="true"
                            OnSelectedIndexChanged="gvRawmaterials_OnSelectedItemIndexChanged">
                            <Columns>
                                <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
                                <asp:BoundField DataField="itemnm" HeaderText="Description" />
                                <asp:BoundField DataField="qty" HeaderText="Qty" />
                                <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
                                <asp:BoundField DataField="manageItemBy" HeaderText="Managed By" />
                                <asp:BoundField DataField="rmuprice" HeaderText="Unit Price" ItemStyle-HorizontalAlign="Right" />
                                <asp:BoundField DataField="totalPrice" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
                            </Columns>
                        </asp:GridView>
                    </asp:Panel>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itemnm" HeaderText="Description" />
            <asp:TemplateField HeaderText="Quantity">
                <ItemTemplate><asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>'></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="openQty" HeaderText="Open Qty" />
            <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
            <asp:TemplateField HeaderText="Warehouse">
                <ItemTemplate><asp:DropDownList ID="cboGvWarehouse" runat="server"></asp:DropDownList></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="uprice" HeaderText="Unit Price" ItemStyle-HorizontalAlign="Right" />
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkEdit" runat="server" Text="Edit" OnClick="EditRecord"
                        CommandArgument='<%# Eval("itemcd") + ";" + Eval("itemnm") + ";" + Eval("qty") + ";" + Eval("uprice") + ";" + Eval("UoMCode") %>'></asp:LinkButton>
                    <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord" OnClientClick="return confirm('Delete this line?');"
                        CommandArgument='<%# Eval("dellID") + ";" + Eval("bomClass") + ";" + Eval("bomID") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="manageItemBy" HeaderText="Managed By" />
            <asp:CommandField ShowSelectButton="true" SelectText="Serial/Batch" />
            <asp:BoundField DataField="lineTotal" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="taxAmount" HeaderText="Tax Amount" ItemStyle-HorizontalAlign="Right" />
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
    <p>Total Quantity: <asp:Label ID="lblTotalQty" runat="server"></asp:Label></p>

    <table class="doc" style="width: 100%"><tr>
        <td style="width: 50%">
            <table class="doc">
                <tr><td class="lbl">Sales Person</td><td><asp:DropDownList ID="cbosalesPerson" runat="server"></asp:DropDownList></td></tr>
                <tr><td class="lbl">Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Width="300px"></asp:TextBox></td></tr>
            </table>
        </td>
        <td>
            <table class="doc">
                <tr><td class="lbl">Total Before Discount</td><td><asp:TextBox ID="txtTotalBeforeDiscount" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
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
        <asp:Button ID="btnCopyFrom" runat="server" Text="Copy From Sales Order" />
        <asp:Button ID="btnCopyFromARReserve" runat="server" Text="Copy From A/R Reserve Invoice" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close Document" OnClientClick="return confirm('Close this delivery?');" />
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

    <%-- copy from sales order --%>
    <div id="divCopyFrom" class="modal"><div class="modal-content">
        <h5>Copy From Sales Order</h5>
        <asp:UpdatePanel ID="UpdatePanelCopyFrom" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtFindTransNo" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchTransNo" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideCopyFrom();" />
            <asp:GridView ID="gvCopyFrom" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Order No." />
                    <asp:BoundField DataField="refno" HeaderText="Reference" />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="customerName" HeaderText="Customer" />
                    <asp:CommandField ShowSelectButton="true" SelectText="Copy" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvCopyFrom" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- copy from A/R reserve invoice --%>
    <div id="divCopyFromAR" class="modal"><div class="modal-content">
        <h5>Copy From A/R Reserve Invoice</h5>
        <asp:UpdatePanel ID="UpdatePanelCopyFromAR" runat="server"><ContentTemplate>
            <input type="button" value="Close" onclick="HideCopyFromAR();" />
            <asp:GridView ID="gvCopyFromAR" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Invoice No." />
                    <asp:BoundField DataField="refno" HeaderText="Reference" />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="customerName" HeaderText="Customer" />
                    <asp:CommandField ShowSelectButton="true" SelectText="Copy" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvCopyFromAR" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- serial / batch numbers of a line --%>
    <div id="divSerialPop" class="modal"><div class="modal-content">
        <h5>Serial / Batch Numbers</h5>
        <table class="doc">
            <tr><td class="lbl">Item</td><td><asp:TextBox ID="txtItemCodePop" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:TextBox ID="txtItemNamePop" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td class="lbl">Quantity</td><td><asp:TextBox ID="txtItemQtyPop" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:Label ID="lblUOMPop" runat="server"></asp:Label>
                Items per unit <asp:TextBox ID="txtItemsPerUnitPop" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:TextBox ID="txtItemLineID" runat="server" style="display: none"></asp:TextBox></td></tr>
        </table>
        <asp:Label ID="lblSerialPopStat" runat="server" ForeColor="#d32f2f"></asp:Label>
        <asp:GridView ID="gvSerial" runat="server" AutoGenerateColumns="false" CssClass="grid">
            <Columns>
                <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="serialNo" HeaderText="Serial/Batch No." />
                <asp:BoundField DataField="expirationdate" HeaderText="Expiration" />
                <asp:BoundField DataField="remqty" HeaderText="Remaining" />
                <asp:TemplateField HeaderText="Selected">
                    <ItemTemplate><asp:TextBox ID="txtSelected" runat="server" Text='<%# Eval("qty") %>'></asp:TextBox></ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <p>Selected: <asp:Label ID="lblTotalSelected" runat="server"></asp:Label> <asp:Label ID="lblUoMSelected" runat="server"></asp:Label></p>
        <p><asp:Button ID="btnAddSerialNoPop" runat="server" Text="Save Selection" />
            <input type="button" value="Close" onclick="HideSerialPop();" /></p>
    </div></div>

    <%-- one item's quantity and price --%>
    <div id="divEditPop" class="modal"><div class="modal-content">
        <h5>Item</h5>
        <table class="doc">
            <tr><td class="lbl">Item Code</td><td><asp:TextBox ID="txtItemCode" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td class="lbl">Description</td><td><asp:TextBox ID="txtDescription" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td class="lbl">UoM</td><td><asp:TextBox ID="txtUoM" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td class="lbl">Price</td><td><asp:TextBox ID="txtPrice" runat="server"></asp:TextBox></td></tr>
            <tr><td class="lbl">Quantity</td><td><asp:TextBox ID="txtQty" runat="server"></asp:TextBox></td></tr>
        </table>
        <p><asp:Button ID="btnSaveEdit" runat="server" Text="Save" />
            <input type="button" value="Cancel" onclick="HidePopup('divEditPop');" /></p>
    </div></div>

    <%-- approval request --%>
    <div id="divForApproval" class="modal"><div class="modal-content">
        <h5>This document needs approval</h5>
        Remarks<br />
        <asp:TextBox ID="txtApprovalRemarks" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox>
        <p><asp:Button ID="btnForApproval" runat="server" Text="Send for Approval" />
            <input type="button" value="Cancel" onclick="HideForApproval();" /></p>
    </div></div>
</asp:Content>
