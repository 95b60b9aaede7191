Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Data_Tracking_App.dts2
        End Sub
    End Class
End Namespace
