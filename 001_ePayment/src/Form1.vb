''' <summary>
''' The browser window: 002's frmePayment, joined rather than copied, with the small frmAutoClick
''' tool window shown over it.
''' </summary>
Public Class Form1
    Inherits ePayment.frmePayment

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        frmAutoClick.Show(Me)
    End Sub
End Class
