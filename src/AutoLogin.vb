' Waits for a game process to show its main window, brings that window to the front, and types a
' saved login and password into it as synthetic keyboard input before pressing Enter. Run drives
' the sequence. FollowGame and FindGameProcess swap in a process newly started from the client
' folder when the tracked one exits, and Run's proc follows through the ByRef parameter.
' Characters go through TypeChar as Unicode events, while Tab and Enter go through PressKey as
' scan codes, both via Send. Run returns an empty string on success or a message saying why it
' stopped.
Imports System.Runtime.InteropServices
Imports System.Threading

Public Module AutoLogin

    Private Const INPUT_KEYBOARD As UInteger = 1
    Private Const KEYEVENTF_KEYUP As UInteger = &H2
    Private Const KEYEVENTF_UNICODE As UInteger = &H4
    Private Const KEYEVENTF_SCANCODE As UInteger = &H8

    Private Const VK_TAB As UInteger = &H9
    Private Const VK_RETURN As UInteger = &HD

    Private Const WM_INPUTLANGCHANGEREQUEST As UInteger = &H50

    <DllImport("user32.dll")>
    Private Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Function GetForegroundWindow() As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef processId As Integer) As Integer
    End Function
    <DllImport("user32.dll")>
    Private Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Function MapVirtualKey(ByVal uCode As UInteger, ByVal uMapType As UInteger) As UInteger
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Function LoadKeyboardLayout(ByVal pwszKLID As String, ByVal Flags As UInteger) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Function PostMessage(ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SendInput(ByVal nInputs As UInteger,
            ByVal pInputs() As KINPUT, ByVal cbSize As Integer) As UInteger
    End Function

    <StructLayout(LayoutKind.Sequential)>
    Private Structure KINPUT
        Public type As UInteger
        Public u As InputUnion
    End Structure

    ''' <summary>
    ''' The union includes MOUSEINPUT, the larger member, so Marshal.SizeOf(KINPUT) matches the
    ''' native record size that SendInput expects in cbSize, even though only keyboard input is
    ''' sent.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private Structure InputUnion
        <FieldOffset(0)> Public mi As MOUSEINPUT
        <FieldOffset(0)> Public ki As KEYBDINPUT
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure KEYBDINPUT
        Public wVk As UShort
        Public wScan As UShort
        Public dwFlags As UInteger
        Public time As UInteger
        Public dwExtraInfo As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure MOUSEINPUT
        Public dx As Integer
        Public dy As Integer
        Public mouseData As UInteger
        Public dwFlags As UInteger
        Public time As UInteger
        Public dwExtraInfo As IntPtr
    End Structure

    Private Sub Send(ByVal ki As KEYBDINPUT)
        Dim l_input As New KINPUT
        l_input.type = INPUT_KEYBOARD
        l_input.u.ki = ki
        ' cbSize is the size of one record, not of the array; each call injects a single event.
        SendInput(1, {l_input}, Marshal.SizeOf(GetType(KINPUT)))
    End Sub

    Private Sub PressKey(ByVal vk As UInteger)
        ' MapVirtualKey turns the virtual-key code into the scan code that both events carry with
        ' KEYEVENTF_SCANCODE; wVk stays 0. The key is held 40 ms, then there is a 120 ms pause
        ' before the next input.
        Dim l_scan = CUShort(MapVirtualKey(vk, 0))

        Send(New KEYBDINPUT With {.wScan = l_scan, .dwFlags = KEYEVENTF_SCANCODE})
        Thread.Sleep(40)
        Send(New KEYBDINPUT With {.wScan = l_scan, .dwFlags = KEYEVENTF_SCANCODE Or KEYEVENTF_KEYUP})
        Thread.Sleep(120)
    End Sub

    Private Sub TypeChar(ByVal c As Char)

        ' With KEYEVENTF_UNICODE, wScan carries the UTF-16 code unit itself, so the character does
        ' not depend on the active layout. Down and up are sent back to back, then there is a 35
        ' ms pause.
        Send(New KEYBDINPUT With {.wScan = CUShort(AscW(c)), .dwFlags = KEYEVENTF_UNICODE})
        Send(New KEYBDINPUT With {.wScan = CUShort(AscW(c)), .dwFlags = KEYEVENTF_UNICODE Or
                                                     KEYEVENTF_KEYUP})
        Thread.Sleep(35)
    End Sub

    Private Function GameIsForeground(ByVal proc As Process) As Boolean
        Dim l_fg As Integer = 0
        ' Gets the process that owns the current foreground window and compares it with proc.Id.
        GetWindowThreadProcessId(GetForegroundWindow(), l_fg)
        Return l_fg = proc.Id
    End Function

    Private Function TypeText(ByVal proc As Process, ByVal text As String) As Boolean
        For Each c In text
            ' Checked before every character, so a window switch mid-string leaves the rest
            ' untyped, and Run abandons the login.
            If Not GameIsForeground(proc) Then Return False
            TypeChar(c)
        Next
        Return True
    End Function

    Private Function FindGameProcess(ByVal startedAfter As Date, ByVal excludePid As Integer) As Process
        ' The folder is lowercased for a case-insensitive prefix test. A drive-only "C:\" trims to
        ' "C:", which has length 2 and is below 3, so nothing is searched.
        Dim l_root = Guard.ClientDir.TrimEnd("\"c).ToLowerInvariant()
        If l_root.Length < 3 Then Return Nothing

        For Each l_p In Process.GetProcesses()
            ' Reading another process's path or start time can throw; the empty Catch skips such
            ' processes.
            Try
                If l_p.Id = excludePid OrElse l_p.HasExited Then Continue For
                Dim l_path = Guard.ProcessPath(l_p.Id).ToLowerInvariant()
                ' Appending "\" keeps a sibling folder such as ...\client2 from matching
                ' ...\client. The start time may be up to 2 seconds earlier than startedAfter.
                If l_path.StartsWith(l_root & "\") AndAlso
                   Not IO.Path.GetFileName(l_path).StartsWith("l2banda") AndAlso
                   l_p.StartTime >= startedAfter.AddSeconds(-2) Then
                    Return l_p
                End If
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Private Function FollowGame(ByRef proc As Process, ByVal started As Date) As Boolean
        ' A living process needs no replacement. Otherwise the search polls 20 times at 500 ms,
        ' about 10 seconds, skipping the dead process's own id.
        If Not proc.HasExited Then Return True

        For l_i = 1 To 20
            Dim l_n = FindGameProcess(started, proc.Id)
            If l_n IsNot Nothing Then
                proc = l_n
                ' proc is ByRef, so the caller continues with the replacement from here on.
                Guard.Track(proc)
                Return True
            End If
            Thread.Sleep(500)
        Next
        Return False
    End Function

    Public Function Run(ByVal proc As Process, ByVal acc As SavedAccount,
                        ByVal delaySeconds As Integer) As String
        Dim l_h As IntPtr = IntPtr.Zero
        Dim l_started As Date = Date.Now
        Try
            ' StartTime can throw for a process that cannot be queried; the current time then
            ' serves as the reference for finding successors.
            l_started = proc.StartTime
        Catch
        End Try

        ' Polls up to 240 times at 500 ms, about two minutes. Each pass first follows a relaunch,
        ' so the handle belongs to the live process.
        For l_i = 1 To 240
            Thread.Sleep(500)
            If Not FollowGame(proc, l_started) Then Return "Гру закрито до входу."
            ' Process caches MainWindowHandle, so Refresh is needed to see a window that appeared
            ' since the last read.
            proc.Refresh()
            l_h = proc.MainWindowHandle
            If l_h <> IntPtr.Zero Then Exit For
        Next
        If l_h = IntPtr.Zero Then Return "Не дочекалися вікна гри."

        ' For example, a delaySeconds of 10 sleeps 10000 ms. The process may be replaced
        ' meanwhile, so it is followed again and the handle re-read; the old handle is kept if the
        ' new one is zero.
        Thread.Sleep(delaySeconds * 1000)
        If Not FollowGame(proc, l_started) Then Return "Гру закрито до входу."

        proc.Refresh()
        If proc.MainWindowHandle <> IntPtr.Zero Then l_h = proc.MainWindowHandle

        ShowWindow(l_h, 9)
        SetForegroundWindow(l_h)
        Thread.Sleep(400)

        ' SetForegroundWindow can be refused, so after 400 ms the actual foreground owner is
        ' checked before any key is sent.
        If Not GameIsForeground(proc) Then
            Return "Автовхід скасовано: вікно гри не було активним. Увійдіть вручну або збільште затримку."
        End If

        Dim l_en = LoadKeyboardLayout("00000409", 0)
        ' The language-change request is posted only when the layout loaded; if it returns zero,
        ' typing proceeds with the current layout.
        If l_en <> IntPtr.Zero Then PostMessage(l_h, WM_INPUTLANGCHANGEREQUEST, IntPtr.Zero, l_en)
        Thread.Sleep(150)

        If Not TypeText(proc, acc.Login) Then Return "Автовхід скасовано: ви перемкнулися на інше вікно."
        PressKey(VK_TAB)
        If Not TypeText(proc, acc.Password) Then Return "Автовхід скасовано: ви перемкнулися на інше вікно."
        ' TypeText checks before each character but not after the last one, so this repeats the
        ' check before Enter submits.
        If Not GameIsForeground(proc) Then Return "Автовхід скасовано: ви перемкнулися на інше вікно."
        PressKey(VK_RETURN)
        Return ""
    End Function

End Module
