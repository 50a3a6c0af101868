Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Canoe123Term.frmTerminal
        End Sub

    End Class

End Namespace
