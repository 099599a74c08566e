Option Strict On
Option Explicit On


Partial Public Class _default

    '''<summary>
    '''graphSoPo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents graphSoPo As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''DuePM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DuePM As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''gvlist control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gvlist As Global.System.Web.UI.WebControls.GridView
End Class
