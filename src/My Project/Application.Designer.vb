Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SP30.formSP30
        End Sub
    End Class
End Namespace
