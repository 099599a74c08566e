<%@ Page Title="A/P Reserve Invoice" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.APReserveinvoiceForm" %>

<asp:Content ID="HeadContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { vertical-align: top; padding: 2px 6px; }
        .gvText { border: none; background: transparent; }
        .gvTextEdit { border: 1px solid #aaa; }
    </style>
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowCopyFrom() { ShowPopup('divCopyFrom'); }
        function HideCopyFrom() { HidePopup('divCopyFrom'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowEditPop() { ShowPopup('divEditItem'); }
        function HideEditPop() { HidePopup('divEditItem'); }
        function ShowSerialPop() { ShowPopup('divSerial'); }
        function HideSerialPop() { HidePopup('divSerial'); }
        function clickUpload() { ShowPopup('divUpload'); }
        function HideclickUpload() { HidePopup('divUpload'); }
        // keeps the header in the session while items are searched and added
        function SaveSessionWeb() {
            if (!window.PageMethods) return;
            PageMethods.SaveSessionWeb(ctl('txtDeliveryDate').value, ctl('txtDocumentDate').value, ctl('txtCustomerCode').value,
                ctl('txtCustomerName').value, ctl('cboPaymentTerms').value, ctl('txtCustomerRefNo').value, ctl('txtDiscount').value,
                ctl('txtFreight').value, ctl('txtTax').value, ctl('cbosalesPerson').value, ctl('txtRemarks').value);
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
                        <td><asp:TextBox ID="txtCustomerCode" runat="server" ReadOnly="true"></asp:TextBox>
                            <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td>
                        <td>Document No.</td>
                        <td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox>
                            <asp:Label ID="lblStatus" runat="server" Font-Bold="true"></asp:Label></td>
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
                        <td><asp:DropDownList ID="cboPaymentTerms" runat="server" AutoPostBack="true"></asp:DropDownList></td>
                        <td>Due Date</td>
                        <td><asp:TextBox ID="txtDeliveryDate" runat="server" onchange="SaveSessionWeb();"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDeliveryDate" Format="MM/dd/yyyy" /></td>
                    </tr>
                    <tr>
                        <td>Vendor Ref. No.</td>
                        <td><asp:TextBox ID="txtCustomerRefNo" runat="server" onchange="SaveSessionWeb();"></asp:TextBox></td>
                        <td>Document Date</td>
                        <td><asp:TextBox ID="txtDocumentDate" runat="server" onchange="SaveSessionWeb();"></asp:TextBox>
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
                            Rate <asp:TextBox ID="txtExchangeRate" runat="server" Text="1.00" Width="60px"></asp:TextBox></td>
                    </tr>
                </table>
            </td>
            <td id="tdUDF" runat="server">
                <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
            </td>
        </tr>
    </table>

    <p>
        <a href="#" class="noloader" onclick="SaveSessionWeb(); ShowSearchItem(); return false;">Add Item</a>
        <asp:LinkButton ID="AddItemLink" runat="server" Visible="false" OnClientClick="ShowSearchItem(); return false;">Add Item</asp:LinkButton>
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" DataKeyNames="bomID"
        OnRowDataBound="OnRowDataBound" EmptyDataText="No item.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:ImageButton ID="imgShowHide" runat="server" CommandArgument="Show" ImageUrl="~/images/plus.png" AlternateText="+"
                        OnClick="Show_Hide_ChildGrid" Visible='<%# IsFG(Eval("bomClass").ToString(), System.Convert.ToDouble(Eval("bomID"))) %>' />
                    <asp:Label ID="lblBomClass" runat="server" Text='<%# Eval("bomClass") %>' Visible="false"></asp:Label>
                    <asp:Label ID="lblBomID" runat="server" Text='<%# Eval("bomID") %>' Visible="false"></asp:Label>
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
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itemnm" HeaderText="Description" />
            <asp:TemplateField HeaderText="Qty">
                <ItemTemplate>
                    <asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>' Width="70px"></asp:TextBox>
                    <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
            <asp:TemplateField HeaderText="Unit Price">
                <ItemTemplate>
                    <asp:TextBox ID="txtUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Width="90px"></asp:TextBox>
                    <asp:Label ID="lblUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Discount">
                <ItemTemplate>
                    <asp:TextBox ID="txtDiscount" runat="server" Text='<%# Eval("discount") %>' Width="60px"></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Tax Code">
                <ItemTemplate>
                    <asp:DropDownList ID="cboGvTaxCode" runat="server"></asp:DropDownList>
                    <asp:Label ID="lblTaxCode" runat="server" Text='<%# Eval("taxCode") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="">
                <ItemTemplate>
                    <asp:LinkButton ID="lnkDelete" runat="server" OnClick="DeleteRecord" Text="Delete"
                        CommandArgument='<%# Eval("itemcd") + ";" + Eval("bomClass") + ";" + Eval("bomID") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Warehouse">
                <ItemTemplate>
                    <asp:DropDownList ID="cboGvWarehouse" runat="server"></asp:DropDownList>
                    <asp:Label ID="lblWrhse" runat="server" Text='<%# Eval("wrhse") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="taxAmount" HeaderText="Tax" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="lineTotal" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="lineCurrency" HeaderText="Currency" />
            <asp:TemplateField HeaderText="">
                <ItemTemplate>
                    <asp:LinkButton ID="lnkEdit" runat="server" OnClick="EditRecord" Text="Edit"
                        CommandArgument='<%# Eval("itemcd") + ";" + Eval("itemnm") + ";" + Eval("qty") + ";" + Eval("uprice") + ";" + Eval("UoMCode") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>

    <table class="doc" style="width: 100%">
        <tr>
            <td style="width: 50%">
                Buyer <asp:DropDownList ID="cbosalesPerson" runat="server"></asp:DropDownList><br />
                Remarks<br />
                <asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Width="90%" onchange="SaveSessionWeb();"></asp:TextBox><br />
                <asp:Label ID="lblTotalQty" runat="server"></asp:Label>
            </td>
            <td>
                <table class="doc">
                    <tr><td>Total Before Discount</td><td><asp:TextBox ID="txtTotalBeforeDiscount" runat="server" ReadOnly="true"></asp:TextBox>
                        <asp:TextBox ID="txtDocCurrency" runat="server" ReadOnly="true" Width="40px"></asp:TextBox></td></tr>
                    <tr><td>Discount</td><td><asp:TextBox ID="txtDiscount" runat="server" onchange="SaveSessionWeb();"></asp:TextBox></td></tr>
                    <tr><td>Freight</td><td><asp:TextBox ID="txtFreight" runat="server" onchange="SaveSessionWeb();"></asp:TextBox></td></tr>
                    <tr><td>Tax</td><td><asp:TextBox ID="txtTax" runat="server" onchange="SaveSessionWeb();"></asp:TextBox></td></tr>
                    <tr><td>Total Payment Due</td><td><asp:TextBox ID="txtTotalPaymentDue" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                    <tr><td>Down Payment</td><td><asp:TextBox ID="txtDownPayment" runat="server" Text="0" ReadOnly="true"></asp:TextBox></td></tr>
                    <tr><td>Balance</td><td><asp:TextBox ID="txtBalance" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                </table>
            </td>
        </tr>
    </table>

    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCopyFrom" runat="server" Text="Copy From Purchase Order" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close Document" />
        <ajaxToolkit:ConfirmButtonExtender ID="ConfirmClose" runat="server" TargetControlID="btnClose" ConfirmText="Close this document?" />
        <asp:Button ID="uploadModal" runat="server" Text="Attachments" OnClick="uploadModal_Click" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" onclick="ToggleDropdown('ulPrint');">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu"></ul>
        </span>
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </p>

    <%-- vendor search --%>
    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Vendor</h5>
            <asp:Panel ID="pnlSearchCustomer" runat="server" DefaultButton="btnSearchCustomer">
                <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
                <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
                <input type="button" value="Close" onclick="HideSearchCustomer();" />
            </asp:Panel>
            <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="VendorName" HeaderText="Name" />
                    <asp:BoundField DataField="paymentTerms" HeaderText="Payment Terms" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- copy from purchase order --%>
    <div id="divCopyFrom" class="modal">
        <div class="modal-content">
            <h5>Copy From Purchase Order</h5>
            <asp:Panel ID="pnlCopyFrom" runat="server" DefaultButton="btnSearchTransNo">
                <asp:TextBox ID="txtFindTransNo" runat="server"></asp:TextBox>
                <asp:Button ID="btnSearchTransNo" runat="server" Text="Search" />
                <input type="button" value="Close" onclick="HideCopyFrom();" />
            </asp:Panel>
            <asp:GridView ID="gvCopyFrom" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No open purchase order.">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Document No." />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="vendorname" HeaderText="Vendor" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- item search --%>
    <div id="divSearchItem" class="modal">
        <div class="modal-content">
            <h5>Search Item</h5>
            <asp:Panel ID="pnlSearchItem" runat="server" DefaultButton="btnSearchItem">
                <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
                <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
                <input type="button" value="Close" onclick="HideSearchItem();" />
            </asp:Panel>
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="itmcode" HeaderText="Item Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Description" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- item line entry --%>
    <div id="divEditItem" class="modal">
        <div class="modal-content">
            <h5>Item</h5>
            <table class="doc">
                <tr><td>Item Code</td><td><asp:TextBox ID="txtItemCode" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                <tr><td>Description</td><td><asp:TextBox ID="txtDescription" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                <tr><td>UoM</td><td><asp:TextBox ID="txtUoM" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                <tr><td>Unit Price</td><td><asp:TextBox ID="txtPrice" runat="server"></asp:TextBox></td></tr>
                <tr><td>Quantity</td><td><asp:TextBox ID="txtQty" runat="server"></asp:TextBox></td></tr>
            </table>
            <asp:Button ID="btnSaveEdit" runat="server" Text="Save" />
            <input type="button" value="Close" onclick="HideEditPop();" />
        </div>
    </div>

    <%-- serial / batch selection --%>
    <div id="divSerial" class="modal">
        <div class="modal-content">
            <h5>Serial / Batch Numbers</h5>
            <asp:TextBox ID="txtItemCodePop" runat="server" ReadOnly="true"></asp:TextBox>
            <asp:TextBox ID="txtItemNamePop" runat="server" ReadOnly="true"></asp:TextBox>
            Qty <asp:TextBox ID="txtItemQtyPop" runat="server" ReadOnly="true" Width="60px"></asp:TextBox>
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
            Total selected <asp:Label ID="lblTotalSelected" runat="server"></asp:Label>
            <asp:Button ID="btnAddSerialNoPop" runat="server" Text="Save" />
            <input type="button" value="Close" onclick="HideSerialPop();" />
        </div>
    </div>

    <%-- attachments --%>
    <div id="divUpload" class="modal">
        <div class="modal-content">
            <h5>Attachments</h5>
            <asp:FileUpload ID="FileUploadAttatchement" runat="server" />
            <asp:Button ID="UploadFileAttachment" runat="server" Text="Upload" OnClick="UploadFileAttachment_Click" />
            <asp:GridView ID="gvlistFileAttachment" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No attachment.">
                <Columns>
                    <asp:HyperLinkField DataTextField="file" DataNavigateUrlFields="filePath" Target="_blank" HeaderText="File" />
                </Columns>
            </asp:GridView>
            <asp:Button ID="Button2" runat="server" Text="Close" OnClientClick="HideclickUpload(); return false;" />
        </div>
    </div>
</asp:Content>
