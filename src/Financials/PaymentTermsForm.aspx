<%@ Page Title="Payment Terms Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PaymentTermsForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%">
        <tr>
            <td id="tdMain" runat="server" style="width: 70%; vertical-align: top">
                <table>
                    <tr><td>Payment Terms Code</td><td><asp:TextBox ID="txtPaymentTermsCode" runat="server" MaxLength="30"></asp:TextBox></td></tr>
                    <tr><td>Due Date Based On</td><td>
                        <asp:DropDownList ID="cboDueDateBasedOn" runat="server">
                            <asp:ListItem Value="Document Date" Text="Document Date"></asp:ListItem>
                            <asp:ListItem Value="Posting Date" Text="Posting Date"></asp:ListItem>
                            <asp:ListItem Value="System Date" Text="System Date"></asp:ListItem>
                        </asp:DropDownList></td></tr>
                    <tr><td>Start (months)</td><td><asp:TextBox ID="txtStartMonths" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Start (days)</td><td><asp:TextBox ID="txtStartDays" runat="server"></asp:TextBox></td></tr>
                    <tr><td>No. of Installments</td><td><asp:TextBox ID="txtNoOfInstallments" runat="server" AutoPostBack="true"></asp:TextBox></td></tr>
                </table>
                <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No installments.">
                    <Columns>
                        <asp:TemplateField HeaderText=""><ItemTemplate></ItemTemplate></asp:TemplateField>
                        <asp:BoundField DataField="months" HeaderText="Month" />
                        <asp:BoundField DataField="days" HeaderText="Days" />
                        <asp:BoundField DataField="percentage" HeaderText="Percentage" DataFormatString="{0:0.00}" />
                    </Columns>
                </asp:GridView>
            </td>
            <td id="tdUDF" runat="server" style="vertical-align: top">
                <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
            </td>
        </tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnPost" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>
</asp:Content>
