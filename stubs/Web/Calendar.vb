' Stand-in for the third-party ComponentArt.Web.UI Calendar control, which is not to be had here.
' The pages only declare it; it renders nothing.
Namespace ComponentArt.Web.UI

    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class

End Namespace
