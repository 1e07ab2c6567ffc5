''' <summary>
''' The game client's folder and the game processes that the launcher watches.
''' </summary>
Public Module Guard

    Private ReadOnly tracked As New List(Of Process)()

    ''' <summary>
    ''' The launcher is run from the client's folder, so this is the working directory it started in.
    ''' </summary>
    Public ReadOnly ClientDir As String = Environment.CurrentDirectory

    ''' <summary>
    ''' The full path of the process's executable. Throws for a process that can't be queried.
    ''' </summary>
    Public Function ProcessPath(ByVal pid As Integer) As String
        Return Process.GetProcessById(pid).MainModule.FileName
    End Function

    ''' <summary>
    ''' Records proc as a watched game process. Exited ones are dropped, and one that is tracked
    ''' already is not added twice.
    ''' </summary>
    Public Sub Track(ByVal proc As Process)
        SyncLock tracked
            tracked.RemoveAll(Function(p) p.HasExited)
            If Not tracked.Exists(Function(p) p.Id = proc.Id) Then tracked.Add(proc)
        End SyncLock
    End Sub

End Module
