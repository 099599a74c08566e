Option Strict On
Option Explicit On


Partial Public Class ChequeDueListForm

    '''<summary>
    '''cboBranch control.
    '''</summary>
    Protected WithEvents cboBranch As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txtDueDate control.
    '''</summary>
    Protected WithEvents txtDueDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtDueDate_CalendarExtender control.
    '''</summary>
    Protected WithEvents txtDueDate_CalendarExtender As Global.AjaxControlToolkit.CalendarExtender

    '''<summary>
    '''btnRefresh control.
    '''</summary>
    Protected WithEvents btnRefresh As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''gvList control.
    '''</summary>
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''btnPrintPreview control.
    '''</summary>
    Protected WithEvents btnPrintPreview As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnExport control.
    '''</summary>
    Protected WithEvents btnExport As Global.System.Web.UI.WebControls.Button
End Class
