<%@ Page Title="Sales Report per Item with Serial" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.SalesReportperItemWithSerialForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div class="criteria">
        Item <asp:TextBox ID="txtItem" runat="server"></asp:TextBox>
        Branch <asp:DropDownList ID="cboBranch" runat="server"></asp:DropDownList>
        From <asp:TextBox ID="txtStartDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="txtStartDate_CalendarExtender" runat="server" TargetControlID="txtStartDate" Format="MM/dd/yyyy" />
        To <asp:TextBox ID="txtEndDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="txtEndDate_CalendarExtender" runat="server" TargetControlID="txtEndDate" Format="MM/dd/yyyy" />
        <asp:Button ID="btnRefresh" runat="server" Text="Refresh" />
        <asp:Button ID="btnPrintPreview" runat="server" Text="Print" OnClientClick="window.print(); return false;" />
    </div>
    <asp:Table ID="tblSalesReport" runat="server" CssClass="grid"></asp:Table>
</asp:Content>
