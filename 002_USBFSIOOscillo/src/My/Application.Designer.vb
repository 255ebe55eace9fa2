Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.USB_FSIO_Oscillo.Form1
        End Sub

    End Class

End Namespace
