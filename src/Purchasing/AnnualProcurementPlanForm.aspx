<%@ Page Title="Annual Procurement Plan" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.AnnualProcurementPlanForm" %>

<asp:Content ID="HeadContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { vertical-align: top; padding: 2px 6px; }
    </style>
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc">
        <tr>
            <td>Supplier</td>
            <td><asp:TextBox ID="txtVendorCode" runat="server" ReadOnly="true"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td>
            <td>Document No.</td>
            <td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox>
                <asp:Label ID="lblStatus" runat="server" Font-Bold="true"></asp:Label></td>
        </tr>
        <tr>
            <td>Name</td>
            <td><asp:TextBox ID="txtVendorName" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Posting Date</td>
            <td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td></td>
            <td></td>
            <td>Date Prepared</td>
            <td><asp:TextBox ID="txtDeliveryDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDeliveryDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Budget Year</td>
            <td><asp:DropDownList ID="cboBudgetYear" runat="server"></asp:DropDownList>
                <asp:Button ID="btnGetItem" runat="server" Text="Get Items from PPMPs" /></td>
            <td>Date Submitted</td>
            <td><asp:TextBox ID="txtDocumentDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtDocumentDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Payment Terms</td>
            <td><asp:DropDownList ID="cboPaymentTerms" runat="server" AutoPostBack="true"></asp:DropDownList></td>
            <td>Reference No.</td>
            <td><asp:TextBox ID="txtVendorRefNo" runat="server"></asp:TextBox></td>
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
            <td></td><td></td>
        </tr>
    </table>

    <p>
        <asp:LinkButton ID="AddItemLink" runat="server" OnClick="EditRecord" OnClientClick="ShowSearchItem(); return false;">Add Item</asp:LinkButton>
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
                                        <asp:Label ID="lblRMlineID" runat="server" Text='<%# Eval("lineID") %>' Visible="false"></asp:Label>
                                        <asp:Label ID="lblRowRMQty" runat="server" Text='<%# Eval("qty") %>' Visible="false"></asp:Label>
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
            <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
            <asp:BoundField DataField="inventoryUoM" HeaderText="Inventory UoM" />
            <asp:TemplateField HeaderText="Qty">
                <ItemTemplate>
                    <asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>' Width="70px"></asp:TextBox>
                    <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Warehouse">
                <ItemTemplate>
                    <asp:DropDownList ID="cboGvWarehouse" runat="server"></asp:DropDownList>
                    <asp:Label ID="lblWrhse" runat="server" Text='<%# Eval("wrhse") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Unit Price">
                <ItemTemplate>
                    <asp:TextBox ID="txtUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Width="90px"></asp:TextBox>
                    <asp:Label ID="lblUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Discount %">
                <ItemTemplate>
                    <asp:TextBox ID="txtDiscount" runat="server" Text='<%# Eval("discount") %>' Width="50px"></asp:TextBox>
                    <asp:Label ID="lblDiscount" runat="server" Text='<%# Eval("discount") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="ItemsPerUnit" HeaderText="Items per Unit" />
            <asp:TemplateField HeaderText="Tax Code">
                <ItemTemplate>
                    <asp:DropDownList ID="cboGvTaxCode" runat="server"></asp:DropDownList>
                    <asp:Label ID="lblTaxCode" runat="server" Text='<%# Eval("taxCode") %>' Visible="false"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="taxAmount" HeaderText="Tax" ItemStyle-HorizontalAlign="Right" />
            <asp:BoundField DataField="lineTotal" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkDelete" runat="server" OnClick="DeleteRecord" Text="Delete"
                        CommandArgument='<%# Eval("lineID") + ";" + Eval("bomClass") + ";" + Eval("bomID") %>'></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="departmentName" HeaderText="Department" />
            <asp:TemplateField>
                <ItemTemplate><asp:Label ID="lbllineID" runat="server" Text='<%# Eval("lineID") %>' Visible="false"></asp:Label></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>

    <table class="doc" style="width: 100%">
        <tr>
            <td style="width: 50%">
                Prepared By <asp:TextBox ID="txtBuyer" runat="server"></asp:TextBox><br />
                Remarks<br />
                <asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Width="90%"></asp:TextBox>
            </td>
            <td>
                <table class="doc">
                    <tr><td>Total Before Discount</td><td><asp:TextBox ID="txtTotalBeforeDiscount" runat="server" ReadOnly="true"></asp:TextBox>
                        <asp:TextBox ID="txtDocCurrency" runat="server" ReadOnly="true" Width="40px"></asp:TextBox></td></tr>
                    <tr><td>Discount</td><td><asp:TextBox ID="txtDiscount" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Freight</td><td><asp:TextBox ID="txtFreight" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Tax</td><td><asp:TextBox ID="txtTax" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Total</td><td><asp:TextBox ID="txtTotalPaymentDue" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                </table>
            </td>
        </tr>
    </table>

    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSaveAsDraft" runat="server" Text="Save as Draft" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnApproved" runat="server" Text="Approve" Visible="false" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close Document" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" OnClientClick="window.open('../Reports/PrintReportForm.aspx', '_blank'); return false;" />
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </p>

    <%-- supplier search --%>
    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Supplier</h5>
            <asp:Panel ID="pnlSearchCustomer" runat="server" DefaultButton="btnSearchCustomer">
                <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
                <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
                <input type="button" value="Close" onclick="HideSearchCustomer();" />
            </asp:Panel>
            <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
                    <asp:BoundField DataField="paymentTerms" HeaderText="Payment Terms" />
                    <asp:BoundField DataField="currencyCode" HeaderText="Currency" />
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
                </Columns>
            </asp:GridView>
        </div>
    </div>
</asp:Content>
