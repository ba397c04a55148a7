Namespace My

    'Arranque: Form1 es el formulario principal
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SolvoVia.Form1
        End Sub

    End Class

End Namespace
