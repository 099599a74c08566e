' Fills the page's price list and currency drop-downs from the database named in the session, each
' list starting with a placeholder entry. The currency list then preselects the default currency
' from the general settings.
Imports Newtonsoft

Partial Public Class CustomerForm
    Inherits System.Web.UI.Page

    Sub PopulatePriceList()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        sSQL = "select id, listname from pricelist where isactive=1 Order by listname "
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        cboPriceList.Items.Clear()
        ' The placeholder's value is "0" here but an empty string in the currency list, so any
        ' check for no selection must test each list differently.
        cboPriceList.Items.Add(New ListItem("Select Pricelist", "0"))
        For Each rowTrans In dt.Rows

            cboPriceList.Items.Add(New ListItem(rowTrans("listname"), rowTrans("id")))
        Next
    End Sub

    Sub PopulateCurrency()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = "", defCurrency As String = ""

        ' A null setting falls back to PHP; only the first row is read, because the loop exits
        ' after one pass.
        sSQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))
        For Each rowMain In dt.Rows
            defCurrency = rowMain("currencyCode")
            Exit For
        Next

        sSQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each rowTrans In dt.Rows
            ' Each currency code is both the shown text and the value, which lets FindByValue
            ' match the default.
            cboCurrency.Items.Add(New ListItem(rowTrans("currencyCode"), rowTrans("currencyCode")))
        Next
        ' The default is selected only when it is an active currency in the list; otherwise, or
        ' when it is empty, the "Select Currency" entry stays.
        If Not IsNothing(cboCurrency.Items.FindByValue(defCurrency)) Then
            cboCurrency.SelectedValue = defCurrency
        End If
    End Sub
End Class
