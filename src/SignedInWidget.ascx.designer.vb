Option Strict On
Option Explicit On

Partial Public Class SignedInWidget

    '''<summary>
    '''widgetTitleLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents widgetTitleLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''widgetBlurbLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents widgetBlurbLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''usernameLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents usernameLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''usernameTextBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents usernameTextBox As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''switchUserButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents switchUserButton As Global.System.Web.UI.WebControls.LinkButton
End Class
