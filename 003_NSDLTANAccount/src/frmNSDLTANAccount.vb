''' <summary>
''' The form whose controls ClsTAN's calls take; FindControl searches it by control name.
''' </summary>
Public Class frmNSDLTANAccount
    Inherits System.Windows.Forms.Form
End Class
