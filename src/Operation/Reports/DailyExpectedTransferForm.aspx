<%@ Page Title="Daily Expected Transfer" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.DailyExpectedTransferForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div class="criteria">
        From <asp:TextBox ID="txtStartDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="txtStartDate_CalendarExtender" runat="server" TargetControlID="txtStartDate" Format="MM/dd/yyyy" />
        To <asp:TextBox ID="txtEndDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="txtEndDate_CalendarExtender" runat="server" TargetControlID="txtEndDate" Format="MM/dd/yyyy" />
        Branch <asp:DropDownList ID="cboBranch" runat="server"></asp:DropDownList>
        <asp:Button ID="btnRefresh" runat="server" Text="Refresh" />
        <asp:Button ID="btnPrintPreview" runat="server" Text="Print" OnClientClick="window.print(); return false;" />
    </div>
    <asp:Table ID="tblReport" runat="server" CssClass="grid"></asp:Table>
</asp:Content>
