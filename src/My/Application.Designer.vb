Namespace My

    Partial Friend Class MyApplication

        ' Form1 is the one window of the program
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SQLStartStop.Form1
        End Sub

    End Class

End Namespace
