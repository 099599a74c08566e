<%@ Page Title="Purchase Quotation Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PurchaseQuotationForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchvendor() { ShowPopup('divSearchvendor'); }
        function HideSearchvendor() { HidePopup('divSearchvendor'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowSearchDimension() { ShowPopup('divSearchDimension'); }
        function HideSearchDimension() { HidePopup('divSearchDimension'); }
        function ShowCopyFrom() { ShowPopup('divCopyFrom'); }
        function HideCopyFrom() { HidePopup('divCopyFrom'); }
        function ShowEditPop() { ShowPopup('divEditPop'); }
        function HideEditPop() { HidePopup('divEditPop'); }
        function clickUpload() { ShowPopup('divUpload'); }
        function HideclickUpload() { HidePopup('divUpload'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr>
            <td id="tdMain" runat="server" style="vertical-align: top">
                <table>
                    <tr><td>Status</td><td><asp:Label ID="lblStatus" runat="server"></asp:Label></td>
                        <td>Document No.</td><td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Vendor</td>
                        <td><asp:TextBox ID="txtvendorCode" runat="server" ReadOnly="true"></asp:TextBox>
                            <a id="lnkSearchvendor" runat="server" href="#" class="noloader" onclick="ShowSearchvendor(); return false;">Search</a></td>
                        <td>Posting Date</td><td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td></tr>
                    <tr><td>Vendor Name</td><td><asp:TextBox ID="txtvendorName" runat="server" ReadOnly="true"></asp:TextBox></td>
                        <td>Payment Terms</td><td><asp:DropDownList ID="cboPaymentTerms" runat="server" AutoPostBack="true"></asp:DropDownList></td></tr>
                    <tr><td>Vendor Ref. No.</td><td><asp:TextBox ID="txtvendorRefNo" runat="server"></asp:TextBox></td>
                        <td>Delivery Date</td><td><asp:TextBox ID="txtDeliveryDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDeliveryDate" Format="MM/dd/yyyy" /></td></tr>
                    <tr><td>Document Type</td><td><asp:DropDownList ID="cboDocType" runat="server">
                            <asp:ListItem Value="Item" Text="Item"></asp:ListItem>
                            <asp:ListItem Value="Service" Text="Service"></asp:ListItem>
                        </asp:DropDownList></td>
                        <td>Document Date</td><td><asp:TextBox ID="txtDocumentDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtDocumentDate" Format="MM/dd/yyyy" /></td></tr>
                    <tr><td>Currency</td><td><asp:DropDownList ID="cboCurrency" runat="server"></asp:DropDownList>
                            <asp:TextBox ID="txtExchangeRate" runat="server" Width="60"></asp:TextBox></td></tr>
                </table>
            </td>
            <td id="tdUDF" runat="server" style="vertical-align: top">
                <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
            </td>
        </tr>
    </table>

    <div style="display: none">
        <asp:TextBox ID="txtRow" runat="server"></asp:TextBox>
        <asp:TextBox ID="txtDimCode" runat="server"></asp:TextBox>
    </div>
    <p>
        <asp:LinkButton ID="AddItemLink" runat="server" CssClass="noloader" OnClientClick="ShowSearchItem(); return false;">Add Item</asp:LinkButton>
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" DataKeyNames="bomID"
        OnRowDataBound="OnRowDataBound" EmptyDataText="No items.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:ImageButton ID="imgShowHide" runat="server" CommandArgument="Show" ImageUrl="~/images/plus.png" AlternateText="+"
                        OnClick="Show_Hide_ChildGrid" />
                    <asp:Label ID="lblBomClass" runat="server" Text='<%# Eval("bomClass") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblBomID" runat="server" Text='<%# Eval("bomID") %>' style="display: none"></asp:Label>
                    <asp:Panel ID="pnlRawmaterials" runat="server" Visible="false">
                        <asp:GridView ID="gvRawmaterials" runat="server" AutoGenerateColumns="false" CssClass="grid"
                            OnSelectedIndexChanged="gvRawmaterials_OnSelectedItemIndexChanged">
                            <Columns>
                                <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
                                <asp:BoundField DataField="itemnm" HeaderText="Description" />
                                <asp:BoundField DataField="qty" HeaderText="Qty" />
                                <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
                                <asp:BoundField DataField="bomQty" HeaderText="BOM Qty" />
                                <asp:TemplateField HeaderText="Unit Price">
                                    <ItemTemplate><asp:TextBox ID="txtRMUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Width="70"></asp:TextBox></ItemTemplate>
                                </asp:TemplateField>
                                <asp:BoundField DataField="lineTotal" HeaderText="Total" />
                            </Columns>
                        </asp:GridView>
                    </asp:Panel>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" SortExpression="itemcd" />
            <asp:BoundField DataField="itemnm" HeaderText="Description" SortExpression="itemnm" />
            <asp:TemplateField HeaderText="Quantity">
                <ItemTemplate>
                    <asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>' Width="60"></asp:TextBox>
                    <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="openQty" HeaderText="Open Qty" />
            <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
            <asp:TemplateField HeaderText="Unit Price">
                <ItemTemplate>
                    <asp:TextBox ID="txtUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Width="80"></asp:TextBox>
                    <asp:Label ID="lblUnitPrice" runat="server" Text='<%# Eval("uprice") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Discount %">
                <ItemTemplate>
                    <asp:TextBox ID="txtDiscount" runat="server" Text='<%# Eval("discount") %>' Width="50"></asp:TextBox>
                    <asp:Label ID="lblDiscount" runat="server" Text='<%# Eval("discount") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Tax Code">
                <ItemTemplate>
                    <asp:DropDownList ID="cboGvTaxCode" runat="server"></asp:DropDownList>
                    <asp:Label ID="lblTaxCode" runat="server" Text='<%# Eval("taxCode") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="taxAmount" HeaderText="Tax Amount" />
            <asp:BoundField DataField="lineTotal" HeaderText="Total" />
            <asp:TemplateField HeaderText="Warehouse">
                <ItemTemplate>
                    <asp:DropDownList ID="cboGvWarehouse" runat="server"></asp:DropDownList>
                    <asp:Label ID="lblWrhse" runat="server" Text='<%# Eval("wrhse") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="lineCurrency" HeaderText="Currency" />
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkEdit" runat="server" Text="Edit" OnClick="EditRecord"
                        CommandArgument='<%# Eval("itemcd") + ";" + Eval("itemnm") + ";" + Eval("qty") + ";" + Eval("uprice") + ";" + Eval("UoMCode") %>'></asp:LinkButton>
                    <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord"
                        CommandArgument='<%# Eval("lineID") + ";" + Eval("bomClass") + ";" + Eval("bomID") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 1">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode" runat="server" Text='<%# Eval("ocrCode") %>' Width="70"></asp:TextBox>
                    <asp:Label ID="lblOcrCode" runat="server" Text='<%# Eval("ocrCode") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Line">
                <ItemTemplate><asp:Label ID="lbllineID" runat="server" Text='<%# Eval("lineID") %>'></asp:Label></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 2">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode2" runat="server" Text='<%# Eval("ocrCode2") %>' Width="70"></asp:TextBox>
                    <asp:Label ID="lblOcrCode2" runat="server" Text='<%# Eval("ocrCode2") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 3">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode3" runat="server" Text='<%# Eval("ocrCode3") %>' Width="70"></asp:TextBox>
                    <asp:Label ID="lblOcrCode3" runat="server" Text='<%# Eval("ocrCode3") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 4">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode4" runat="server" Text='<%# Eval("ocrCode4") %>' Width="70"></asp:TextBox>
                    <asp:Label ID="lblOcrCode4" runat="server" Text='<%# Eval("ocrCode4") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 5">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode5" runat="server" Text='<%# Eval("ocrCode5") %>' Width="70"></asp:TextBox>
                    <asp:Label ID="lblOcrCode5" runat="server" Text='<%# Eval("ocrCode5") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    <p>
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
    </p>

    <table>
        <tr><td>Buyer</td><td><asp:TextBox ID="txtBuyer" runat="server"></asp:TextBox></td>
            <td>Total Before Discount</td><td><asp:TextBox ID="txtTotalBeforeDiscount" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:TextBox ID="txtDocCurrency" runat="server" ReadOnly="true" Width="40"></asp:TextBox></td></tr>
        <tr><td rowspan="4">Remarks</td><td rowspan="4"><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="4"></asp:TextBox></td>
            <td>Discount</td><td><asp:TextBox ID="txtDiscount" runat="server"></asp:TextBox></td></tr>
        <tr><td>Freight</td><td><asp:TextBox ID="txtFreight" runat="server"></asp:TextBox></td></tr>
        <tr><td>Tax</td><td><asp:TextBox ID="txtTax" runat="server"></asp:TextBox></td></tr>
        <tr><td>Total Payment Due</td><td><asp:TextBox ID="txtTotalPaymentDue" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCopyFrom" runat="server" Text="Copy From" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close Document" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbeClose" runat="server" TargetControlID="btnClose" ConfirmText="Close this purchase quotation?" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" OnClientClick="window.open('../Reports/PrintReportForm.aspx', '_blank'); return false;" />
        <asp:Button ID="uploadModal" runat="server" Text="Attachments" OnClick="uploadModal_Click" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>

    <%-- vendor search (ShowSearchvendor) --%>
    <div id="divSearchvendor" class="modal">
        <div class="modal-content">
            <h5>Search Vendor</h5>
            <asp:TextBox ID="txtSearchvendor" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchvendor" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchvendor();" />
            <asp:GridView ID="gvvendorList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="vendorName" HeaderText="Name" />
                    <asp:BoundField DataField="paymentTerms" HeaderText="Payment Terms" />
                    <asp:BoundField DataField="currencyCode" HeaderText="Currency" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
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

    <%-- item line (ShowEditPop) --%>
    <div id="divEditPop" class="modal">
        <div class="modal-content">
            <h5>Item</h5>
            <table>
                <tr><td>Item Code</td><td><asp:TextBox ID="txtItemCode" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                <tr><td>Description</td><td><asp:TextBox ID="txtDescription" runat="server"></asp:TextBox></td></tr>
                <tr><td>UoM</td><td><asp:TextBox ID="txtUoM" runat="server"></asp:TextBox></td></tr>
                <tr><td>Price</td><td><asp:TextBox ID="txtPrice" runat="server"></asp:TextBox></td></tr>
                <tr><td>Quantity</td><td><asp:TextBox ID="txtQty" runat="server"></asp:TextBox></td></tr>
                <tr><td>Warehouse</td><td><asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList></td></tr>
            </table>
            <asp:Button ID="btnSaveEdit" runat="server" Text="Add" />
            <input type="button" value="Close" onclick="HideEditPop();" />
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

    <%-- copy from (ShowCopyFrom) --%>
    <div id="divCopyFrom" class="modal">
        <div class="modal-content">
            <h5>Copy From</h5>
            <asp:TextBox ID="txtFindTransNo" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchTransNo" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideCopyFrom();" />
            <asp:GridView ID="gvCopyFrom" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Document No." />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="usernm" HeaderText="Requester" />
                    <asp:BoundField DataField="refNo" HeaderText="Reference" />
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
            <asp:GridView ID="gvlistFileAttachmentPOForm" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No attachments.">
                <Columns>
                    <asp:BoundField DataField="id" HeaderText="ID" />
                    <asp:HyperLinkField DataTextField="file" DataNavigateUrlFields="filePath" HeaderText="File" Target="_blank" />
                </Columns>
            </asp:GridView>
        </div>
    </div>
</asp:Content>
