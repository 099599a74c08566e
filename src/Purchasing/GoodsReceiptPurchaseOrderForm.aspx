<%@ Page Title="Goods Receipt Purchase Order Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.GoodsReceiptPurchaseOrderForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowEditPop() { ShowPopup('divEditPop'); }
        function HideEditPop() { HidePopup('divEditPop'); }
        function ShowSearchDimension() { ShowPopup('divSearchDimension'); }
        function HideSearchDimension() { HidePopup('divSearchDimension'); }
        function ShowCopyFrom() { ShowPopup('divCopyFrom'); }
        function HideCopyFrom() { HidePopup('divCopyFrom'); }
        function ShowSerialPop() { ShowPopup('divSerialPop'); }
        function HideSerialPop() { HidePopup('divSerialPop'); }
        function ShowForApproval() { ShowPopup('divForApproval'); }
        function HideForApproval() { HidePopup('divForApproval'); }
        function clickUpload() { ShowPopup('divUpload'); }
        function HideclickUpload() { HidePopup('divUpload'); }
        // Copy From lines: each ticked line is "transNo|itemCode|openQty|lineID@" in hdnSelected.
        function BuildSelected() {
            var v = '', boxes = document.querySelectorAll('input.chkLine');
            for (var i = 0; i < boxes.length; i++) if (boxes[i].checked) v += boxes[i].value + '@';
            ctl('hdnSelected').value = v;
        }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>Status</td><td><asp:Label ID="lblStatus" runat="server"></asp:Label>
                <asp:Label ID="lblApprovalStatus" runat="server"></asp:Label>
                <asp:Label ID="lblAddedByUser" runat="server" style="display: none"></asp:Label></td>
            <td>Document No.</td><td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Vendor</td>
            <td><asp:TextBox ID="txtVendorCode" runat="server" ReadOnly="true"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td>
            <td>Posting Date</td><td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Vendor Name</td><td><asp:TextBox ID="txtVendorName" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Delivery Date</td><td><asp:TextBox ID="txtDeliveryDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDeliveryDate" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Vendor Ref. No.</td><td><asp:TextBox ID="txtVendorRefNo" runat="server"></asp:TextBox></td>
            <td>Document Date</td><td><asp:TextBox ID="txtDocumentDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtDocumentDate" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Document Type</td><td><asp:DropDownList ID="cboDocType" runat="server">
                <asp:ListItem Value="Item" Text="Item"></asp:ListItem>
                <asp:ListItem Value="Service" Text="Service"></asp:ListItem>
            </asp:DropDownList></td>
            <td>Payment Terms</td><td><asp:DropDownList ID="cboPaymentTerms" runat="server" AutoPostBack="true"></asp:DropDownList></td></tr>
        <tr><td>Purchase Requisition</td><td><asp:TextBox ID="txtPurchaseRequisition" runat="server"></asp:TextBox></td>
            <td>PO Reference</td><td><asp:TextBox ID="txtPurchaseOrderReference" runat="server"></asp:TextBox></td></tr>
        <tr><td>Receiving Slip</td><td><asp:TextBox ID="txtReceivingSlip" runat="server"></asp:TextBox></td>
            <td>Currency</td><td><asp:DropDownList ID="cboCurrency" runat="server"></asp:DropDownList>
                <asp:TextBox ID="txtExchangeRate" runat="server" Width="60"></asp:TextBox></td></tr>
        <tr><td>Warehouse</td><td><asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList></td></tr>
    </table>

    <div style="display: none">
        <asp:TextBox ID="txtRow" runat="server"></asp:TextBox>
        <asp:TextBox ID="txtDimCode" runat="server"></asp:TextBox>
    </div>
    <p>
        <asp:Button ID="btnAddItem" runat="server" Text="Add Item" OnClientClick="ShowSearchItem(); return false;" />
        <asp:TextBox ID="txtItemSerialNo" runat="server" placeholder="Barcode"></asp:TextBox>
        <asp:Button ID="btnAddItemBySerial" runat="server" Text="Add by Barcode" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" DataKeyNames="bomID"
        OnRowDataBound="OnRowDataBound" EmptyDataText="No items.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:ImageButton ID="imgShow" runat="server" CommandArgument="Show" ImageUrl="~/images/plus.png" AlternateText="+"
                        OnClick="Show_Hide_ChildGrid" />
                    <asp:Label ID="lblBomClass" runat="server" Text='<%# Eval("bomClass") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblBomID" runat="server" Text='<%# Eval("bomID") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblItemsPerUnit" runat="server" Text='<%# Eval("itemsperunit") %>' style="display: none"></asp:Label>
                    <asp:Panel ID="pnlRawmaterials" runat="server" Visible="false">
                        <asp:GridView ID="gvRawmaterials" runat="server" AutoGenerateColumns="false" CssClass="grid" ShowFooter="true"
                            OnSelectedIndexChanged="gvRawmaterials_OnSelectedItemIndexChanged">
                            <Columns>
                                <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
                                <asp:BoundField DataField="itemnm" HeaderText="Description" />
                                <asp:BoundField DataField="qty" HeaderText="Qty" />
                                <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
                                <asp:BoundField DataField="manageItemBy" HeaderText="Managed By" />
                                <asp:BoundField DataField="uprice" HeaderText="Unit Price" />
                                <asp:BoundField DataField="totalPrice" HeaderText="Total" />
                                <asp:TemplateField HeaderText="Serial/Batch">
                                    <ItemTemplate>
                                        <asp:LinkButton ID="lnkSerial" runat="server" Text="Serial/Batch" OnClick="ViewSeialBatch"
                                            CommandArgument='<%# Eval("itemcd") + ";" + Eval("itemnm") + ";" + Eval("qty") + ";" + Eval("manageItemBy") + ";" + Eval("grpolID") %>'></asp:LinkButton>
                                    </ItemTemplate>
                                </asp:TemplateField>
                            </Columns>
                        </asp:GridView>
                    </asp:Panel>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itemnm" HeaderText="Description" />
            <asp:TemplateField HeaderText="Quantity">
                <ItemTemplate>
                    <asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>' Width="60"></asp:TextBox>
                    <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblGrpolID" runat="server" Text='<%# Eval("grpolID") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="openQty" HeaderText="Open Qty" />
            <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
            <asp:BoundField DataField="wrhse" HeaderText="Warehouse" />
            <asp:BoundField DataField="itemsperunit" HeaderText="Items per Unit" />
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord"
                        CommandArgument='<%# Eval("itemcd") + ";" + Eval("bomClass") + ";" + Eval("bomID") + ";" + Eval("grpolID") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="manageItemBy" HeaderText="Managed By" />
            <asp:CommandField ShowSelectButton="true" SelectText="Serial/Batch" HeaderText="Serial/Batch" />
            <asp:BoundField DataField="noOfSerial" HeaderText="Serials Entered" />
            <asp:BoundField DataField="uprice" HeaderText="Unit Price" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="totalPrice" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="exchangeRate" HeaderText="Exchange Rate" />
            <asp:TemplateField HeaderText="Dimension 1">
                <ItemTemplate><asp:TextBox ID="txtOcrCode" runat="server" Width="70"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 2">
                <ItemTemplate><asp:TextBox ID="txtOcrCode2" runat="server" Width="70"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 3">
                <ItemTemplate><asp:TextBox ID="txtOcrCode3" runat="server" Width="70"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 4">
                <ItemTemplate><asp:TextBox ID="txtOcrCode4" runat="server" Width="70"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 5">
                <ItemTemplate><asp:TextBox ID="txtOcrCode5" runat="server" Width="70"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    <p>
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
    </p>

    <table>
        <tr><td>Buyer</td><td><asp:TextBox ID="txtBuyer" runat="server"></asp:TextBox></td>
            <td>Total Before Discount</td><td><asp:TextBox ID="txtTotalBeforeDiscount" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        <tr><td rowspan="4">Remarks</td><td rowspan="4"><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="4"></asp:TextBox></td>
            <td>Total Quantity</td><td><asp:Label ID="lblTotalQty" runat="server"></asp:Label></td></tr>
        <tr><td>Discount</td><td><asp:TextBox ID="txtDiscount" runat="server"></asp:TextBox></td></tr>
        <tr><td>Freight</td><td><asp:TextBox ID="txtFreight" runat="server"></asp:TextBox></td></tr>
        <tr><td>Tax</td><td><asp:TextBox ID="txtTax" runat="server"></asp:TextBox></td></tr>
        <tr><td></td><td></td><td>Total Payment Due</td><td><asp:TextBox ID="txtTotalPaymentDue" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Panel ID="ActionPanel" runat="server" style="display: inline"></asp:Panel>
        <asp:Button ID="btnEdit" runat="server" Text="Edit" Visible="false" />
        <asp:Button ID="btnSaveAsDraft" runat="server" Text="Save as Draft" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCopyFrom" runat="server" Text="Copy From Purchase Order" />
        <asp:Button ID="btnCopyFromAPReserve" runat="server" Text="Copy From A/P Reserve Invoice" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close Document" Visible="false" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" class="noloader" onclick="ToggleDropdown('ulPrint');">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu"></ul>
        </span>
        <asp:Button ID="uploadModal" runat="server" Text="Attachments" OnClick="uploadModal_Click" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>

    <%-- vendor search (ShowSearchCustomer) --%>
    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Vendor</h5>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
                    <asp:BoundField DataField="paymentTerms" HeaderText="Payment Terms" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- copy from a purchase order or A/P reserve invoice (ShowCopyFrom) --%>
    <div id="divCopyFrom" class="modal">
        <div class="modal-content">
            <h5>Copy From <span id="spanCopy" runat="server">Purchase Order</span></h5>
            <asp:HiddenField ID="hdnSelected" runat="server" />
            <asp:TextBox ID="txtFindTransNo" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchTransNo" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideCopyFrom();" />
            <asp:GridView ID="gvCopyFrom" runat="server" AutoGenerateColumns="false" CssClass="grid" DataKeyNames="transNo"
                OnRowDataBound="OnRowDataBoundLine">
                <Columns>
                    <asp:TemplateField>
                        <HeaderTemplate><asp:CheckBox ID="chkAll" runat="server" AutoPostBack="true" OnCheckedChanged="chkAll_CheckedChanged" /></HeaderTemplate>
                        <ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Lines">
                        <ItemTemplate>
                            <asp:GridView ID="gvLine" runat="server" AutoGenerateColumns="false" CssClass="grid">
                                <Columns>
                                    <asp:TemplateField>
                                        <ItemTemplate><input type="checkbox" class="chkLine" value='<%# Eval("transno") %>|<%# Eval("itemcd") %>|<%# Eval("openqty") %>|<%# Eval("polID") %>' /></ItemTemplate>
                                    </asp:TemplateField>
                                    <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
                                    <asp:BoundField DataField="itemnm" HeaderText="Description" />
                                    <asp:BoundField DataField="openqty" HeaderText="Open Qty" />
                                    <asp:BoundField DataField="unitprice" HeaderText="Unit Price" />
                                </Columns>
                            </asp:GridView>
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:BoundField DataField="transNo" HeaderText="Document No." />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="refno" HeaderText="Reference" />
                    <asp:BoundField DataField="customerName" HeaderText="Vendor" />
                    <asp:BoundField DataField="addedByUser" HeaderText="Added By" />
                    <asp:CommandField ShowSelectButton="true" SelectText="Copy All" />
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnChoose" runat="server" Text="Copy Selected Lines" OnClientClick="BuildSelected();" />
        </div>
    </div>

    <%-- serial / batch numbers of a line (ShowSerialPop) --%>
    <div id="divSerialPop" class="modal">
        <div class="modal-content">
            <h5>Serial / Batch Numbers</h5>
            <table>
                <tr><td>Item</td><td><asp:TextBox ID="txtItemCodePop" runat="server" ReadOnly="true"></asp:TextBox>
                    <asp:TextBox ID="txtItemNamePop" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                <tr><td>Quantity</td><td><asp:TextBox ID="txtItemQtyPop" runat="server" ReadOnly="true" Width="60"></asp:TextBox>
                    <asp:Label ID="lblUOMPop" runat="server"></asp:Label>
                    x <asp:TextBox ID="txtItemsPerUnitPop" runat="server" ReadOnly="true" Width="40"></asp:TextBox>
                    <asp:TextBox ID="txtItemGRPOLID" runat="server" style="display: none"></asp:TextBox></td></tr>
                <tr><td>Auto-create</td><td>prefix <asp:TextBox ID="txtString" runat="server" Width="80"></asp:TextBox>
                    start <asp:TextBox ID="txtNumber" runat="server" Width="80"></asp:TextBox>
                    <asp:TextBox ID="txtOperation" runat="server" style="display: none"></asp:TextBox>
                    <asp:Button ID="btnAutoCreate" runat="server" Text="Auto Create" /></td></tr>
                <tr><td>Serial/Batch No.</td><td><asp:TextBox ID="txtSerialNoPop" runat="server"></asp:TextBox>
                    Qty <asp:TextBox ID="txtQtyPop" runat="server" Width="60"></asp:TextBox>
                    Expires <asp:TextBox ID="txtExpirationDate" runat="server" Width="90"></asp:TextBox>
                    <ajaxToolkit:CalendarExtender ID="CalendarExtender4" runat="server" TargetControlID="txtExpirationDate" Format="MM/dd/yyyy" />
                    <asp:Button ID="btnAddSerialNoPop" runat="server" Text="Add" /></td></tr>
            </table>
            <asp:Label ID="lblSerialPopStat" runat="server" ForeColor="Red"></asp:Label>
            <asp:GridView ID="gvSerial" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="serialNo" HeaderText="Serial/Batch No." />
                    <asp:BoundField DataField="qty" HeaderText="Qty" />
                    <asp:BoundField DataField="expirationdate" HeaderText="Expiration" />
                    <asp:CommandField ShowSelectButton="true" SelectText="Remove" />
                </Columns>
            </asp:GridView>
            <p>Total <asp:Label ID="lblTotalSelected" runat="server"></asp:Label> <asp:Label ID="lblUoMSelected" runat="server"></asp:Label></p>
            <asp:Button ID="btnSerialPopClose" runat="server" Text="Apply" />
            <asp:Button ID="btnSerialPopCancel" runat="server" Text="Cancel" />
        </div>
    </div>

    <%-- item line (ShowEditPop) --%>
    <div id="divEditPop" class="modal">
        <div class="modal-content">
            <h5>Item</h5>
            <table>
                <tr><td>Item Code</td><td><asp:TextBox ID="txtItemCode" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                <tr><td>Description</td><td><asp:TextBox ID="txtDescription" runat="server"></asp:TextBox></td></tr>
                <tr><td>UoM</td><td><asp:TextBox ID="txtUom" runat="server"></asp:TextBox></td></tr>
                <tr><td>Price</td><td><asp:TextBox ID="txtPrice" runat="server"></asp:TextBox></td></tr>
                <tr><td>Quantity</td><td><asp:TextBox ID="txtQty" runat="server"></asp:TextBox></td></tr>
            </table>
            <asp:Button ID="btnSaveEdit" runat="server" Text="Save" />
            <input type="button" value="Close" onclick="HideEditPop();" />
        </div>
    </div>

    <%-- item search (ShowSearchItem) --%>
    <div id="divSearchItem" class="modal">
        <div class="modal-content">
            <h5>Search Item</h5>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField>
                        <ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate>
                    </asp:TemplateField>
                    <asp:BoundField DataField="itmcode" HeaderText="Item Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Description" />
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnSelect" runat="server" Text="Add Selected" />
        </div>
    </div>

    <%-- dimension search (ShowSearchDimension) --%>
    <div id="divSearchDimension" class="modal">
        <div class="modal-content">
            <h5>Search Dimension</h5>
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
        </div>
    </div>

    <%-- for approval (ShowForApproval) --%>
    <div id="divForApproval" class="modal">
        <div class="modal-content">
            <h5>Send for Approval</h5>
            Remarks <asp:TextBox ID="txtApprovalRemarks" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox>
            <p><asp:Button ID="btnForApproval" runat="server" Text="Send for Approval" />
                <input type="button" value="Close" onclick="HideForApproval();" /></p>
        </div>
    </div>

    <%-- attachments (clickUpload) --%>
    <div id="divUpload" class="modal">
        <div class="modal-content">
            <h5>Attachments</h5>
            <asp:FileUpload ID="FileUploadAttatchement" runat="server" />
            <asp:Button ID="UploadFileAttachment" runat="server" Text="Upload" />
            <input type="button" value="Close" onclick="HideclickUpload();" />
            <asp:GridView ID="gvlistFileAttachment" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No attachments.">
                <Columns>
                    <asp:BoundField DataField="id" HeaderText="ID" />
                    <asp:HyperLinkField DataTextField="file" DataNavigateUrlFields="filePath" HeaderText="File" Target="_blank" />
                </Columns>
            </asp:GridView>
        </div>
    </div>
</asp:Content>
