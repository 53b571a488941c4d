Namespace My
    ''' <summary>
    ''' The start: the application framework opens Form1's default instance as the main window, so
    ''' the other forms reach it as Form1.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.THERMOHYGROLOGGER_VB.Form1
        End Sub
    End Class
End Namespace
