<%@ Page Title="For Procurement" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ForProcurementForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="grid">
        <tr>
            <td>Date From</td>
            <td><asp:TextBox ID="txtFromDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtFromDate" Format="MM/dd/yyyy" /></td>
            <td>Date To</td>
            <td><asp:TextBox ID="txtToDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtToDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Main Group</td>
            <td><asp:DropDownList ID="cboMainGroup" runat="server"></asp:DropDownList></td>
            <td>Item Group</td>
            <td><asp:DropDownList ID="cboItemGroup" runat="server"></asp:DropDownList></td>
        </tr>
        <tr>
            <td>Show</td>
            <td><asp:DropDownList ID="cboProcurement" runat="server">
                    <asp:ListItem Value="For Procurement" Text="For Procurement"></asp:ListItem>
                    <asp:ListItem Value="All" Text="All"></asp:ListItem>
                </asp:DropDownList></td>
            <td colspan="2">
                <asp:Button ID="btnsearchPopulate" runat="server" Text="Search" OnClick="btnsearchPopulate_Click" />
                <asp:Button ID="ClearAll" runat="server" Text="Clear" OnClick="ClearAll_Click" />
                <asp:Button ID="btnPrint" runat="server" Text="Print" OnClick="btnPrint_Click" />
            </td>
        </tr>
    </table>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="50"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No item.">
        <Columns>
            <asp:BoundField DataField="dtAdded" HeaderText="Forecast Date" />
            <asp:BoundField DataField="name" HeaderText="Main Group" />
            <asp:BoundField DataField="shortname" HeaderText="Item Group" />
            <asp:BoundField DataField="itmcode" HeaderText="Item Code" />
            <asp:BoundField DataField="itmnme" HeaderText="Description" />
            <asp:BoundField DataField="purchasinguom" HeaderText="UoM" />
            <asp:BoundField DataField="forecast" HeaderText="Forecast" />
            <asp:BoundField DataField="leadtime" HeaderText="Lead Time" />
            <asp:BoundField DataField="orderinterval" HeaderText="Order Interval" />
            <asp:BoundField DataField="reorderpoint" HeaderText="Reorder Point" />
            <asp:BoundField DataField="periodicrequirement" HeaderText="Periodic Requirement" />
            <asp:BoundField DataField="actualinventory" HeaderText="On Hand" />
            <asp:BoundField DataField="openpurchaseorder" HeaderText="On Order" />
            <asp:BoundField DataField="forprocurement" HeaderText="For Procurement" />
        </Columns>
    </asp:GridView>
</asp:Content>
