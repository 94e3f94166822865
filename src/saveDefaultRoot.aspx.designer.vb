Option Strict On
Option Explicit On


Partial Public Class saveDefaultRoot

    '''<summary>
    '''hMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hMsg As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
