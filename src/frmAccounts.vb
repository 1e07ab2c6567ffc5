' Lets the user keep a list of game accounts and the auto-login delay, laying out every control in
' code at fixed pixel positions. The accounts list is loaded from AccountStore once, in the
' constructor, and edited in memory. lst shows the same SavedAccount instances and is rebuilt by
' RefreshList after each change. Adding replaces any account with the same login and deleting asks
' first; both call Persist, which stores the delay and the whole list. Persist also runs whenever
' the form closes, so a changed delay is saved even when no account was edited.
Partial Public Class frmAccounts

    Private accounts As List(Of SavedAccount)

    Private ReadOnly cBack As Color = Color.FromArgb(24, 18, 12)
    Private ReadOnly cField As Color = Color.FromArgb(14, 10, 7)
    Private ReadOnly cGold As Color = Color.FromArgb(214, 174, 98)
    Private ReadOnly cText As Color = Color.FromArgb(233, 223, 200)

    Public Sub New()
        Text = "L2 Solvetix — мої акаунти"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(430, 420)
        BackColor = cBack
        ForeColor = cText
        Font = New Font("Segoe UI", 9.0F)

        accounts = AccountStore.LoadAccounts()

        AddLabel("Збережені акаунти", 14, 12, True)

        lst.SetBounds(14, 34, 402, 130)
        lst.BackColor = cField
        lst.ForeColor = cText
        lst.BorderStyle = BorderStyle.FixedSingle
        Controls.Add(lst)

        Dim l_del = AddButton("Видалити вибраний", 14, 170, 150)
        AddHandler l_del.Click, AddressOf DeleteSelected

        AddLabel("Додати або оновити акаунт", 14, 210, True)
        AddLabel("Опис", 14, 239, False)
        AddLabel("Логін", 14, 269, False)
        AddLabel("Пароль", 14, 299, False)

        SetupBox(txtDesc, 110, 236)
        SetupBox(txtLogin, 110, 266)
        SetupBox(txtPass, 110, 296)
        txtPass.UseSystemPasswordChar = True

        txtDesc.MaxLength = 30
        txtLogin.MaxLength = 14
        txtPass.MaxLength = 16

        Dim l_add = AddButton("Зберегти акаунт", 110, 326, 150)
        AddHandler l_add.Click, AddressOf AddAccount

        AddLabel("Затримка автовходу, сек:", 14, 368, False)
        numDelay.SetBounds(180, 365, 60, 24)
        numDelay.Minimum = 5
        numDelay.Maximum = 120
        ' NumericUpDown throws when Value is outside Minimum..Maximum, so the stored delay is
        ' clamped first: 200 becomes 120, and 0 becomes 5.
        numDelay.Value = Math.Max(5, Math.Min(120, AccountStore.AutoLoginDelay))
        numDelay.BackColor = cField
        numDelay.ForeColor = cText
        Controls.Add(numDelay)

        Dim l_ok = AddButton("Готово", 316, 364, 100)
        ' Closing through this button also passes through OnFormClosing, which saves.
        AddHandler l_ok.Click, Sub() Close()

        Dim l_note = AddLabel("Паролі зберігаються зашифрованими лише на цьому комп'ютері.", 14, 396, False)
        l_note.ForeColor = Color.FromArgb(163, 150, 121)
        l_note.Font = New Font("Segoe UI", 8.0F)

        RefreshList()
    End Sub

    Private Function AddLabel(ByVal t As String, ByVal x As Integer, ByVal y As Integer, ByVal title As Boolean) As Label
        ' Titles use bold gold text, and other labels use the normal text color. The label is
        ' returned so a caller can restyle it, as the note below does.
        Dim l_l As New Label() With {.Text = t, .AutoSize = True, .Location = New Point(x, y),
                                     .BackColor = Color.Transparent, .ForeColor = If(title, cGold, cText)}
        If title Then l_l.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        Controls.Add(l_l)
        Return l_l
    End Function
    Private Function AddButton(ByVal t As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer) As Button
        Dim l_b As New Button()
        l_b.Text = t
        l_b.SetBounds(x, y, w, 28)
        l_b.FlatStyle = FlatStyle.Flat
        l_b.FlatAppearance.BorderColor = Color.FromArgb(142, 100, 39)
        l_b.BackColor = Color.FromArgb(58, 42, 22)
        l_b.ForeColor = cText
        l_b.Cursor = Cursors.Hand
        Controls.Add(l_b)
        Return l_b
    End Function
    Private Sub SetupBox(ByVal tb As TextBox, ByVal x As Integer, ByVal y As Integer)
        tb.SetBounds(x, y, 306, 24)
        tb.BackColor = cField
        tb.ForeColor = cText
        tb.BorderStyle = BorderStyle.FixedSingle
        Controls.Add(tb)
    End Sub

    Private Sub RefreshList()
        ' The ListBox shows each SavedAccount through its ToString, in the same order as accounts.
        lst.Items.Clear()
        For Each l_acc In accounts
            lst.Items.Add(l_acc)
        Next
    End Sub

    Private Sub AddAccount(ByVal sender As Object, ByVal e As EventArgs)
        ' The login is trimmed, but the password is used as typed, so spaces in it are kept. If
        ' either is empty, the handler warns and changes nothing.
        Dim l_login = txtLogin.Text.Trim()
        Dim l_pass = txtPass.Text
        If l_login = "" OrElse l_pass = "" Then
            MessageBox.Show("Вкажіть логін і пароль від гри.", "L2 Solvetix", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        ' Any entry with the same login, compared case-insensitively, is removed before the new
        ' one is appended. Logins therefore stay unique, and an update moves the account to the
        ' end. For example, saving "Hero" over "hero" leaves only "Hero".
        accounts.RemoveAll(Function(a) String.Equals(a.Login, l_login, StringComparison.OrdinalIgnoreCase))
        accounts.Add(New SavedAccount() With {.Description = txtDesc.Text.Trim(), .Login = l_login, .Password = l_pass})
        Persist()

        txtDesc.Clear()
        txtLogin.Clear()
        txtPass.Clear()
        RefreshList()
    End Sub

    Private Sub DeleteSelected(ByVal sender As Object, ByVal e As EventArgs)
        ' TryCast gives Nothing when no item is selected, which ends the handler quietly.
        Dim l_a = TryCast(lst.SelectedItem, SavedAccount)
        If l_a Is Nothing Then Return

        If MessageBox.Show("Видалити акаунт " & l_a.Login & "?", "L2 Solvetix", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' lst holds the very instances that are in accounts, so Remove finds the selected object.
        accounts.Remove(l_a)
        Persist()
        RefreshList()
    End Sub

    Private Sub Persist()
        ' The delay is read from the spinner on every save. If saving the list fails, a message
        ' box reports it and the in-memory list stays as edited.
        AccountStore.AutoLoginDelay = Convert.ToInt32(numDelay.Value)
        Try
            AccountStore.SaveAccounts(accounts)
        Catch l_ex As Exception
            MessageBox.Show("Не вдалося зберегти акаунти: " & l_ex.Message, "L2 Solvetix", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        Persist()
        MyBase.OnFormClosing(e)
    End Sub
End Class
