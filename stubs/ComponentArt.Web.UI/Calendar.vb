' Stand-in for the third-party ComponentArt.Web.UI.Calendar control, which no registry serves.
' It renders nothing; the page only declares it (UCEDate) beside the cut-off date text box.
Namespace ComponentArt.Web.UI
    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
