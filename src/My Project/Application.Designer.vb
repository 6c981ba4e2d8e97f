Namespace My

    ' The compiler's My template supplies Sub Main and the rest of the application class.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.PingBox2.MyMain
        End Sub

    End Class

End Namespace
