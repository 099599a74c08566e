<%@ Page Title="Journal Entry List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.JournalEntryListForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Journal entry no."></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
    </asp:Panel>
    <asp:Panel ID="ActionPanel" runat="server" style="margin-top: 6px"></asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="20" CssClass="grid"
        OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No journal entries.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transNo" HeaderText="Journal Entry No." SortExpression="transNo" />
            <asp:BoundField DataField="Origin" HeaderText="Origin" SortExpression="Origin" />
            <asp:BoundField DataField="postingDate" HeaderText="Posting Date" SortExpression="postingDate" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundField DataField="dueDate" HeaderText="Due Date" SortExpression="dueDate" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundField DataField="docdate" HeaderText="Document Date" SortExpression="docdate" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundField DataField="ref1" HeaderText="Ref. 1" SortExpression="ref1" />
            <asp:BoundField DataField="ref2" HeaderText="Ref. 2" SortExpression="ref2" />
            <asp:BoundField DataField="ref3" HeaderText="Ref. 3" SortExpression="ref3" />
            <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" />
        </Columns>
    </asp:GridView>
</asp:Content>
