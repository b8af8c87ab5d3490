' Stand-in for ComponentArt.Web.UI.Calendar, a commercial calendar control that no package
' registry serves. The pages only declare it beside their date boxes, so it is a plain control.
Public Class Calendar
    Inherits System.Web.UI.WebControls.WebControl
End Class
