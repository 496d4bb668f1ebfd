' Stand-in for the commercial ComponentArt.Web.UI.Calendar control, which can't be had here.
' It only lets the pages that declare UCBDate and UCEDate compile and render; it has no
' behaviour of its own beyond what WebControl gives.
Namespace ComponentArt.Web.UI
    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
