<%@ Page Title="Goods Return Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.GoodsReturnForm" %>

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
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>Status</td><td><asp:Label ID="lblStatus" runat="server"></asp:Label></td>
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
        <tr><td>GRPO Reference</td><td><asp:TextBox ID="txtGRPOReference" runat="server"></asp:TextBox></td>
            <td>PO Reference</td><td><asp:TextBox ID="txtPurchaseOrderReference" runat="server"></asp:TextBox></td></tr>
        <tr><td>Receiving Slip</td><td><asp:TextBox ID="txtReceivingSlip" runat="server"></asp:TextBox></td>
            <td>Purchase Requisition</td><td><asp:TextBox ID="txtPurchaseRequisition" runat="server"></asp:TextBox></td></tr>
        <tr><td>Currency</td><td><asp:DropDownList ID="cboCurrency" runat="server"></asp:DropDownList>
                <asp:TextBox ID="txtExchangeRate" runat="server" Width="60"></asp:TextBox></td></tr>
    </table>

    <div style="display: none">
        <asp:TextBox ID="txtRow" runat="server"></asp:TextBox>
        <asp:TextBox ID="txtDimCode" runat="server"></asp:TextBox>
    </div>
    <p>
        <asp:LinkButton ID="AddItemLink" runat="server" CssClass="noloader" OnClientClick="ShowSearchItem(); return false;">Add Item</asp:LinkButton>
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" DataKeyNames="bomID" EmptyDataText="No items.">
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
                                <asp:BoundField DataField="rmuprice" HeaderText="Unit Price" />
                                <asp:BoundField DataField="totalPrice" HeaderText="Total" />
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
                    <asp:Label ID="lblLineID" runat="server" Text='<%# Eval("grlID") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblWhse" runat="server" Text='<%# Eval("wrhse") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="openQty" HeaderText="Open Qty" />
            <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
            <asp:BoundField DataField="wrhse" HeaderText="Warehouse" />
            <asp:BoundField DataField="itemsperunit" HeaderText="Items per Unit" />
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkEdit" runat="server" Text="Edit" OnClick="EditRecord"
                        CommandArgument='<%# Eval("itemcd") + ";" + Eval("itemnm") + ";" + Eval("qty") + ";" + Eval("uprice") + ";" + Eval("UoMCode") %>'></asp:LinkButton>
                    <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord" CommandArgument='<%# Eval("grlID") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="manageItemBy" HeaderText="Managed By" />
            <asp:CommandField ShowSelectButton="true" SelectText="Serial/Batch" HeaderText="Serial/Batch" />
            <asp:BoundField DataField="uprice" HeaderText="Unit Price" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="totalPrice" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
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
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCopyFrom" runat="server" Text="Copy From GRPO" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close Document" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbeClose" runat="server" TargetControlID="btnClose" ConfirmText="Close this goods return?" />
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

    <%-- copy from a goods receipt PO (ShowCopyFrom) --%>
    <div id="divCopyFrom" class="modal">
        <div class="modal-content">
            <h5>Copy From Goods Receipt PO</h5>
            <asp:TextBox ID="txtFindTransNo" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchTransNo" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideCopyFrom();" />
            <asp:GridView ID="gvCopyFrom" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Document No." />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="customerName" HeaderText="Vendor" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- serial / batch numbers to return (ShowSerialPop) --%>
    <div id="divSerialPop" class="modal">
        <div class="modal-content">
            <h5>Serial / Batch Numbers</h5>
            <table>
                <tr><td>Item</td><td><asp:TextBox ID="txtItemCodePop" runat="server" ReadOnly="true"></asp:TextBox>
                    <asp:TextBox ID="txtItemNamePop" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                <tr><td>Quantity</td><td><asp:TextBox ID="txtItemQtyPop" runat="server" ReadOnly="true" Width="60"></asp:TextBox>
                    <asp:Label ID="lblUOMPop" runat="server"></asp:Label>
                    x <asp:TextBox ID="txtItemsPerUnitPop" runat="server" ReadOnly="true" Width="40"></asp:TextBox>
                    <asp:TextBox ID="txtLineIDPop" runat="server" style="display: none"></asp:TextBox></td></tr>
            </table>
            <asp:Label ID="lblSerialPopStat" runat="server" ForeColor="Red"></asp:Label>
            <asp:GridView ID="gvSerial" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField>
                        <ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate>
                    </asp:TemplateField>
                    <asp:BoundField DataField="serialNo" HeaderText="Serial/Batch No." />
                    <asp:BoundField DataField="expirationdate" HeaderText="Expiration" />
                    <asp:BoundField DataField="remqty" HeaderText="Available" />
                    <asp:TemplateField HeaderText="Return Qty">
                        <ItemTemplate><asp:TextBox ID="txtSelected" runat="server" Text='<%# Eval("qty") %>' Width="60"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
            <p>Total <asp:Label ID="lblTotalSelected" runat="server"></asp:Label> <asp:Label ID="lblUoMSelected" runat="server"></asp:Label></p>
            <asp:Button ID="btnAddSerialNoPop" runat="server" Text="Apply" />
            <input type="button" value="Close" onclick="HideSerialPop();" />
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
                    <asp:BoundField DataField="itmcode" HeaderText="Item Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Description" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- attachments (clickUpload) --%>
    <div id="divUpload" class="modal">
        <div class="modal-content">
            <h5>Attachments</h5>
            <asp:FileUpload ID="FileUploadAttatchement" runat="server" />
            <asp:Button ID="UploadFileAttachment" runat="server" Text="Upload" OnClick="UploadFileAttachment_Click" />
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
