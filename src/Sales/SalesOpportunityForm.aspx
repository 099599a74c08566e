<%@ Page Title="Sales Opportunity" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.SalesOpportunityForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .doc .lbl { color: #555; white-space: nowrap; }
    </style>
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowEditPop() { ShowPopup('divEditPop'); }
        function HideEditPop() { HidePopup('divEditPop'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc">
        <tr>
            <td class="lbl">Customer</td>
            <td><asp:TextBox ID="txtBpCode" runat="server"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td>
            <td class="lbl">Opportunity No.</td>
            <td><asp:TextBox ID="txtOpportunityNo" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td class="lbl">Name</td>
            <td><asp:TextBox ID="txtBPName" runat="server" Width="250px"></asp:TextBox></td>
            <td class="lbl">Status</td>
            <td><asp:TextBox ID="txtStatus" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td class="lbl">Opportunity Name</td>
            <td><asp:TextBox ID="txtOppotunityName" runat="server" Width="250px"></asp:TextBox></td>
            <td class="lbl">Start Date</td>
            <td><asp:TextBox ID="txtStartDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender" runat="server" TargetControlID="txtStartDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td class="lbl">Contact Person</td>
            <td><asp:DropDownList ID="cboContactPerson" runat="server"></asp:DropDownList></td>
            <td class="lbl">Closing Date</td>
            <td><asp:TextBox ID="txtClosingDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtClosingDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td class="lbl">Total Amount Invoiced</td>
            <td><asp:TextBox ID="txtTotalAmountInvoiced" runat="server"></asp:TextBox></td>
            <td class="lbl">Territory</td>
            <td><asp:TextBox ID="txtTerritory" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td class="lbl">Sales Employee</td>
            <td><asp:DropDownList ID="cboSalesEmployee" runat="server"></asp:DropDownList></td>
            <td class="lbl">Owner</td>
            <td><asp:DropDownList ID="cboOwner" runat="server"></asp:DropDownList></td>
        </tr>
        <tr>
            <td class="lbl">Open Activities</td>
            <td><asp:TextBox ID="txtOpenActivities" runat="server"></asp:TextBox></td>
            <td class="lbl">Closing %</td>
            <td><asp:TextBox ID="txtClosing" runat="server" ReadOnly="true"></asp:TextBox></td>
        </tr>
        <tr>
            <td class="lbl">Status</td>
            <td colspan="3"><asp:RadioButton ID="RadioOpen" runat="server" GroupName="stat" Text="Open" />
                <asp:RadioButton ID="RadioWon" runat="server" GroupName="stat" Text="Won" />
                <asp:RadioButton ID="RadioLost" runat="server" GroupName="stat" Text="Lost" /></td>
        </tr>
        <tr>
            <td class="lbl">Predicted Closing In</td>
            <td><asp:TextBox ID="txtProdictedClosing" runat="server" Width="60px"></asp:TextBox>
                <asp:DropDownList ID="cboProdictedClosing" runat="server">
                    <asp:ListItem Value="Months" Text="Months"></asp:ListItem>
                    <asp:ListItem Value="Weeks" Text="Weeks"></asp:ListItem>
                    <asp:ListItem Value="Days" Text="Days"></asp:ListItem>
                </asp:DropDownList></td>
            <td class="lbl">Predicted Closing Date</td>
            <td><asp:TextBox ID="txtPredictedClosingDate" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td class="lbl">Potential Amount</td>
            <td><asp:TextBox ID="txtPotentialAmount" runat="server"></asp:TextBox></td>
            <td class="lbl">Weighted Amount</td>
            <td><asp:TextBox ID="txtWeightedAmount" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td class="lbl">Gross Profit %</td>
            <td><asp:TextBox ID="txtGrossProfit" runat="server"></asp:TextBox></td>
            <td class="lbl">Gross Profit Total</td>
            <td><asp:TextBox ID="txtGrossProfitTotal" runat="server"></asp:TextBox></td>
        </tr>
    </table>

    <h4>Stages</h4>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No stages.">
        <Columns>
            <asp:BoundField DataField="Line" HeaderText="Line" />
            <asp:BoundField DataField="sempnm" HeaderText="Sales Employee" />
            <asp:BoundField DataField="OpenDate" HeaderText="Start Date" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundField DataField="CloseDate" HeaderText="Closing Date" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundField DataField="Descript" HeaderText="Stage" />
            <asp:BoundField DataField="ClosePrcnt" HeaderText="Closing %" />
            <asp:BoundField DataField="MaxSumLoc" HeaderText="Potential Amount" />
            <asp:BoundField DataField="MaxSumSys" HeaderText="Weighted Amount" />
        </Columns>
    </asp:GridView>
    <p><asp:Button ID="btnAddStage" runat="server" Text="Add Stage" OnClientClick="ShowEditPop(); return false;" /></p>

    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" />
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </p>

    <div id="divSearchCustomer" class="modal"><div class="modal-content">
        <h5>Search Customer</h5>
        <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvCustomerList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <div id="divSearchItem" class="modal"><div class="modal-content">
        <h5>Search Item</h5>
        <asp:UpdatePanel ID="UpdatePanelItem" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="itmcode" HeaderText="Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Name" />
                </Columns>
            </asp:GridView>
        </ContentTemplate></asp:UpdatePanel>
    </div></div>

    <div id="divEditPop" class="modal"><div class="modal-content">
        <h5>Stage</h5>
        <asp:Label ID="lblNote" runat="server" ForeColor="#d32f2f"></asp:Label>
        <table class="doc">
            <tr><td class="lbl">Start Date</td><td><asp:TextBox ID="txtStageStart" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="Calendarextender5" runat="server" TargetControlID="txtStageStart" Format="MM/dd/yyyy" /></td></tr>
            <tr><td class="lbl">Closing Date</td><td><asp:TextBox ID="txtStageClosing" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="Calendarextender3" runat="server" TargetControlID="txtStageClosing" Format="MM/dd/yyyy" /></td></tr>
            <tr><td class="lbl">Sales Employee</td><td><asp:DropDownList ID="cboStageSalesEmployee" runat="server"></asp:DropDownList></td></tr>
            <tr><td class="lbl">Stage</td><td><asp:DropDownList ID="cboStageStage" runat="server"></asp:DropDownList></td></tr>
            <tr><td class="lbl">Closing %</td><td><asp:TextBox ID="txtStageClosingPercentage" runat="server"></asp:TextBox></td></tr>
            <tr><td class="lbl">Potential Amount</td><td><asp:TextBox ID="txtStagePotentialAmount" runat="server"></asp:TextBox></td></tr>
            <tr><td class="lbl">Weighted Amount</td><td><asp:TextBox ID="txtStageWeightedAmount" runat="server"></asp:TextBox></td></tr>
        </table>
        <p><asp:Button ID="btnSaveEdit" runat="server" Text="Save Stage" />
            <input type="button" value="Cancel" onclick="HideEditPop();" /></p>
    </div></div>
</asp:Content>
