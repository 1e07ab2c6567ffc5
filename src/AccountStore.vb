''' <summary>
''' Keeps the saved accounts and the auto-login delay in the user's settings (SaveSetting). The
''' account list is encrypted with ProtectedData for the current user and stored as Base64.
''' </summary>
Public Module AccountStore

    Private Const AppName As String = "AutoUpdater"
    Private Const Section As String = "Accounts"

    Public Property AutoLoginDelay As Integer
        Get
            Return CInt(GetSetting(AppName, Section, "AutoLoginDelay", "10"))
        End Get
        Set(ByVal value As Integer)
            SaveSetting(AppName, Section, "AutoLoginDelay", value.ToString())
        End Set
    End Property

    Private ReadOnly serializer As New Xml.Serialization.XmlSerializer(GetType(List(Of SavedAccount)))

    ''' <summary>
    ''' Returns an empty list when nothing is saved yet.
    ''' </summary>
    Public Function LoadAccounts() As List(Of SavedAccount)
        Dim l_data = GetSetting(AppName, Section, "List", "")
        If l_data = "" Then Return New List(Of SavedAccount)()

        Dim l_plain = Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(l_data), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser)
        Using l_ms As New IO.MemoryStream(l_plain)
            Return CType(serializer.Deserialize(l_ms), List(Of SavedAccount))
        End Using
    End Function

    ''' <summary>
    ''' Writes the whole list, replacing what was saved before.
    ''' </summary>
    Public Sub SaveAccounts(ByVal list As List(Of SavedAccount))
        Using l_ms As New IO.MemoryStream()
            serializer.Serialize(l_ms, list)
            Dim l_enc = Security.Cryptography.ProtectedData.Protect(l_ms.ToArray(), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser)
            SaveSetting(AppName, Section, "List", Convert.ToBase64String(l_enc))
        End Using
    End Sub

End Module
