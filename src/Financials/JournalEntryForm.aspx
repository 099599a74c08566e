<%@ Page Title="Journal Entry" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.JournalEntryForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .gvText { border: 0; background: transparent; }
        .gvTextEdit { border: 1px solid #aaa; }
    </style>
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowSearchDimension() { ShowPopup('divSearchDimension'); }
        function HideSearchDimension() { HidePopup('divSearchDimension'); }
        function ShowForApproval() { ShowPopup('divForApproval'); }
        function HideForApproval() { HidePopup('divForApproval'); }
        // The line field and row the user is in: ValuesTextBox_TextChanged moves the focus on from there,
        // and the dimension search fills that row.
        function ItemLostFocus(field, row) { ctl('txtDimCode').value = field; ctl('txtRow').value = row; }
        function OpenSearchDimension(dimCode, link) {
            ItemLostFocus(dimCode, link.closest('tr').rowIndex - 1);
            ShowSearchDimension();
        }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%">
        <tr>
            <td id="tdMain" runat="server" style="vertical-align: top">
                <table>
                    <tr><td>Status</td><td><asp:Label ID="lblStatus" runat="server"></asp:Label>
                            <asp:Label ID="lblApprovalStatus" runat="server"></asp:Label>
                            <asp:Label ID="lblAddedByUser" runat="server" style="display: none"></asp:Label>
                            <asp:Label ID="lblTransID" runat="server" style="display: none"></asp:Label></td>
                        <td>Number</td><td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox>
                            <asp:TextBox ID="txtTransNo2" runat="server" ReadOnly="true" Width="60"></asp:TextBox></td></tr>
                    <tr><td>Origin</td><td><asp:TextBox ID="txtOrigin" runat="server" ReadOnly="true"></asp:TextBox>
                            <asp:TextBox ID="txtOriginNo" runat="server" ReadOnly="true" Width="60"></asp:TextBox></td>
                        <td>Posting Date</td><td><asp:TextBox ID="txtPostingDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtPostingDate" Format="MM/dd/yyyy" /></td></tr>
                    <tr><td>Template Type</td><td>
                            <asp:DropDownList ID="cboTemplateType" runat="server">
                                <asp:ListItem Value="" Text=""></asp:ListItem>
                                <asp:ListItem Value="Percentage" Text="Percentage"></asp:ListItem>
                                <asp:ListItem Value="Recurring" Text="Recurring"></asp:ListItem>
                            </asp:DropDownList></td>
                        <td>Due Date</td><td><asp:TextBox ID="txtDueDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDueDate" Format="MM/dd/yyyy" /></td></tr>
                    <tr><td>Currency</td><td><asp:DropDownList ID="cboCurrency" runat="server"></asp:DropDownList>
                            Rate <asp:TextBox ID="txtExchangeRate" runat="server" Width="60"></asp:TextBox></td>
                        <td>Document Date</td><td><asp:TextBox ID="txtDocumentDate" runat="server"></asp:TextBox>
                            <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtDocumentDate" Format="MM/dd/yyyy" /></td></tr>
                    <tr><td>Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server"></asp:TextBox></td>
                        <td>Ref. 1</td><td><asp:TextBox ID="txtRef1" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Ref. 2</td><td><asp:TextBox ID="txtRef2" runat="server"></asp:TextBox></td>
                        <td>Ref. 3</td><td><asp:TextBox ID="txtRef3" runat="server"></asp:TextBox></td></tr>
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
        <asp:Button ID="btnAddGL" runat="server" Text="Add G/L Account" OnClientClick="ShowSearchItem(); return false;" />
        <asp:Button ID="btnAddBP" runat="server" Text="Add Business Partner" OnClientClick="ShowSearchCustomer(); return false;" />
    </p>
    <div style="overflow-x: auto">
        <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" ShowFooter="true"
            OnRowDataBound="OnRowDataBound" OnRowDeleting="OnRowDeleting" OnSorting="OnSorting" EmptyDataText="No lines.">
            <Columns>
                    <asp:TemplateField HeaderText="Type">
                        <ItemTemplate><asp:Label ID="lblType" runat="server" Text='<%# Eval("lType") %>'></asp:Label></ItemTemplate>
                    </asp:TemplateField>
                    <asp:BoundField DataField="code" HeaderText="Account" />
                    <asp:BoundField DataField="name" HeaderText="Account Name" />
                    <asp:TemplateField HeaderText="Control Account">
                        <ItemTemplate><asp:TextBox ID="txtControlAcct" runat="server" Text='<%# Bind("CtrlAcct") %>' Width="80"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Debit (FC)">
                        <ItemTemplate><asp:TextBox ID="txtDebitFC" runat="server" Text='<%# Bind("DebitFC") %>' Width="80" AutoPostBack="true" OnTextChanged="ValuesTextBox_TextChanged" onfocus="ItemLostFocus(this.id.replace(/.*_/, ''), this.closest('tr').rowIndex - 1);"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Credit (FC)">
                        <ItemTemplate><asp:TextBox ID="txtCreditFC" runat="server" Text='<%# Bind("CreditFC") %>' Width="80" AutoPostBack="true" OnTextChanged="ValuesTextBox_TextChanged" onfocus="ItemLostFocus(this.id.replace(/.*_/, ''), this.closest('tr').rowIndex - 1);"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Debit">
                        <ItemTemplate><asp:TextBox ID="txtDebit" runat="server" Text='<%# Bind("Debit") %>' Width="80" AutoPostBack="true" OnTextChanged="ValuesTextBox_TextChanged" onfocus="ItemLostFocus(this.id.replace(/.*_/, ''), this.closest('tr').rowIndex - 1);"></asp:TextBox></ItemTemplate>
                        <FooterTemplate><asp:Literal ID="litTotalDebit" runat="server"></asp:Literal></FooterTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Credit">
                        <ItemTemplate><asp:TextBox ID="txtCredit" runat="server" Text='<%# Bind("Credit") %>' Width="80" AutoPostBack="true" OnTextChanged="ValuesTextBox_TextChanged" onfocus="ItemLostFocus(this.id.replace(/.*_/, ''), this.closest('tr').rowIndex - 1);"></asp:TextBox></ItemTemplate>
                        <FooterTemplate><asp:Literal ID="litTotalCredit" runat="server"></asp:Literal></FooterTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Debit (SC)">
                        <ItemTemplate><asp:TextBox ID="txtDebitSC" runat="server" Text='<%# Bind("DebitSC") %>' Width="80" AutoPostBack="true" OnTextChanged="ValuesTextBox_TextChanged" onfocus="ItemLostFocus(this.id.replace(/.*_/, ''), this.closest('tr').rowIndex - 1);"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Credit (SC)">
                        <ItemTemplate><asp:TextBox ID="txtCreditSC" runat="server" Text='<%# Bind("CreditSC") %>' Width="80" AutoPostBack="true" OnTextChanged="ValuesTextBox_TextChanged" onfocus="ItemLostFocus(this.id.replace(/.*_/, ''), this.closest('tr').rowIndex - 1);"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Remarks">
                        <ItemTemplate><asp:TextBox ID="txtRemarks" runat="server" Text='<%# Bind("remarks") %>' Width="80"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Ref. 1">
                        <ItemTemplate><asp:TextBox ID="txtRef1" runat="server" Text='<%# Bind("Ref1") %>' Width="80"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Ref. 2">
                        <ItemTemplate><asp:TextBox ID="txtRef2" runat="server" Text='<%# Bind("Ref2") %>' Width="80"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Ref. 3">
                        <ItemTemplate><asp:TextBox ID="txtRef3" runat="server" Text='<%# Bind("Ref3") %>' Width="80"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Tax Code">
                        <ItemTemplate><asp:Label ID="lblTaxCode" runat="server" Text='<%# Eval("taxCode") %>' style="display: none"></asp:Label>
                            <asp:DropDownList ID="cboGvTaxCode" runat="server"></asp:DropDownList></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Tax Amount">
                        <ItemTemplate><asp:TextBox ID="txtTaxAmount" runat="server" Text='<%# Bind("taxAmount") %>' Width="80"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Base Amount">
                        <ItemTemplate><asp:TextBox ID="txtBaseAmount" runat="server" Text='<%# Bind("baseAmount") %>' Width="80"></asp:TextBox></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Dimension 1">
                        <ItemTemplate><asp:TextBox ID="txtOcrCode" runat="server" Text='<%# Bind("ocrCode") %>' Width="70"></asp:TextBox>
                            <a href="#" class="noloader" onclick="OpenSearchDimension(1, this); return false;">...</a></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Dimension 2">
                        <ItemTemplate><asp:TextBox ID="txtOcrCode2" runat="server" Text='<%# Bind("ocrCode2") %>' Width="70"></asp:TextBox>
                            <a href="#" class="noloader" onclick="OpenSearchDimension(2, this); return false;">...</a></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Dimension 3">
                        <ItemTemplate><asp:TextBox ID="txtOcrCode3" runat="server" Text='<%# Bind("ocrCode3") %>' Width="70"></asp:TextBox>
                            <a href="#" class="noloader" onclick="OpenSearchDimension(3, this); return false;">...</a></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Dimension 4">
                        <ItemTemplate><asp:TextBox ID="txtOcrCode4" runat="server" Text='<%# Bind("ocrCode4") %>' Width="70"></asp:TextBox>
                            <a href="#" class="noloader" onclick="OpenSearchDimension(4, this); return false;">...</a></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Dimension 5">
                        <ItemTemplate><asp:TextBox ID="txtOcrCode5" runat="server" Text='<%# Bind("ocrCode5") %>' Width="70"></asp:TextBox>
                            <a href="#" class="noloader" onclick="OpenSearchDimension(5, this); return false;">...</a></ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField>
                        <ItemTemplate><asp:Button ID="btnDeleteLine" runat="server" CommandName="Delete" Text="Delete" /></ItemTemplate>
                    </asp:TemplateField>
            </Columns>
        </asp:GridView>
    </div>
    <p>
        <asp:Panel ID="ActionPanel" runat="server" style="display: inline"></asp:Panel>
        <asp:Button ID="btnEdit" runat="server" Text="Edit" Visible="false" />
        <asp:Button ID="btnSaveAsDraft" runat="server" Text="Save as Draft" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" onclick="ToggleDropdown('ulPrint');">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu" style="right: auto">
            </ul>
        </span>
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>

    <%-- business partner search (ShowSearchCustomer) --%>
    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Business Partner</h5>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server">
                <ContentTemplate>
                    <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                        <Columns>
                            <asp:BoundField DataField="code" HeaderText="Code" />
                            <asp:BoundField DataField="customerName" HeaderText="Name" />
                            <asp:BoundField DataField="currencyCode" HeaderText="Currency" />
                            <asp:CommandField ShowSelectButton="true" />
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btnSearchCustomer" EventName="Click" />
                </Triggers>
            </asp:UpdatePanel>
        </div>
    </div>

    <%-- G/L account search (ShowSearchItem) --%>
    <div id="divSearchItem" class="modal">
        <div class="modal-content">
            <h5>Search G/L Account</h5>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:UpdatePanel ID="UpdatePanelItem" runat="server">
                <ContentTemplate>
                    <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                        <Columns>
                            <asp:TemplateField>
                                <ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate>
                            </asp:TemplateField>
                            <asp:BoundField DataField="itmcode" HeaderText="Account No." />
                            <asp:BoundField DataField="itmnme" HeaderText="Account Name" />
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btnSearchItem" EventName="Click" />
                </Triggers>
            </asp:UpdatePanel>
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
            <asp:UpdatePanel ID="UpdatePanelDimension" runat="server">
                <ContentTemplate>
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
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btnSearchDimension" EventName="Click" />
                    <asp:PostBackTrigger ControlID="gvDimensionList" />
                </Triggers>
            </asp:UpdatePanel>
        </div>
    </div>

    <%-- for approval (ShowForApproval) --%>
    <div id="divForApproval" class="modal">
        <div class="modal-content">
            <h5>Send for Approval</h5>
            <asp:TextBox ID="txtApprovalRemarks" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox>
            <p><asp:Button ID="btnForApproval" runat="server" Text="Send" />
                <input type="button" value="Close" onclick="HideForApproval();" /></p>
        </div>
    </div>
</asp:Content>
