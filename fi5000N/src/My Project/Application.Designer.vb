Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.fi_5000N.FormDummy
        End Sub

    End Class

End Namespace
