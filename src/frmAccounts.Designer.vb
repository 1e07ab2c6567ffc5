Partial Public Class frmAccounts
    Inherits Form

    Private lst As New ListBox()
    Private txtDesc, txtLogin, txtPass As New TextBox()
    Private numDelay As New NumericUpDown()

End Class
