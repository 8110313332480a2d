''' <summary>
''' The topology panel and the master window as the main window initialises and opens them,
''' against the master stand-in on a loopback address of the test's own. Each test runs its steps
''' (Steps) in a main window of its own (MainWindow).
''' </summary>
Public Class TopologyTests
    Private Shared Function Address(ByVal n As Integer) As String
        Return "127.14." & (Process.GetCurrentProcess.Id Mod 250 + 1) & "." & n
    End Function

    <Fact>
    Public Sub Scan_AddsTheMasterFound_WithItsAddress()
        MainWindow.Run(NameOf(Steps.ScanAndAdd), "IOLDT_SCAN", Address(1))
    End Sub

    <Fact>
    Public Sub SetName_IsReadBackByTheNextScan()
        MainWindow.Run(NameOf(Steps.SetName), "IOLDT_SCAN", Address(2))
    End Sub

    <Fact>
    Public Sub SerialMaster_IsFound_AndGoesOnline()
        MainWindow.Run(NameOf(Steps.Serial), "IOLDT_SCAN", Address(4), "LD_PRELOAD", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ptyshim.so"))
    End Sub

    <Fact>
    Public Sub Scan_WithNothingListening_ListsNothing()
        MainWindow.Run(NameOf(Steps.ScanNothing), "IOLDT_SCAN", Address(3))
    End Sub

    <Fact>
    Public Sub Menu_ShowsOnTheScreen_AtTheFirstRightClick()
        MainWindow.Run(NameOf(Steps.TopologyMenu))
    End Sub
End Class
