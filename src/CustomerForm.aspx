<%@ Page Title="Customer Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.CustomerForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .form-group { margin-bottom: 6px; }
        .form-group label, .form-group span { display: block; }
        .completion { background: #fff; border: 1px solid #999; }
    </style>
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowPaymentChequePop() { ShowPopup('divSearchGLAccount'); }
        function HidePaymentChequePop() { HidePopup('divSearchGLAccount'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%">
        <tr>
            <td id="tdMain" runat="server" style="width: 75%; vertical-align: top">
                <table class="form">
                    <tr>
                        <td>Code</td>
                        <td><asp:TextBox ID="txtCode" runat="server"></asp:TextBox>
                            <asp:Button ID="btnGenerate" runat="server" Text="Generate" /></td>
                        <td>Bank Code</td>
                        <td><asp:TextBox ID="txtbankcode" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Name</td>
                        <td><asp:TextBox ID="txtName" runat="server" Width="260px"></asp:TextBox></td>
                        <td>Bank Name</td>
                        <td><asp:TextBox ID="txtbankname" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Last Name</td>
                        <td><asp:TextBox ID="txtLastName" runat="server"></asp:TextBox></td>
                        <td>GL Account</td>
                        <td><asp:TextBox ID="txtGLCash" runat="server"></asp:TextBox>
                            <a href="#" class="noloader" onclick="ShowPaymentChequePop(); return false;">Search</a>
                            <asp:Label ID="lblGLname" runat="server"></asp:Label></td>
                    </tr>
                    <tr>
                        <td>First Name</td>
                        <td><asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox></td>
                        <td>City</td>
                        <td><asp:TextBox ID="txtcity" runat="server" Enabled="false"></asp:TextBox>
                            <asp:TextBox ID="cboCity" runat="server" AutoPostBack="true" OnTextChanged="cboCity_TextChanged" placeholder="Type a city"></asp:TextBox>
                            <ajaxToolkit:AutoCompleteExtender ID="AutoCompleteExtender1" runat="server" TargetControlID="cboCity"
                                ServiceMethod="SearchCity" MinimumPrefixLength="1" CompletionSetCount="20" CompletionInterval="300"
                                CompletionListCssClass="completion" />
                            <asp:DropDownList ID="cboCity2" runat="server"></asp:DropDownList></td>
                    </tr>
                    <tr>
                        <td>Middle Name</td>
                        <td><asp:TextBox ID="txtMiddleName" runat="server"></asp:TextBox></td>
                        <td>Branch</td>
                        <td><asp:TextBox ID="txtbranch" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Region</td>
                        <td><asp:TextBox ID="txtRegion" runat="server" Enabled="false"></asp:TextBox>
                            <asp:Label ID="lblRegion" runat="server" style="display: none"></asp:Label></td>
                        <td>Province</td>
                        <td><asp:TextBox ID="txtProvince" runat="server" Enabled="false"></asp:TextBox>
                            <asp:Label ID="lblProvince" runat="server" style="display: none"></asp:Label></td>
                    </tr>
                    <tr>
                        <td>Bill To</td>
                        <td><asp:DropDownList ID="cboBillTo" runat="server"></asp:DropDownList>
                            <asp:LinkButton ID="lnkBillTo" runat="server" Text="Addresses"></asp:LinkButton></td>
                        <td>Zip Code</td>
                        <td><asp:DropDownList ID="cboZipcode" runat="server"></asp:DropDownList></td>
                    </tr>
                    <tr>
                        <td>Ship To</td>
                        <td><asp:DropDownList ID="cboShipTo" runat="server"></asp:DropDownList>
                            <asp:LinkButton ID="lnkShipTo" runat="server" Text="Addresses"></asp:LinkButton></td>
                        <td>Barangay</td>
                        <td><asp:TextBox ID="txtbarangay" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Street</td>
                        <td><asp:TextBox ID="txtSreet" runat="server"></asp:TextBox></td>
                        <td>Area Code</td>
                        <td><asp:TextBox ID="txtAreaCode" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Payment Terms</td>
                        <td><asp:DropDownList ID="cboPaymentTerms" runat="server"></asp:DropDownList></td>
                        <td>Address</td>
                        <td><asp:TextBox ID="txtAddress" runat="server" Width="260px"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Mobile No.</td>
                        <td><asp:TextBox ID="txtMobileNo" runat="server"></asp:TextBox></td>
                        <td>Currency</td>
                        <td><asp:DropDownList ID="cboCurrency" runat="server"></asp:DropDownList></td>
                    </tr>
                    <tr>
                        <td>E-mail</td>
                        <td><asp:TextBox ID="txtEmail" runat="server"></asp:TextBox></td>
                        <td>Credit Limit</td>
                        <td><asp:TextBox ID="txtCreditLimit" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>TIN</td>
                        <td><asp:TextBox ID="txtTinNo" runat="server"></asp:TextBox></td>
                        <td>Commitment Limit</td>
                        <td><asp:TextBox ID="txtCommitment" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Price List</td>
                        <td><asp:DropDownList ID="cboPriceList" runat="server"></asp:DropDownList></td>
                        <td>Account Balance</td>
                        <td><asp:TextBox ID="txtBalance" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Sales Person</td>
                        <td><asp:DropDownList ID="cboSalesPerson" runat="server"></asp:DropDownList></td>
                        <td>Deliveries</td>
                        <td><asp:TextBox ID="txtDeliveries" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Territory</td>
                        <td><asp:DropDownList ID="cboTerritory" runat="server"></asp:DropDownList></td>
                        <td>Orders</td>
                        <td><asp:TextBox ID="txtOrders" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Customer Type</td>
                        <td><asp:DropDownList ID="cboCType" runat="server">
                                <asp:ListItem Value="" Text="--Select--"></asp:ListItem>
                                <asp:ListItem Value="I" Text="Individual"></asp:ListItem>
                                <asp:ListItem Value="C" Text="Corporate"></asp:ListItem>
                            </asp:DropDownList></td>
                        <td>Opportunities</td>
                        <td><asp:TextBox ID="txtOpportunities" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Consolidating BP</td>
                        <td><asp:TextBox ID="txtConsolidatingBP" runat="server" ReadOnly="true"></asp:TextBox>
                            <asp:Label ID="lblCustomerCode" runat="server"></asp:Label>
                            <asp:LinkButton ID="lnkSearchCustomer1" runat="server" Text="Search" OnClientClick="ShowSearchCustomer(); return false;"></asp:LinkButton></td>
                        <td>Mother BP</td>
                        <td><asp:DropDownList ID="cboMotherBP" runat="server">
                                <asp:ListItem Value="0" Text="No"></asp:ListItem>
                                <asp:ListItem Value="1" Text="Yes"></asp:ListItem>
                            </asp:DropDownList></td>
                    </tr>
                    <tr>
                        <td>Tax Status</td>
                        <td><asp:DropDownList ID="cboTaxStatus" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboTaxStatus_SelectedIndexChanged">
                                <asp:ListItem Value="L" Text="Liable"></asp:ListItem>
                                <asp:ListItem Value="E" Text="Exempt"></asp:ListItem>
                            </asp:DropDownList></td>
                        <td>Contact Person</td>
                        <td><asp:DropDownList ID="cboContactPerson" runat="server"></asp:DropDownList>
                            <asp:LinkButton ID="lnkCustomerContact" runat="server" Text="Contacts"></asp:LinkButton></td>
                    </tr>
                    <tr>
                        <td>Tax Code</td>
                        <td><asp:DropDownList ID="cboTaxGroupCode" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboTaxGroupCode_SelectedIndexChanged"></asp:DropDownList>
                            <asp:TextBox ID="txtTaxGroupName" runat="server" ReadOnly="true"></asp:TextBox></td>
                        <td>Tel. No.</td>
                        <td><asp:TextBox ID="txtTelNo" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Customer Group</td>
                        <td><asp:DropDownList ID="cboBPGroup" runat="server"></asp:DropDownList></td>
                        <td>Tel. No. 2</td>
                        <td><asp:TextBox ID="txtTelNo2" runat="server"></asp:TextBox></td>
                    </tr>
                    <tr>
                        <td>Withholding Tax</td>
                        <td><asp:DropDownList ID="cboWTax" runat="server"></asp:DropDownList>
                            <asp:CheckBox ID="chkSubjectToWithHoldingTax" runat="server" Text="Subject to withholding tax" /></td>
                        <td></td>
                        <td></td>
                    </tr>
                    <tr>
                        <td>Discount 1</td>
                        <td><asp:TextBox ID="txtDiscount1" runat="server" ReadOnly="true"></asp:TextBox> <asp:Label ID="lblDiscount1" runat="server"></asp:Label></td>
                        <td colspan="2"><asp:CheckBox ID="chkBPGroup1" runat="server" Text="Business Partners Property 1" AutoPostBack="true" OnCheckedChanged="chkBPGroup1_CheckedChanged" /></td>
                    </tr>
                    <tr>
                        <td>Discount 2</td>
                        <td><asp:TextBox ID="txtDiscount2" runat="server" ReadOnly="true"></asp:TextBox> <asp:Label ID="lblDiscount2" runat="server"></asp:Label></td>
                        <td colspan="2"><asp:CheckBox ID="chkBPGroup2" runat="server" Text="Business Partners Property 2" AutoPostBack="true" OnCheckedChanged="chkBPGroup2_CheckedChanged" /></td>
                    </tr>
                    <tr>
                        <td>Discount 3</td>
                        <td><asp:TextBox ID="txtDiscount3" runat="server" ReadOnly="true"></asp:TextBox> <asp:Label ID="lblDiscount3" runat="server"></asp:Label></td>
                        <td colspan="2"><asp:CheckBox ID="chkBPGroup3" runat="server" Text="Business Partners Property 3" AutoPostBack="true" OnCheckedChanged="chkBPGroup3_CheckedChanged" /></td>
                    </tr>
                    <tr>
                        <td>Discount 4</td>
                        <td><asp:TextBox ID="txtDiscount4" runat="server" ReadOnly="true"></asp:TextBox> <asp:Label ID="lblDiscount4" runat="server"></asp:Label></td>
                        <td colspan="2"><asp:CheckBox ID="chkBPGroup4" runat="server" Text="Business Partners Property 4" AutoPostBack="true" OnCheckedChanged="chkBPGroup4_CheckedChanged" /></td>
                    </tr>
                    <tr>
                        <td></td>
                        <td></td>
                        <td colspan="2"><asp:CheckBox ID="chkBPGroup5" runat="server" Text="Business Partners Property 5" AutoPostBack="true" OnCheckedChanged="chkBPGroup5_CheckedChanged" /><br />
                            <asp:CheckBox ID="chkBPGroup6" runat="server" Text="Business Partners Property 6" AutoPostBack="true" OnCheckedChanged="chkBPGroup6_CheckedChanged" /><br />
                            <asp:CheckBox ID="chkBPGroup7" runat="server" Text="Business Partners Property 7" AutoPostBack="true" OnCheckedChanged="chkBPGroup7_CheckedChanged" /><br />
                            <asp:CheckBox ID="chkBPGroup8" runat="server" Text="Business Partners Property 8" AutoPostBack="true" OnCheckedChanged="chkBPGroup8_CheckedChanged" /></td>
                    </tr>
                </table>
                <p>
                    <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
                    <asp:Button ID="btnEdit" runat="server" Text="Edit" />
                    <asp:Button ID="btnDelete" runat="server" Text="Delete" />
                    <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnDelete" ConfirmText="Delete this customer?" />
                    <asp:Button ID="btnSave" runat="server" Text="Save" />
                    <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
                    <asp:Button ID="btnRecon" runat="server" Text="Reconciliation" />
                </p>
            </td>
            <td id="tdUDF" runat="server" style="vertical-align: top">
                <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
            </td>
        </tr>
    </table>

    <%-- message pop-up --%>
    <asp:Button ID="btnMessagePopupTargetButton" runat="server" style="display: none" />
    <ajaxToolkit:ModalPopupExtender ID="mpeMessagePopup" runat="server" TargetControlID="btnMessagePopupTargetButton"
        PopupControlID="pnlMessageBox" OkControlID="btnOk" DropShadow="true" />
    <asp:Panel ID="pnlMessageBox" runat="server" CssClass="modal-content">
        <h5><asp:Label ID="lblMessagePopupHeading" runat="server"></asp:Label>
            <asp:LinkButton ID="LinkButton1" runat="server" CssClass="float-right noloader" OnClientClick="ajt.hide(this.parentNode.parentNode.id); return false;">&times;</asp:LinkButton></h5>
        <asp:Literal ID="ltrMessagePopupImage" runat="server"></asp:Literal>
        <asp:Label ID="lblMessagePopupText" runat="server"></asp:Label>
        <p><asp:LinkButton ID="btnOk" runat="server" Text="OK" CssClass="noloader"></asp:LinkButton>
            <asp:LinkButton ID="btnOk2" runat="server" Text="OK" CssClass="noloader" Visible="false"></asp:LinkButton></p>
    </asp:Panel>

    <%-- yes/no pop-up --%>
    <ajaxToolkit:ModalPopupExtender ID="mpe" runat="server" TargetControlID="btnMessagePopupTargetButton" PopupControlID="pnlPopup" CancelControlID="btnNo" />
    <asp:Panel ID="pnlPopup" runat="server" CssClass="modal-content">
        <p>Are you sure?</p>
        <asp:Button ID="btnYes" runat="server" Text="Yes" />
        <asp:Button ID="btnNo" runat="server" Text="No" />
    </asp:Panel>

    <%-- business partner search (properties and consolidating BP) --%>
    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Business Partner</h5>
            <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server">
                <ContentTemplate>
                    <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
                    <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
                    <input type="button" value="Close" onclick="HideSearchCustomer();" />
                    <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid"
                        OnSelectedIndexChanged="OnSelectedCustomerIndexChanged">
                        <Columns>
                            <asp:BoundField DataField="customerName" HeaderText="Name" />
                            <asp:BoundField DataField="code" HeaderText="Code" />
                            <asp:CommandField ShowSelectButton="true" />
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
                <Triggers>
                    <asp:PostBackTrigger ControlID="gvCustomerList" />
                </Triggers>
            </asp:UpdatePanel>
        </div>
    </div>

    <%-- GL account search --%>
    <div id="divSearchGLAccount" class="modal">
        <div class="modal-content">
            <h5>Search GL Account</h5>
            <asp:UpdatePanel ID="UpdatePanelGL" runat="server">
                <ContentTemplate>
                    <asp:TextBox ID="txtsearchGL" runat="server"></asp:TextBox>
                    <asp:Button ID="btnsearchGL" runat="server" Text="Search" />
                    <input type="button" value="Close" onclick="HidePaymentChequePop();" />
                    <asp:GridView ID="gvlistGL" runat="server" AutoGenerateColumns="false" CssClass="grid"
                        OnSelectedIndexChanged="gvlistGL_SelectedIndexChanged">
                        <Columns>
                            <asp:BoundField DataField="code" HeaderText="Account No." />
                            <asp:BoundField DataField="customerName" HeaderText="Account Name" />
                            <asp:TemplateField>
                                <ItemTemplate>
                                    <asp:LinkButton ID="lnkSelectGL" runat="server" CommandName="Select" Text="Select"
                                        OnClientClick='<%# "ctl(\"txtGLCash\").value=\"" + Eval("code") + "\"; HidePaymentChequePop();" %>'></asp:LinkButton>
                                </ItemTemplate>
                            </asp:TemplateField>
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
                <Triggers>
                    <asp:PostBackTrigger ControlID="gvlistGL" />
                </Triggers>
            </asp:UpdatePanel>
        </div>
    </div>
</asp:Content>
