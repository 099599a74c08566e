<%@ Page Title="Contract Template" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ContractTemplateForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
    </style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="form">
        <tr><td>Name</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td>
            <td><asp:CheckBox ID="chkExpired" runat="server" Text="Expired" /></td><td></td></tr>
        <tr><td>Contract Type</td><td><asp:DropDownList ID="cboContractType" runat="server">
                <asp:ListItem Value="C" Text="Customer"></asp:ListItem>
                <asp:ListItem Value="I" Text="Item Group"></asp:ListItem>
                <asp:ListItem Value="S" Text="Serial Number"></asp:ListItem>
            </asp:DropDownList></td>
            <td>Duration (months)</td><td><asp:TextBox ID="txtDuration" runat="server"></asp:TextBox></td></tr>
        <tr><td>Response Time</td><td><asp:DropDownList ID="cboResponseTime" runat="server">
                <asp:ListItem Value="H" Text="Hours"></asp:ListItem>
                <asp:ListItem Value="D" Text="Days"></asp:ListItem>
            </asp:DropDownList></td>
            <td><asp:CheckBox ID="chkRenewal" runat="server" Text="Renewal" /></td><td></td></tr>
        <tr><td>Resolution Time</td><td><asp:DropDownList ID="cboResolutionTime" runat="server">
                <asp:ListItem Value="H" Text="Hours"></asp:ListItem>
                <asp:ListItem Value="D" Text="Days"></asp:ListItem>
            </asp:DropDownList></td>
            <td>Reminder</td><td><asp:TextBox ID="txtReminder" runat="server"></asp:TextBox>
                <asp:DropDownList ID="cboReminder" runat="server">
                <asp:ListItem Value="D" Text="Days"></asp:ListItem>
                <asp:ListItem Value="W" Text="Weeks"></asp:ListItem>
                <asp:ListItem Value="M" Text="Months"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Description</td><td colspan="3"><asp:TextBox ID="txtDescription" runat="server" Columns="60"></asp:TextBox></td></tr>
    </table>
    <h4>Coverage</h4>
    <table class="form">
        <tr><th>Day</th><th>Start</th><th>End</th></tr>
        <tr><td><asp:CheckBox ID="chkMonday" runat="server" Text="Monday" AutoPostBack="true" /></td><td><asp:TextBox ID="txtMondayStart" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td><td><asp:TextBox ID="txtMondayEnd" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkTuesday" runat="server" Text="Tuesday" AutoPostBack="true" /></td><td><asp:TextBox ID="txtTuesdayStart" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td><td><asp:TextBox ID="txtTuesdayEnd" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkWednesday" runat="server" Text="Wednesday" AutoPostBack="true" /></td><td><asp:TextBox ID="txtWednesdayStart" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td><td><asp:TextBox ID="txtWednesdayend" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkThursday" runat="server" Text="Thursday" AutoPostBack="true" /></td><td><asp:TextBox ID="txtThursdayStart" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td><td><asp:TextBox ID="txtThursdayEnd" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkFriday" runat="server" Text="Friday" AutoPostBack="true" /></td><td><asp:TextBox ID="txtFridayStart" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td><td><asp:TextBox ID="txtFridayEnd" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkSaturday" runat="server" Text="Saturday" AutoPostBack="true" /></td><td><asp:TextBox ID="txtSaturdayStart" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td><td><asp:TextBox ID="txtSaturdayEnd" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkSunday" runat="server" Text="Sunday" AutoPostBack="true" /></td><td><asp:TextBox ID="txtSundayStart" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td><td><asp:TextBox ID="txtSundayEnd" runat="server" placeholder="HH:mm" Enabled="false"></asp:TextBox></td></tr>
        <tr><td colspan="3"><asp:CheckBox ID="chkHoliday" runat="server" Text="Include Holidays" />
            <asp:CheckBox ID="chkParts" runat="server" Text="Parts" />
            <asp:CheckBox ID="chkLabor" runat="server" Text="Labor" />
            <asp:CheckBox ID="chkTravel" runat="server" Text="Travel" /></td></tr>
    </table>
    <h4>Remarks</h4>
    <asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="60"></asp:TextBox>
    <p>
        <asp:Button ID="btnAdd" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Back" />
    </p>
</asp:Content>
