Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The program starts with Form1 and ends when it closes.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.携帯電話指導用ブラウザ.Form1
        End Sub
    End Class
End Namespace
