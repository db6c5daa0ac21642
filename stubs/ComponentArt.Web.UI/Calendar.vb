' Stand-in for the third-party ComponentArt.Web.UI Calendar control, which is not available here.
' The designer files declare UCBDate/UCEDate/UCSDate fields of this type and the markup places the
' control beside its date text box; no code calls a member of it. It renders as an empty span, so
' the date is typed into the text box.

''' <summary>Stand-in date picker: a plain server control with no members of its own.</summary>
Public Class Calendar
    Inherits WebControl
End Class
