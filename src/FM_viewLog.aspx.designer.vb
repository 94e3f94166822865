Partial Public Class FM_viewLog
    
    '''<summary>
    '''frmSearch control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents frmSearch As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''hFileName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hFileName As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hPhraseInFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hPhraseInFile As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''lblNoFiles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNoFiles As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''dvHelpFloat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dvHelpFloat As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''hPlaceToSearch control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hPlaceToSearch As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
