<%@ Page Title="Cheque for Deposit Report" MasterPageFile="~/Site.Master" AutoEventWireup="false" EnableEventValidation="false" Inherits="BeldeTix.ChequeDueListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div class="criteria">
        Branch <asp:DropDownList ID="cboBranch" runat="server"></asp:DropDownList>
        Due by <asp:TextBox ID="txtDueDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="txtDueDate_CalendarExtender" runat="server" TargetControlID="txtDueDate" Format="MM/dd/yyyy" />
        <asp:Button ID="btnRefresh" runat="server" Text="Refresh" />
        <asp:Button ID="btnPrintPreview" runat="server" Text="Print" OnClientClick="window.print(); return false;" />
        <asp:Button ID="btnExport" runat="server" Text="Export to Excel" OnClick="ExportToExcel" CssClass="noloader" />
    </div>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:BoundField DataField="isbank" HeaderText="Bank" />
            <asp:BoundField DataField="dtCheck" HeaderText="Check Date" />
            <asp:BoundField DataField="transCode" HeaderText="Check No" />
            <asp:BoundField DataField="checkBranch" HeaderText="Check Branch" />
            <asp:BoundField DataField="payamnt" HeaderText="Amount" />
        </Columns>
    </asp:GridView>
</asp:Content>
