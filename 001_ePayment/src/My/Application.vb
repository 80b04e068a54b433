Namespace My
    ' The program starts with Form1, which shows frmAutoClick.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.e_Payment.Form1
        End Sub
    End Class
End Namespace
