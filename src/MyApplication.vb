Namespace My
    ''' <summary>
    ''' Starts the program with Form1 as its main form.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = My.Forms.Form1
        End Sub
    End Class
End Namespace
