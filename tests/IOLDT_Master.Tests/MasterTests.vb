''' <summary>
''' The master window as the main window opens it for a master added from a scan of the stand-in.
''' </summary>
Public Class MasterTests
    Private Shared Function Address(ByVal n As Integer) As String
        Return "127.15." & (Process.GetCurrentProcess.Id Mod 250 + 1) & "." & n
    End Function

    <Fact>
    Public Sub PortModeChanged_IsWrittenAndReadBack()
        MainWindow.Run(NameOf(Steps.PortMode), "IOLDT_SCAN", Address(2))
    End Sub

    <Fact>
    Public Sub Offline_ReachesTheDeviceWindowOpenOnAPort()
        MainWindow.Run(NameOf(Steps.OfflineReachesTheDeviceWindow), "IOLDT_SCAN", Address(5))
    End Sub

    <Fact>
    Public Sub UnreachableMaster_EndsInTheTimeoutMessage()
        MainWindow.Run(NameOf(Steps.Unreachable), "IOLDT_SCAN", Address(4))
    End Sub

    <Fact>
    Public Sub Offline_OnTheSerialMaster_ShowsOffline()
        MainWindow.Run(NameOf(Steps.SerialOffline), "IOLDT_SCAN", Address(6), "LD_PRELOAD", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ptyshim.so"))
    End Sub
End Class
