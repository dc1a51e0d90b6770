Partial Public Class visWebPayment3DSecureWait

    '''<summary>
    '''frmWebPayment3DSecureWait control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents frmWebPayment3DSecureWait As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''MD control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MD As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''PaRes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PaRes As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DR control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DR As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''plhRequestFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plhRequestFields As Global.System.Web.UI.WebControls.PlaceHolder
End Class
