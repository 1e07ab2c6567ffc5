Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' Each start of the application opens frmMain as its main window.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            MainForm = New frmMain()
        End Sub
    End Class
End Namespace
