
''' <summary>
''' What the tests do in the running main window (see MainWindow), one Shared Sub a test. The
''' scan address is the settings' (IOLDT_SCAN).
''' </summary>
Public Class Steps
    Inherits MainWindow
    Private Shared ReadOnly Addr As String = Environment.GetEnvironmentVariable("IOLDT_SCAN")

    Private Shared Function Topology() As Control
        Return CType(Member(Form, "UcTopology1"), Control)
    End Function

    Private Shared Function Found() As ListView
        Return CType(Member(Topology, "Found"), ListView)
    End Function

    Private Shared Function State() As String
        Return UI(Function() CType(Member(Topology, "State"), Label).Text)
    End Function

    ''' <summary>
    ''' An item of the found masters' menu.
    ''' </summary>
    Private Shared Sub FoundMenu(ByVal Name As String, Optional ByVal Modal As Boolean = False)
        Dim Item As ToolStripItem = UI(Function() CType(Member(Topology, "CMF"), ContextMenuStrip).Items(Name))
        If Modal Then UILater(Sub() Item.PerformClick()) Else UI(Sub() Item.PerformClick())
    End Sub

    ''' <summary>
    ''' Scans and waits for the masters expected.
    ''' </summary>
    Private Shared Function Scan(ByVal Expected As Integer) As ListViewItem()
        FoundMenu("Scan")
        If Expected = 0 Then
            WaitFor(Function() State.StartsWith("Masters found"), "the scan")
            Threading.Thread.Sleep(3000)
        Else
            WaitFor(Function() UI(Function() Found.Items.Count) >= Expected, "masters found")
        End If
        Return UI(Function() Found.Items.Cast(Of ListViewItem).ToArray)
    End Function

    Private Shared Function Project() As IOLDT_P.clsProject
        Return CType(ModMain("Project"), IOLDT_P.clsProject)
    End Function

    ''' <summary>
    ''' Scans the stand-in and adds the master found to the project.
    ''' </summary>
    Public Shared Function AddScannedMaster() As IOLDT_M.Master_Interface
        Dim Item As ListViewItem = Scan(1)(0)
        UI(Sub() Item.Selected = True)
        FoundMenu("Add")
        WaitFor(Function() UI(Function() Project.GetNbOfMasters) = 1, "the master added")
        Return Project.GetMaster(Project.GetMasterKey(0))
    End Function

    Public Shared Sub ScanAndAdd()
        Using S As New StandIn("--udp", Addr)
            Dim Item As ListViewItem = Scan(1)(0)
            Assert.Equal({Addr, "IOLDT UDP Master 4 Port"}, UI(Function() {Item.SubItems(1).Text, Item.SubItems(5).Text}))
            AddScannedMaster()
            Dim FileName As String = Path.Combine(IOLDT_C.modCommon.PathUserData, "Plant.xml")
            Project.FileName = FileName
            UI(Function() Project.Save(Nothing, False, False, ""))
            Dim X As XElement = XElement.Load(FileName)
            Assert.Equal(Addr, X.Descendants.First(Function(E) E.Name.LocalName = "InstanceData").@IPAddress)
        End Using
    End Sub

    ''' <summary>
    ''' Sets the master's name in the address dialog (a wrong IP address first).
    ''' </summary>
    Public Shared Sub SetName()
        Using S As New StandIn("--udp", Addr)
            Dim Item As ListViewItem = Scan(1)(0)
            UI(Sub() Item.Selected = True)
            For Each IP As String In {"300.1.2.3", Addr}
                FoundMenu("SetAddress", True)
                Dim D As Form = Nothing
                WaitFor(Function()
                            D = OpenForm("frmMasterAddress")
                            Return Not IsNothing(D)
                        End Function, "the address dialog")
                UI(Sub()
                       CType(Member(D, "IP"), TextBox).Text = IP
                       CType(Member(D, "StationName"), TextBox).Text = "line-7"
                       CType(D.AcceptButton, Button).PerformClick()
                   End Sub)
                If IP <> Addr Then Assert.Contains("The IP address or the mask is not valid", Answer())
            Next
            WaitFor(Function() State() = "IP address and name set: " & Addr, "the confirmation")
            Item = Scan(1)(0)
            Assert.Equal("line-7", UI(Function() Item.Text))
        End Using
    End Sub

    Public Shared Sub ScanNothing()
        Assert.Empty(Scan(0))
        Assert.Equal("Masters found: 0", State)
    End Sub

    ''' <summary>
    ''' The master panel of the master window the main window opened when the master was added.
    ''' </summary>
    Private Shared Function MasterPanel() As Control
        Return CType(Member(OpenForm("frmMaster"), "UcMaster1"), Control)
    End Function

    Private Shared Function MasterState(ByVal U As Control) As String
        Return UI(Function() CType(Member(U, "lblState"), ToolStripItem).Text)
    End Function

    Private Shared Sub Press(ByVal U As Control, ByVal Button As String)
        Dim B As ToolStripItem = CType(Member(U, Button), ToolStripItem)
        UI(Sub() B.PerformClick())
    End Sub

    ''' <summary>
    ''' A cell of the port grid: row, column (1 mode, 7 what the master reports).
    ''' </summary>
    Private Shared Function Cell(ByVal U As Control, ByVal Row As Integer, ByVal Col As Integer) As DataGridViewCell
        Return UI(Function() CType(Member(U, "Grid"), DataGridView).Rows(Row).Cells(Col))
    End Function

    Private Shared Function ReadBack(ByVal U As Control, ByVal Row As Integer) As String
        Return CStr(UI(Function() Cell(U, Row, 7).Value))
    End Function

    Private Shared Function GoOnline() As Control
        Dim U As Control = MasterPanel()
        Press(U, "cmdOnline")
        WaitFor(Function() MasterState(U).StartsWith("online"), "online")
        Return U
    End Function

    ''' <summary>
    ''' A stand-in with its ports inactive: going online writes the project's port configuration,
    ''' which the master then reports; a port's mode changed is written and read back.
    ''' </summary>
    Public Shared Sub PortMode()
        Using S As New StandIn("--udp", Addr)
            Dim M As IOLDT_M.Master_Interface = AddScannedMaster()
            Dim U As Control = GoOnline()
            For r As Integer = 0 To M.GetNbOfPorts - 1
                Dim Row As Integer = r
                WaitFor(Function() ReadBack(U, Row) Like "IOLINK_PO, *", "port " & r & " read back")
            Next
            Assert.Equal("online " & Addr, MasterState(U))
            UI(Sub() Cell(U, 1, 1).Value = "SIO_INPUT")
            Assert.Equal(IOLDT_CI.CI.eConfiguredMode.SIO_INPUT, M.IOL_Master_Port(1).PortMode)
            WaitFor(Function() ReadBack(U, 1) Like "SIO_INPUT, *", "the changed mode read back")
        End Using
    End Sub

    ''' <summary>
    ''' A device on the stand-in's second port that the catalog has no IODD for: the check offers it
    ''' and takes it over; its window opened from the port, Offline reaches the window.
    ''' </summary>
    Public Shared Sub OfflineReachesTheDeviceWindow()
        Using S As New StandIn("--udp", Addr, "1:0x0888:0x001234")
            Dim M As IOLDT_M.Master_Interface = AddScannedMaster()
            Dim U As Control = MasterPanel()
            Press(U, "cmdOnline")
            ' The stand-in reports the device's port as configured: the project's configuration is written.
            Assert.StartsWith("Synchronize configuration", Answer(DialogResult.Yes))
            WaitFor(Function() MasterState(U).StartsWith("online"), "online")
            Press(U, "cmdCheckConfig")
            Dim D As Form = Nothing
            WaitFor(Function()
                        D = OpenForm("frmCheckIOLConfig")
                        Return Not IsNothing(D)
                    End Function, "the check result")
            Dim L As ListView = CType(Member(D, "List"), ListView)
            Assert.Contains("VendorID 2184, DeviceID 4660", UI(Function() L.Items(1).SubItems(2).Text))
            UI(Sub() L.Items(1).Selected = True)
            Assert.True(UI(Function() CType(Member(D, "cmdImport"), Button).Enabled))
            UI(Sub() CType(Member(D, "cmdTakeOver"), Button).PerformClick())
            WaitFor(Function() Not IsNothing(M.IOL_Master_Port(1).Device), "the device taken over")
            Assert.Equal({2184, 4660}, {M.IOL_Master_Port(1).ConfiguredVendorID, M.IOL_Master_Port(1).ConfiguredDeviceID})
            Assert.Null(M.IOL_Master_Port(0).Device)
            UI(Sub() Member(U, "Grid").GetType.GetMethod("OnCellDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Member(U, "Grid"), {New DataGridViewCellEventArgs(0, 1)}))
            Dim Head As Label = CType(Member(Member(OpenForm("frmDevice"), "UcDevice1"), "Head"), Label)
            Press(U, "cmdOffline")
            WaitFor(Function() MasterState(U).StartsWith("offline"), "offline")
            WaitFor(Function() UI(Function() Head.Text).EndsWith("Offline: IO-Link Master is not online!"), "the device window offline")
        End Using
    End Sub

    Public Shared Sub Unreachable()
        Dim U As Control
        Using S As New StandIn("--udp", Addr)
            AddScannedMaster()
            U = MasterPanel()
        End Using
        Press(U, "cmdOnline")
        Assert.Equal("No connection to the master: timeout", Answer())
        Assert.StartsWith("offline", MasterState(U))
    End Sub

    ''' <summary>
    ''' The serial master on the stand-in's pty: the serial scan finds it, it goes online over the
    ''' serial layer and reports the device on its second port.
    ''' </summary>
    Public Shared Sub Serial()
        Using S As New StandIn("--pty", StandIn.PortName(1), "1:0x0888:0x001234")
            Dim Item As ListViewItem = Scan(1)(0)
            Assert.Equal({StandIn.PortName(1), "IOLDT USB Master 4 Port"}, UI(Function() {Item.SubItems(1).Text, Item.SubItems(5).Text}))
            UI(Sub() Item.Selected = True)
            FoundMenu("Add")
            WaitFor(Function() UI(Function() Project.GetNbOfMasters) = 1, "the master added")
            Dim U As Control = MasterPanel()
            Press(U, "cmdOnline")
            Assert.StartsWith("Synchronize configuration", Answer(DialogResult.Yes))
            WaitFor(Function() MasterState(U).StartsWith("online"), "online")
            WaitFor(Function() CStr(UI(Function() Cell(U, 1, 6).Value)) = "operate", "the device's state")
        End Using
    End Sub

    ''' <summary>
    ''' The first right-click on the topology of the window filling the screen, near the screen's edge.
    ''' </summary>
    Public Shared Sub TopologyMenu()
        UI(Sub() Form.Bounds = Screen.PrimaryScreen.WorkingArea)
        Thread.Sleep(500)
        Dim Tree As Control = CType(Member(Topology, "Tree"), Control)
        Dim CM As ContextMenuStrip = CType(Member(Topology, "CM"), ContextMenuStrip)
        Dim P As Drawing.Point = UI(Function() Tree.PointToScreen(New Drawing.Point(Tree.Width - 20, 10)))
        Process.Start("xdotool", "mousemove " & P.X & " " & P.Y & " click 3").WaitForExit()
        WaitFor(Function() UI(Function() CM.Visible), "the menu")
        Assert.NotEmpty(UI(Function() CM.Items.Cast(Of ToolStripItem).ToArray))
        Assert.True(UI(Function() Screen.PrimaryScreen.Bounds.Contains(CM.Bounds)), UI(Function() "menu at " & CM.Bounds.ToString))
    End Sub

    ''' <summary>
    ''' Offline on the serial master (its layer closes the port without calling the disconnect
    ''' callback): the window shows offline, offers Online again and clears the ports' states.
    ''' </summary>
    Public Shared Sub SerialOffline()
        Using S As New StandIn("--pty", StandIn.PortName(1), "1:0x0888:0x001234")
            AddScannedMaster()
            Dim U As Control = MasterPanel()
            Press(U, "cmdOnline")
            Answer(DialogResult.Yes)
            WaitFor(Function() CStr(UI(Function() Cell(U, 1, 6).Value)) = "operate", "the device's state")
            Press(U, "cmdOffline")
            WaitFor(Function() MasterState(U).StartsWith("offline"), "offline")
            Assert.True(UI(Function() CType(Member(U, "cmdOnline"), ToolStripItem).Enabled))
            Assert.Equal("", CStr(UI(Function() Cell(U, 1, 6).Value)))
        End Using
    End Sub
End Class
