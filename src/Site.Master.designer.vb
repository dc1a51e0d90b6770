Partial Public Class Site

    '''<summary>
    '''MetaTags control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MetaTags As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''Css control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Css As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''HeaderControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HeaderControl As Global.InternetTicketing.Controls.WebForms.HeaderControl

    '''<summary>
    '''ContentBody control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContentBody As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''FooterControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FooterControl As Global.InternetTicketing.Controls.WebForms.FooterControl

    '''<summary>
    '''Script control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Script As Global.System.Web.UI.WebControls.ContentPlaceHolder
End Class
