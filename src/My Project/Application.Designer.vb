Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.RMS_WINMOR.Main
        End Sub

    End Class

End Namespace
