Imports AutoUpdater

' The tests share the user's settings and open forms, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class JobTests

    ''' <summary>
    ''' Clicks the one button whose caption matches exactly; Single throws when none or several
    ''' match, which fails the test.
    ''' </summary>
    Private Shared Sub Click(ByVal f As Form, ByVal text As String)
        f.Controls.OfType(Of Button)().Single(Function(b) b.Text = text).PerformClick()
    End Sub

    <Fact>
    Public Sub AccountsDialogSavesAccountsAndDelay()
        ' Starts from an empty saved list, so the account saved below is the only one.
        AccountStore.SaveAccounts(New List(Of SavedAccount)())
        Dim l_f As New frmAccounts()
        l_f.Show()
        ' The indexes rely on the text boxes being in that order on the form.
        Dim l_boxes = l_f.Controls.OfType(Of TextBox)().ToList() ' description, login, password
        l_boxes(0).Text = "Main"
        l_boxes(1).Text = "hero01"
        l_boxes(2).Text = "first pass"
        Click(l_f, "Зберегти акаунт")
        ' A description is set, so ToString gives "Main (hero01)".
        Assert.Equal("Main (hero01)", l_f.Controls.OfType(Of ListBox)().Single().Items(0).ToString())

        ' Same login in other casing: the asserts below expect this save to replace the first
        ' account, keeping the new casing and password, not to add a second.
        l_boxes(1).Text = "HERO01"
        l_boxes(2).Text = "second pass"
        Click(l_f, "Зберегти акаунт")
        l_f.Controls.OfType(Of NumericUpDown)().Single().Value = 42
        l_f.Close()

        Dim l_acc = AccountStore.LoadAccounts().Single()
        Assert.Equal("HERO01", l_acc.Login)
        Assert.Equal("second pass", l_acc.Password)
        Assert.Equal(42, AccountStore.AutoLoginDelay)
        ' Reads the raw setting back so the test can check that the Base64-decoded bytes don't
        ' hold the password as plain text.
        Dim l_stored = Convert.FromBase64String(GetSetting("AutoUpdater", "Accounts", "List"))
        Assert.DoesNotContain("second pass", Text.Encoding.UTF8.GetString(l_stored))
    End Sub

    <Fact>
    Public Sub MainWindowPickerListsAccountsAndChoosesOne()
        ' The second account has no description, so its menu text is the bare login.
        AccountStore.SaveAccounts(New List(Of SavedAccount) From {
            New SavedAccount() With {.Description = "Main", .Login = "hero01", .Password = "p1"},
            New SavedAccount() With {.Login = "alt02", .Password = "p2"}})
        Using l_f As New frmMain()
            l_f.Show()
            Dim l_picker = l_f.Controls.OfType(Of GoldPicker)().Single()
            Assert.Equal("Оберіть акаунт", l_picker.Text)
            ' Calls the protected OnClick as a real click would, so FillMenu builds the menu.
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(l_picker, {EventArgs.Empty})
            Dim l_items = l_picker.Menu.Items
            ' A separator's Text is empty, hence the "" entry.
            Assert.Equal({"Main (hero01)", "alt02", "", "Керувати акаунтами…"}, l_items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
            Assert.IsType(Of ToolStripSeparator)(l_items(2))
            Assert.Equal("manage", l_items(3).Tag)
            l_items(0).PerformClick()
            Assert.Equal("Main (hero01)", l_picker.Text)

            ' After the accounts dialog closes, the chosen account is looked up again by login.
            Dim l_closer As New Timer() With {.Interval = 300}
            ' ShowDialog blocks, but its modal loop still runs this timer, which closes the dialog
            ' so PerformClick returns.
            AddHandler l_closer.Tick, Sub() Application.OpenForms.OfType(Of frmAccounts)().FirstOrDefault()?.Close()
            l_closer.Start()
            ' The uppercase login still finds the chosen hero01, because Manage compares logins
            ' ignoring case.
            AccountStore.SaveAccounts(New List(Of SavedAccount) From {New SavedAccount() With {.Description = "Edited", .Login = "HERO01", .Password = "p1"}})
            l_items(3).PerformClick()
            Assert.Equal("Edited (HERO01)", l_picker.Text)
            ' With nothing saved, the lookup finds nothing and the placeholder returns.
            AccountStore.SaveAccounts(New List(Of SavedAccount)())
            l_items(3).PerformClick()
            Assert.Equal("Оберіть акаунт", l_picker.Text)
            l_closer.Dispose()
            l_picker.Menu.Close()
        End Using
    End Sub

    <Fact>
    Public Sub AutoLoginGivesUpOnAGameThatExitedWithNoSuccessor()
        ' This process exits at once, so Run gets a game that is already gone.
        Dim l_p = Process.Start(New ProcessStartInfo("true") With {.UseShellExecute = False})
        l_p.WaitForExit()
        Dim l_sw = Stopwatch.StartNew()
        Assert.Equal("Гру закрито до входу.", AutoLogin.Run(l_p, New SavedAccount() With {.Login = "hero01", .Password = "p1"}, 5))
        ' With a delay of 5, Run is expected to take at least 9 seconds before returning.
        Assert.InRange(l_sw.Elapsed.TotalSeconds, 9, 60)
    End Sub

End Class
