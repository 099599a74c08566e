<%@ Page Title="Deposit Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.DepositForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div>Status: <asp:Label ID="lblStatus" runat="server"></asp:Label></div>
    <table>
        <tr>
            <td>Bank</td><td><asp:DropDownList ID="cboBank" runat="server"></asp:DropDownList></td>
            <td>Document No.</td><td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Branch</td><td><asp:TextBox ID="txtBranch" runat="server"></asp:TextBox></td>
            <td>Posting Date</td><td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Account No.</td><td><asp:TextBox ID="txtAccountNo" runat="server"></asp:TextBox></td>
            <td>Deposit Date</td><td><asp:TextBox ID="txtDocumentDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtDocumentDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>G/L Account</td><td><asp:TextBox ID="txtGLAccount" runat="server"></asp:TextBox>
                <a href="#" class="noloader" onclick="OpenSearchGL('banks', 'txtGLAccount'); return false;">Search</a></td>
            <td>Bank Reference</td><td><asp:TextBox ID="txtBankReferrence" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Payer</td><td><asp:TextBox ID="txtPayer" runat="server"></asp:TextBox></td>
            <td></td><td></td>
        </tr>
    </table>

    <div id="divFilter" runat="server">
        From <asp:TextBox ID="txtFrom" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtFrom" Format="MM/dd/yyyy" />
        To <asp:TextBox ID="txtTo" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender4" runat="server" TargetControlID="txtTo" Format="MM/dd/yyyy" />
        Customer <asp:DropDownList ID="cboCustomer" runat="server"></asp:DropDownList>
        <asp:Button ID="btnFilter" runat="server" Text="Filter" />
    </div>

    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No cheques to deposit.">
        <Columns>
            <asp:TemplateField HeaderText="">
                <ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="dtCheck" HeaderText="Cheque Date" />
            <asp:BoundField DataField="customer" HeaderText="Customer" ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="bankname" HeaderText="Bank" ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="branch" HeaderText="Branch" ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="accountNo" HeaderText="Account No." ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="chequeNo" HeaderText="Cheque No." ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="payamnt" HeaderText="Amount" />
        </Columns>
    </asp:GridView>
    <p>
        <asp:Button ID="btnApply" runat="server" Text="Apply" />
        <asp:Button ID="btnEditSelected" runat="server" Text="Edit Selection" />
    </p>
    <table>
        <tr><td>Total Amount</td><td><asp:TextBox ID="txtTotalAmount" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        <tr><td>No. of Cheques</td><td><asp:TextBox ID="txtTotalNoCheque" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        <tr><td>Cash G/L Account</td><td><asp:TextBox ID="txtCashGLAccount" runat="server"></asp:TextBox>
            <a href="#" class="noloader" onclick="OpenSearchGL('banks', 'txtCashGLAccount'); return false;">Search</a></td></tr>
        <tr><td>Cash Amount</td><td><asp:TextBox ID="txtCashAmount" runat="server"></asp:TextBox></td></tr>
        <tr><td>Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="2"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>
</asp:Content>
