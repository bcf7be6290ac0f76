Namespace My

    ' Starts the program: Form1 is the main window.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Ramp8.Form1
        End Sub

    End Class

End Namespace
