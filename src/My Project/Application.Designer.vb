Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.melreLia.webAppContainer
        End Sub
    End Class
End Namespace
