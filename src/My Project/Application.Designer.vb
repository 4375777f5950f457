Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Loginscript.Loginscript
        End Sub

    End Class

End Namespace
