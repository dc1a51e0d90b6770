Namespace Controls
    ''' <summary>
    ''' A place holder that writes its content as it is, with no markup of its own.
    ''' </summary>
    Public Class BasicHtmlPlaceHolder
        Inherits System.Web.UI.WebControls.PlaceHolder
    End Class
End Namespace
