<%@ Page Title="Cheque Cancellation Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ChequeCancellForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div>Status: <asp:Label ID="lblStatus" runat="server"></asp:Label></div>
    <table>
        <tr>
            <td>Bank</td><td><asp:TextBox ID="txtBank" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Document No.</td><td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Branch</td><td><asp:TextBox ID="txtBranch" runat="server"></asp:TextBox></td>
            <td>Posting Date</td><td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Account No.</td><td><asp:TextBox ID="txtAccountNo" runat="server"></asp:TextBox></td>
            <td>Deposit Date</td><td><asp:TextBox ID="txtDepositDate" runat="server" ReadOnly="true"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtDepositDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Cheque No.</td><td><asp:TextBox ID="txtChequeNo" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Cheque Date</td><td><asp:TextBox ID="txtChequeDate" runat="server" ReadOnly="true"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Customer</td><td><asp:TextBox ID="txtCustomer" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Amount</td><td><asp:TextBox ID="txtAmount" runat="server" ReadOnly="true"></asp:TextBox></td>
        </tr>
    </table>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No documents paid by this cheque.">
        <Columns>
            <asp:BoundField DataField="invNo" HeaderText="Document No." />
            <asp:BoundField DataField="invDate" HeaderText="Date" />
            <asp:BoundField DataField="dueDate" HeaderText="Due Date" />
            <asp:BoundField DataField="invType" HeaderText="Type" />
            <asp:BoundField DataField="invSched" HeaderText="Installment" />
            <asp:BoundField DataField="InvAmount" HeaderText="Amount" />
            <asp:BoundField DataField="amountBalance" HeaderText="Balance" />
            <asp:BoundField DataField="totalPayment" HeaderText="Paid" />
        </Columns>
    </asp:GridView>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Cancel Cheque" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>
</asp:Content>
