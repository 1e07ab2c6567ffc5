Public Class SavedAccount

    Public Property Description As String = ""
    Public Property Login As String = ""
    Public Property Password As String = ""

    ''' <summary>
    ''' The accounts list shows this: the login, with the description before it when there is one.
    ''' </summary>
    Public Overrides Function ToString() As String
        If String.IsNullOrEmpty(Description) Then Return Login
        Return Description & " (" & Login & ")"
    End Function

End Class
