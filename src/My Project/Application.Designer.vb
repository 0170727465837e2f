Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' Form1 is the main window; the application ends when it closes.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.GestionFichier.Form1
        End Sub
    End Class
End Namespace
