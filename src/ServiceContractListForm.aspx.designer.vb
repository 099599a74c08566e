Partial Public Class ServiceContractListForm

    '''<summary>
    '''txtSearch control.
    '''</summary>
    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnSearch control.
    '''</summary>
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''gvList control.
    '''</summary>
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''btnNewBranch control.
    '''</summary>
    Protected WithEvents btnNewBranch As Global.System.Web.UI.WebControls.Button

End Class
