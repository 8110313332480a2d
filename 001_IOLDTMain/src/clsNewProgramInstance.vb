''' <summary>
''' One program at a time: a new instance asks the running one to close (it runs its exit path,
''' with the save prompt) and waits for it. The running instance writes its process id to
''' PathUserData\Temp\Instance.pid and watches for the file NewProgramInstance a new one writes.
''' </summary>
Public Class clsNewProgramInstance
    Public Event NewProgramInstance()

    Private Const c_WaitSeconds As Integer = 60
    Private WithEvents Watcher As IO.FileSystemWatcher

    Private ReadOnly Property Folder As String
        Get
            Return IO.Path.Combine(PathUserData, "Temp").Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Get
    End Property

    ''' <summary>
    ''' False when the running instance did not end within a minute.
    ''' </summary>
    Public Function ClosePrevious() As Boolean
        Dim PidFile As String = IO.Path.Combine(Folder, "Instance.pid")
        IO.Directory.CreateDirectory(Folder)
        Dim Previous As Process = Nothing
        Try
            If IO.File.Exists(PidFile) Then Previous = Process.GetProcessById(CInt(IO.File.ReadAllText(PidFile)))
        Catch ex As Exception
            Previous = Nothing   ' no longer running
        End Try
        ' A process started after the file was written only reuses the id (Mono names every other
        ' program "mono-sgen", so the name tells nothing). It is polled: Mono's WaitForExit returns
        ' at once for a process that is no child.
        If Not IsNothing(Previous) AndAlso Previous.Id <> Process.GetCurrentProcess.Id AndAlso Previous.StartTime <= IO.File.GetLastWriteTime(PidFile) Then
            IO.File.WriteAllText(IO.Path.Combine(Folder, "NewProgramInstance"), CStr(Process.GetCurrentProcess.Id))
            For i As Integer = 1 To c_WaitSeconds * 10
                If Not Process.GetProcesses.Any(Function(P) P.Id = Previous.Id) Then Exit For
                If i = c_WaitSeconds * 10 Then Return False
                Threading.Thread.Sleep(100)
            Next
        End If
        IO.File.WriteAllText(PidFile, CStr(Process.GetCurrentProcess.Id))
        Watcher = New IO.FileSystemWatcher(Folder, "NewProgramInstance") With {.EnableRaisingEvents = True}
        Return True
    End Function

    Private Sub Watcher_Created(ByVal sender As Object, ByVal e As IO.FileSystemEventArgs) Handles Watcher.Created, Watcher.Changed
        Watcher.EnableRaisingEvents = False
        Try
            IO.File.Delete(e.FullPath)
        Catch ex As Exception
        End Try
        RaiseEvent NewProgramInstance()
    End Sub
End Class
