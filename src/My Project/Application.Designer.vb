Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.WWRadar.WebBrowser
        End Sub

    End Class

End Namespace
