Partial Public Class GoldPicker
    Inherits Control

    Public ReadOnly Menu As New ContextMenuStrip()

End Class
