Imports System.Reflection

''' <summary>
''' The device window (frmDevice with its panel ucDevice) as the main window opens it: what the
''' program's start-up (modMain.Startup) creates, on a data folder of the test's own, a master of
''' the master catalog in the project, the sensor put on a port and opened as a click in the
''' topology opens it (frmMain.ChangeDevice, frmMain.Selected on the main window's default
''' instance). The main window itself is not shown, so its start (splash, login, evaluation
''' check) does not run.
''' </summary>
Public Class DeviceWindowTests

    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance
    Private Shared ReadOnly Program As Assembly = GetType(IOLDT_Main.frmDevice).Assembly
    Private Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory
    Private Const Plugin As String = "IOLDT-Sensor-20200101-IODGUI1.0.dll"

    ''' <summary>
    ''' The main window's default instance (My.Forms.frmMain), the one the device window calls.
    ''' </summary>
    Private Shared Function MainWindow() As Form
        Dim Forms As Object = Program.GetType("IOLDT_Main.My.MyProject").GetProperty("Forms", Flags).GetValue(Nothing)
        Return Forms.GetType.GetProperty("frmMain", Flags).GetValue(Forms)
    End Function

    Private Shared Sub CopyAll(ByVal Files As IEnumerable(Of String), ByVal ToFolder As String)
        Directory.CreateDirectory(ToFolder)
        For Each F As String In Files
            File.Copy(F, Path.Combine(ToFolder, Path.GetFileName(F)), True)
        Next
    End Sub

    ''' <summary>
    ''' The sensor IODD and the example plug-in in the device catalog, the shipped master
    ''' description in the master catalog; a specialist is logged in. Each test takes a port of
    ''' its own (the main window keeps a closed window it never showed). CommRef is the master's
    ''' address.
    ''' </summary>
    Private Shared Function OpenDeviceWindow(ByVal Port As Integer, ByRef D As IOLDT_D.Device_Interface, Optional ByVal CommRef As String = "") As IOLDT_Main.frmDevice
        Dim Data As String = Path.Combine(Path.GetTempPath(), "IOLDT_DeviceWindow_" & Guid.NewGuid.ToString("N"))
        IOLDT_C.modCommon.PathUserData = Data
        CopyAll(Directory.GetFiles(Path.Combine(Base, "Data")).Concat({Path.Combine(Base, Plugin)}), Path.Combine(Data, "Devices", "IO-Link"))
        CopyAll(Directory.GetFiles(Path.Combine(Base, "Devices", "Master")), Path.Combine(Data, "Devices", "Master"))
        Dim MC As New IOLDT_MC.clsMasterCatalog(Path.Combine(Data, "Devices", "Master"), IOLDT_C.clsText.e_Language.en)
        Dim DC As New IOLDT_DC.clsDeviceCatalog(Path.Combine(Data, "Devices", "IO-Link"), IOLDT_C.clsText.e_Language.en)
        Dim Ini As New IOLDT_P.clsIni(Path.Combine(Data, "ini.xml")) With {.UserRole = IOLDT_D.Device_Interface.eUserRole.Specialist}
        Dim Project As New IOLDT_P.clsProject(MC, MC, DC, DC, New IOLDT_CIUDP.clsLLI_UDP, Nothing, Path.Combine(Data, "Devices"), AddressOf IOLDT_C.modCommon.msg, "en")
        For Each V In {("Ini", CObj(Ini)), ("MCtg_UI", MC), ("MCtg_BL", MC), ("DCtg_UI", DC), ("DCtg_BL", DC), ("Project", Project)}
            Program.GetType("IOLDT_Main.modMain").GetField(V.Item1, Flags).SetValue(Nothing, V.Item2)
        Next
        Dim Id As String = Project.CreateNewMaster("0x7FFF", "0x000042", "SUB_TOPOL", Nothing)
        Project.GetMaster(Id).MasterInstanceData.CommRef = CommRef
        Dim Main As Form = MainWindow()
        Main.GetType.GetMethod("ChangeDevice", Flags).Invoke(Main, {"D_0_V0", Id & "_P00" & Port, False})
        Main.GetType.GetMethod("Selected", Flags).Invoke(Main, {Id & "_P00" & Port})
        D = Project.GetMaster(Id).IOL_Master_Port(Port).Device
        Return Main.MdiChildren.OfType(Of IOLDT_Main.frmDevice).Single
    End Function

    Private Shared Function Panel(ByVal F As Form) As IOLDT_GUI.ucDevice
        Return F.Controls("UcDevice1")
    End Function

    Private Shared Function Grid(ByVal F As Form, ByVal Page As String) As DataGridView
        Return Panel(F).Controls.Find(Page, True).OfType(Of DataGridView).Single
    End Function

    Private Shared Function Row(ByVal G As DataGridView, ByVal Name As String) As DataGridViewRow
        Return G.Rows.Cast(Of DataGridViewRow).Single(Function(R) CStr(R.Cells(0).Value).Trim = Name)
    End Function

    ''' <summary>
    ''' The specialist's parameter menu shows the device object's values (a choice by its name, a
    ''' record item); an input out of range is refused with a message and the old value kept; a
    ''' value accepted marks the device changed, so the window offers "write changed".
    ''' </summary>
    <Fact>
    Public Sub Window_ShowsValues_RefusesAnInputOutOfRange_AndTakesAValidOne()
        Dim D As IOLDT_D.Device_Interface = Nothing
        Dim F As IOLDT_Main.frmDevice = OpenDeviceWindow(1, D)
        Try
            Dim G As DataGridView = Grid(F, "Parameter")
            Dim Setpoint As DataGridViewRow = Row(G, "Setpoint")
            Assert.Equal({"100", "rw"}, {Setpoint.Cells(1).Value, Setpoint.Cells(3).Value})
            Assert.Equal("high", Row(G, "Mode").Cells(1).Value)
            Assert.Equal("-5", Row(G, "Configuration - Offset").Cells(1).Value)
            Dim TSWrite As ToolStripItem = CType(F.Controls("TS"), ToolStrip).Items("TSWrite")
            Assert.False(TSWrite.Available)

            Setpoint.Cells(1).Value = "-1"
            Assert.Equal("100", Setpoint.Cells(1).Value)
            Assert.Contains("out of range", Setpoint.Cells(1).ErrorText)
            Assert.Equal("100", D.VariableInstance(64).Value(0).Value)
            Assert.Equal(IOLDT_D.e_VariableState.initial, D.VariableInstance(64).Value(0).State)

            Setpoint.Cells(1).Value = "300"
            Assert.Equal("", Setpoint.Cells(1).ErrorText)
            Assert.Equal("300", D.VariableInstance(64).Value(0).Value)
            Assert.Equal("changed", Setpoint.Cells(4).Value)
            Assert.True(TSWrite.Available)
        Finally
            F.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The example plug-in beside the IODD is loaded into the window and shows its variable read
    ''' through iIODI, again after an edit in the panel.
    ''' </summary>
    <Fact>
    Public Sub Plugin_IsLoaded_AndReadsItsVariableThroughIODI()
        Dim D As IOLDT_D.Device_Interface = Nothing
        Dim F As IOLDT_Main.frmDevice = OpenDeviceWindow(2, D)
        Try
            Dim Page As Control = Panel(F).Controls.Find("DeviceGUI", True).Single
            Dim UC As Control = Page.Controls(0)
            Assert.Equal("ucExample", UC.GetType.Name)
            Assert.Equal("V_Setpoint = 100 (initial)", UC.Controls("Value").Text)
            Row(Grid(F, "Parameter"), "Setpoint").Cells(1).Value = "250"
            Assert.Equal("V_Setpoint = 250 (changed)", UC.Controls("Value").Text)
        Finally
            F.Close()
        End Try
    End Sub

End Class
