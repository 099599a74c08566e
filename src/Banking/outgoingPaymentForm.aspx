<%@ Page Title="Outgoing Payment Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.OutgoingPaymentForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowEditPop() { ShowPopup('divEdit'); }
        function HideEditPop() { HidePopup('divEdit'); }
        function ShowModalFilter() { ShowPopup('divFilter'); }
        function HideModalFilter() { HidePopup('divFilter'); }
        function ShowDownPaymentModal() { ShowPopup('divDownPayment'); }
        function HideDownPaymentModal() { HidePopup('divDownPayment'); }
        function ShowPaymentCashPop() { HideDownPaymentModal(); ShowPopup('divPaymentCash'); }
        function HidePaymentCashPop() { HidePopup('divPaymentCash'); }
        function ShowPaymentBankTransferPop() { HideDownPaymentModal(); ShowPopup('divPaymentBankTransfer'); }
        function HidePaymentBankTransferPop() { HidePopup('divPaymentBankTransfer'); }
        function ShowPaymentChequePop() { HideDownPaymentModal(); ShowPopup('divPaymentCheque'); }
        function HidePaymentChequePop() { HidePopup('divPaymentCheque'); }
        function ShowPaymentCreditCardPop() { HideDownPaymentModal(); ShowPopup('divPaymentCreditCard'); }
        function HidePaymentCreditCardPop() { HidePopup('divPaymentCreditCard'); }
        function ShowPaymentOthersPop() { HideDownPaymentModal(); ShowPopup('divPaymentOthers'); }
        function HidePaymentOthersPop() { HidePopup('divPaymentOthers'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div>Status: <asp:Label ID="lblStatus" runat="server"></asp:Label></div>
    <table>
        <tr>
            <td></td>
            <td></td>
            <td>Document No.</td>
            <td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Vendor</td>
            <td><asp:TextBox ID="txtCustomerCode" runat="server" ReadOnly="true"></asp:TextBox>
                <a id="lnkSearch" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td>
            <td>Posting Date</td>
            <td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Name</td>
            <td><asp:TextBox ID="txtCustomerName" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Document Date</td>
            <td><asp:TextBox ID="txtDocumentDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtDocumentDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Reference No.</td>
            <td><asp:TextBox ID="txtCustomerRefNo" runat="server"></asp:TextBox></td>
            <td></td>
            <td><a id="A1" runat="server" href="#" class="noloader" onclick="ShowModalFilter(); return false;">Filter documents by date</a></td>
        </tr>
    </table>

    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnPageIndexChanging="OnPageIndexChanging"
        EmptyDataText="No open documents.">
        <Columns>
            <asp:TemplateField HeaderText="">
                <ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="invNo" HeaderText="Document No." />
            <asp:BoundField DataField="invDate" HeaderText="Date" />
            <asp:BoundField DataField="dueDate" HeaderText="Due Date" />
            <asp:BoundField DataField="invType" HeaderText="Type" />
            <asp:BoundField DataField="invSched" HeaderText="Installment" />
            <asp:BoundField DataField="InvAmount" HeaderText="Amount" />
            <asp:BoundField DataField="amountBalance" HeaderText="Balance" />
            <asp:TemplateField HeaderText="Payment">
                <ItemTemplate><asp:TextBox ID="txtPayment" runat="server" Text='<%# Bind("totalPayment") %>'></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    <p>
        <asp:Button ID="btnApply" runat="server" Text="Apply" />
        <asp:Button ID="btnEditInvoice" runat="server" Text="Edit Selection" />
    </p>
    <table>
        <tr><td>Total Amount Due</td><td><asp:TextBox ID="txtTotalAmountDue" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        <tr><td>Total Payment</td><td><asp:TextBox ID="txtDownPayment" runat="server" ReadOnly="true"></asp:TextBox>
            <a href="#" class="noloader" onclick="ShowDownPaymentModal(); return false;">Payment Means</a></td></tr>
        <tr><td>Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="2"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel Document" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" onclick="ToggleDropdown('ulPrint');">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu" style="right: auto">
            </ul>
        </span>
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>

    <%-- payment means --%>
    <div id="divDownPayment" class="modal">
        <div class="modal-content">
            <h5>Payment Means</h5>
            <asp:GridView ID="gridPaylist" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No payments.">
                <Columns>
                    <asp:BoundField DataField="paytype" HeaderText="Payment" />
                    <asp:BoundField DataField="payamnt" HeaderText="Amount" />
                    <asp:BoundField DataField="transcode" HeaderText="Reference" />
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:LinkButton ID="lnkDeletePay" runat="server" Text="Delete" CommandArgument='<%# Eval("ip1ID") %>' OnClick="DeletePayRecord"></asp:LinkButton>
                        </ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
            <p>Amount Paid <asp:TextBox ID="txtAmountPaid" runat="server" ReadOnly="true"></asp:TextBox></p>
            <p>
                <button id="btnCash" runat="server" type="button" onclick="ShowPaymentCashPop();">Cash</button>
                <button id="btnCheque" runat="server" type="button" onclick="ShowPaymentChequePop();">Cheque</button>
                <button id="btnCreditCard" runat="server" type="button" onclick="ShowPaymentCreditCardPop();">Credit Card</button>
                <button id="btnBankTransfer" runat="server" type="button" onclick="ShowPaymentBankTransferPop();">Bank Transfer</button>
                <button id="btnOthers" runat="server" type="button" onclick="ShowPaymentOthersPop();">Others</button>
                <input type="button" value="Close" onclick="HideDownPaymentModal();" />
            </p>
        </div>
    </div>

    <div id="divPaymentCash" class="modal">
        <div class="modal-content">
            <h5>Cash</h5>
            <asp:TextBox ID="txtGLCash" runat="server" style="display: none"></asp:TextBox>
            <div>GL Account <asp:DropDownList ID="cboGLAccountCash" runat="server"></asp:DropDownList></div>
            <div>Amount <asp:TextBox ID="txtPaymentCashAmount" runat="server"></asp:TextBox></div>
            <p><asp:Button ID="btnSavePaymentCash" runat="server" Text="Save" />
                <input type="button" value="Close" onclick="HidePaymentCashPop();" /></p>
        </div>
    </div>

    <div id="divPaymentBankTransfer" class="modal">
        <div class="modal-content">
            <h5>Bank Transfer</h5>
            <asp:TextBox ID="txtGLBankTransfer" runat="server" style="display: none"></asp:TextBox>
            <div>GL Account <asp:DropDownList ID="cboGLAccountBankTransfer" runat="server"></asp:DropDownList></div>
            <div>Transfer Date <asp:TextBox ID="txtPaymentTransferDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender4" runat="server" TargetControlID="txtPaymentTransferDate" Format="MM/dd/yyyy" /></div>
            <div>Reference <asp:TextBox ID="txtPaymentBankTransferReference" runat="server"></asp:TextBox></div>
            <div>Amount <asp:TextBox ID="txtPaymentBankTransferAmount" runat="server"></asp:TextBox></div>
            <p><asp:Button ID="btnSavePaymentBankTransfer" runat="server" Text="Save" />
                <input type="button" value="Close" onclick="HidePaymentBankTransferPop();" /></p>
        </div>
    </div>

    <div id="divPaymentCheque" class="modal">
        <div class="modal-content">
            <h5>Cheque</h5>
            <div>GL Account <asp:DropDownList ID="cboGLAccountCheque" runat="server"></asp:DropDownList></div>
            <div>Due Date <asp:TextBox ID="txtPaymentChequeDueDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtPaymentChequeDueDate" Format="MM/dd/yyyy" /></div>
            <div>Bank <asp:DropDownList ID="cboPaymentChequeBank" runat="server" AutoPostBack="true"></asp:DropDownList></div>
            <div>Branch <asp:DropDownList ID="cboPaymentChequeBankBranch" runat="server" AutoPostBack="true"></asp:DropDownList></div>
            <div>Account No. <asp:DropDownList ID="cboPaymentChequeAccount" runat="server"></asp:DropDownList></div>
            <div>Cheque No. <asp:TextBox ID="txtPaymentChequeNo" runat="server"></asp:TextBox></div>
            <div>Amount <asp:TextBox ID="txtPaymentChequeAmount" runat="server"></asp:TextBox></div>
            <p><asp:Button ID="btnSavePaymentCheque" runat="server" Text="Save" />
                <input type="button" value="Close" onclick="HidePaymentChequePop();" /></p>
        </div>
    </div>

    <div id="divPaymentCreditCard" class="modal">
        <div class="modal-content">
            <h5>Credit Card</h5>
            <div>Card <asp:DropDownList ID="cboCreditCardType" runat="server" AutoPostBack="true"></asp:DropDownList></div>
            <div>GL Account <asp:TextBox ID="txtGLCreditCard" runat="server" ReadOnly="true"></asp:TextBox></div>
            <div>Amount <asp:TextBox ID="txtPaymentCreditCardAmountDue" runat="server"></asp:TextBox></div>
            <p><asp:Button ID="btnSavePaymentCreditCard" runat="server" Text="Save" />
                <input type="button" value="Close" onclick="HidePaymentCreditCardPop();" /></p>
        </div>
    </div>

    <div id="divPaymentOthers" class="modal">
        <div class="modal-content">
            <h5>Other Tender</h5>
            <div>Tender <asp:DropDownList ID="cboTenderType" runat="server" AutoPostBack="true"></asp:DropDownList></div>
            <div>GL Account <asp:TextBox ID="txtGLAccount" runat="server" ReadOnly="true"></asp:TextBox></div>
            <div>Amount <asp:TextBox ID="txtPaymentOthersAmount" runat="server"></asp:TextBox></div>
            <p><asp:Button ID="btnSavePaymentOthers" runat="server" Text="Save" />
                <input type="button" value="Close" onclick="HidePaymentOthersPop();" /></p>
        </div>
    </div>

    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Vendor</h5>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server">
                <ContentTemplate>
                    <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                        <Columns>
                            <asp:BoundField DataField="code" HeaderText="Code" />
                            <asp:BoundField DataField="vendorName" HeaderText="Name" />
                            <asp:CommandField ShowSelectButton="true" />
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btnSearchCustomer" EventName="Click" />
                    <asp:PostBackTrigger ControlID="gvCustomerList" />
                </Triggers>
            </asp:UpdatePanel>
        </div>
    </div>

    <div id="divSearchItem" class="modal">
        <div class="modal-content">
            <h5>Search Item</h5>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:UpdatePanel ID="UpdatePanelItem" runat="server">
                <ContentTemplate>
                    <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                        <Columns>
                            <asp:BoundField DataField="itmcode" HeaderText="Item Code" />
                            <asp:BoundField DataField="itmnme" HeaderText="Description" />
                            <asp:CommandField ShowSelectButton="true" />
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btnSearchItem" EventName="Click" />
                    <asp:PostBackTrigger ControlID="gvItemList" />
                </Triggers>
            </asp:UpdatePanel>
        </div>
    </div>

    <div id="divEdit" class="modal">
        <div class="modal-content">
            <h5>Item</h5>
            <div>Item Code <asp:TextBox ID="txtItemCode" runat="server"></asp:TextBox></div>
            <div>Description <asp:TextBox ID="txtDescription" runat="server"></asp:TextBox></div>
            <div>Price <asp:TextBox ID="txtPrice" runat="server"></asp:TextBox></div>
            <div>Quantity <asp:TextBox ID="txtQty" runat="server"></asp:TextBox></div>
            <p><asp:Button ID="btnSaveEdit" runat="server" Text="Save" />
                <input type="button" value="Close" onclick="HideEditPop();" /></p>
        </div>
    </div>

    <div id="divFilter" class="modal">
        <div class="modal-content">
            <h5>Filter Documents</h5>
            <div>From <asp:TextBox ID="txtFrom" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender5" runat="server" TargetControlID="txtFrom" Format="MM/dd/yyyy" /></div>
            <div>To <asp:TextBox ID="txtTo" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender6" runat="server" TargetControlID="txtTo" Format="MM/dd/yyyy" /></div>
            <p><asp:Button ID="btnFilterDone" runat="server" Text="Done" />
                <input type="button" value="Close" onclick="HideModalFilter();" /></p>
        </div>
    </div>
</asp:Content>
