Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The application opens TB_SetupTools.TB_SetupTools as its main form at startup.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TB_SetupTools.TB_SetupTools
        End Sub

    End Class

End Namespace
