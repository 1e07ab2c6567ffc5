''' <summary>
''' The launcher's main window: the account picker, the accounts dialog and the game's start with
''' auto-login.
''' </summary>
Public Class frmMain
    Inherits Form

    Private picker As New GoldPicker()
    Private chosen As SavedAccount

    Private ReadOnly cBack As Color = Color.FromArgb(24, 18, 12)
    Private ReadOnly cText As Color = Color.FromArgb(233, 223, 200)

    Public Sub New()
        Text = "L2 Solvetix"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(300, 104)
        BackColor = cBack
        ForeColor = cText
        Font = New Font("Segoe UI", 9.0F)

        picker.SetBounds(14, 14, 272, 30)
        Choose(Nothing)
        AddHandler picker.Click, AddressOf FillMenu
        Controls.Add(picker)

        Dim l_play As New Button()
        l_play.Text = "Грати"
        l_play.SetBounds(14, 58, 272, 32)
        l_play.FlatStyle = FlatStyle.Flat
        l_play.FlatAppearance.BorderColor = Color.FromArgb(142, 100, 39)
        l_play.BackColor = Color.FromArgb(58, 42, 22)
        l_play.ForeColor = cText
        l_play.Cursor = Cursors.Hand
        AddHandler l_play.Click, AddressOf Play
        Controls.Add(l_play)
    End Sub

    ''' <summary>
    ''' GoldPicker runs this before it sizes and shows its menu: one item per saved account, a
    ''' separator and the manage item.
    ''' </summary>
    Private Sub FillMenu(ByVal sender As Object, ByVal e As EventArgs)
        picker.Menu.Items.Clear()
        For Each l_acc In AccountStore.LoadAccounts()
            picker.Menu.Items.Add(New ToolStripMenuItem(l_acc.ToString(), Nothing, Sub() Choose(l_acc)))
        Next
        picker.Menu.Items.Add(New ToolStripSeparator())
        picker.Menu.Items.Add(New ToolStripMenuItem("Керувати акаунтами…", Nothing, AddressOf Manage) With {.Tag = "manage"})
    End Sub

    Private Sub Choose(ByVal acc As SavedAccount)
        chosen = acc
        picker.Text = If(acc Is Nothing, "Оберіть акаунт", acc.ToString())
    End Sub

    ''' <summary>
    ''' After the dialog closes, the chosen account is looked up again by login, so an edit is used
    ''' and a deleted one goes back to the placeholder.
    ''' </summary>
    Private Sub Manage(ByVal sender As Object, ByVal e As EventArgs)
        Using l_dlg As New frmAccounts()
            l_dlg.ShowDialog(Me)
        End Using
        If chosen Is Nothing Then Return
        Dim l_login = chosen.Login
        Choose(AccountStore.LoadAccounts().Find(Function(a) String.Equals(a.Login, l_login, StringComparison.OrdinalIgnoreCase)))
    End Sub

    ''' <summary>
    ''' Starts system\l2.exe in the client folder. With an account chosen, AutoLogin runs on a
    ''' background thread, since it blocks for minutes, and its message is shown on the UI thread.
    ''' </summary>
    Private Sub Play(ByVal sender As Object, ByVal e As EventArgs)
        Dim l_exe = IO.Path.Combine(Guard.ClientDir, "system", "l2.exe")
        Dim l_proc As Process
        Try
            l_proc = Process.Start(New ProcessStartInfo(l_exe) With {.UseShellExecute = False, .WorkingDirectory = IO.Path.GetDirectoryName(l_exe)})
        Catch l_ex As Exception
            MessageBox.Show("Не вдалося запустити гру: " & l_ex.Message, "L2 Solvetix", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Guard.Track(l_proc)
        If chosen Is Nothing Then Return

        Dim l_acc = chosen
        Dim l_delay = AccountStore.AutoLoginDelay
        Dim l_t As New Threading.Thread(
            Sub()
                Dim l_msg = AutoLogin.Run(l_proc, l_acc, l_delay)
                If l_msg <> "" Then BeginInvoke(Sub() MessageBox.Show(Me, l_msg, "L2 Solvetix", MessageBoxButtons.OK, MessageBoxIcon.Exclamation))
            End Sub)
        l_t.IsBackground = True
        l_t.Start()
    End Sub
End Class
