Namespace My

    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Textlink.net.TL_Mainform
        End Sub
    End Class
End Namespace
