Namespace My
    ' The application framework of MyType WindowsForms starts the program with MainForm.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Teldalor.MainForm
        End Sub
    End Class
End Namespace
