Namespace My
    ' The program starts with frmePayment, whose Load reads the command line.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ePayment.frmePayment
        End Sub
    End Class
End Namespace
