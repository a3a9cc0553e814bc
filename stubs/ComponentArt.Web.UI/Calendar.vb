' Stand-in for the third-party ComponentArt.Web.UI assembly, which no registry serves.
' The pages only declare this Calendar control (UCDate, UCSDate, UCEDate) and call none of
' its members, so it is a plain web control that renders nothing.
Namespace ComponentArt.Web.UI
    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
