Namespace My

    Partial Friend Class MyApplication

        '-- Makes MainForm the form the application starts with and runs until it closes.
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.AnmEditor.MainForm
        End Sub

    End Class

End Namespace
