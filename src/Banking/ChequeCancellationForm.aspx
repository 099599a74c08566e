<%@ Page Title="Cheque Cancellation List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ChequeCancellationForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelFilter" runat="server" DefaultButton="btnFilter">
        Deposited from <asp:TextBox ID="txtFrom" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtFrom" Format="MM/dd/yyyy" />
        to <asp:TextBox ID="txtTo" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtTo" Format="MM/dd/yyyy" />
        Customer <asp:DropDownList ID="cboCustomer" runat="server"></asp:DropDownList>
        Cheque No. <asp:TextBox ID="txtChequeNo" runat="server"></asp:TextBox>
        <asp:Button ID="btnFilter" runat="server" Text="Filter" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No deposited cheques.">
        <Columns>
            <asp:BoundField DataField="depositDate" HeaderText="Deposit Date" />
            <asp:BoundField DataField="dtCheck" HeaderText="Cheque Date" />
            <asp:BoundField DataField="customer" HeaderText="Customer" ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="bankname" HeaderText="Bank" ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="branch" HeaderText="Branch" ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="accountNo" HeaderText="Account No." ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="chequeNo" HeaderText="Cheque No." ConvertEmptyStringToNull="false" />
            <asp:BoundField DataField="payamnt" HeaderText="Amount" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
</asp:Content>
