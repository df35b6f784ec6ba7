Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ElvaNo.FUpdate
        End Sub
    End Class
End Namespace
