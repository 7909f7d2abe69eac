Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.EvdeTor.MainForm
        End Sub

    End Class

End Namespace
