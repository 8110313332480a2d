Imports IOLDT_C.modCommon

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
            Return PathUserData & "\Temp"
        End Get
    End Property

    ''' <summary>
    ''' False when the running instance did not end within a minute.
    ''' </summary>
    Public Function ClosePrevious() As Boolean
        Dim PidFile As String = Folder & "\Instance.pid"
        IO.Directory.CreateDirectory(Folder)
        Dim Previous As Process = Nothing
        Try
            If IO.File.Exists(PidFile) Then Previous = Process.GetProcessById(CInt(IO.File.ReadAllText(PidFile)))
        Catch ex As Exception
            Previous = Nothing   ' no longer running
        End Try
        If Not IsNothing(Previous) AndAlso Previous.Id <> Process.GetCurrentProcess.Id AndAlso Previous.ProcessName = Process.GetCurrentProcess.ProcessName Then
            IO.File.WriteAllText(Folder & "\NewProgramInstance", CStr(Process.GetCurrentProcess.Id))
            If Not Previous.WaitForExit(c_WaitSeconds * 1000) Then Return False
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
