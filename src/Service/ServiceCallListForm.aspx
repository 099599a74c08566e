<%@ Page Title="Service Call List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ServiceCallListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <p>
        From <asp:TextBox ID="txtDateFrom" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtDateFrom" Format="MM/dd/yyyy" />
        To <asp:TextBox ID="txtDateTo" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDateTo" Format="MM/dd/yyyy" />
        <asp:CheckBox ID="chkIncClosed" runat="server" Text="Include closed" />
        <asp:Button ID="btnFilter" runat="server" Text="Filter" />
        <asp:Button ID="btnClearFilter" runat="server" Text="Clear Filter" />
    </p>
    <p>
        <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:BoundField DataField="callID" HeaderText="Call ID" />
            <asp:BoundField DataField="customerName" HeaderText="Customer" />
            <asp:BoundField DataField="serviceLocation" HeaderText="Service Location" />
            <asp:BoundField DataField="assignedTo" HeaderText="Assigned To" />
            <asp:BoundField DataField="serviceSubject" HeaderText="Subject" />
            <asp:BoundField DataField="datetimeAssigned" HeaderText="Date Assigned" />
            <asp:BoundField DataField="joborderNo" HeaderText="Job Order No." />
            <asp:BoundField DataField="status" HeaderText="Status" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNewBranch" runat="server" Text="New" />
</asp:Content>
