' Stand-in for the commercial ComponentArt.Web.UI date-picker control, which cannot be had here.
' The pages' designer files declare Calendar fields; no code calls a member, and the markup places none.
Namespace ComponentArt.Web.UI
    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
