''' <summary>
''' The device window (frmDevice with its panel ucDevice) as the main window opens it: what the
''' program's start-up (modMain.Startup) creates, on a data folder of the test's own, a master of
''' the master catalog in the project, the sensor put on a port and opened as a click in the
''' topology opens it (frmMain.ChangeDevice, frmMain.Selected on the main window's default
''' instance). The main window itself is not shown, so its start (splash, login, evaluation
''' check) does not run.
''' </summary>
Public Class DeviceWindowTests
    Implements IDisposable

    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance
    Private Shared ReadOnly Program As Assembly = GetType(IOLDT_Main.frmDevice).Assembly
    Private Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory
    Private Const Plugin As String = "IOLDT-Sensor-20200101-IODGUI1.0.dll"
    Private Shared Data As String   ' the data folder of the test's device window

    ''' <summary>
    ''' The test's data folder is removed when it ends.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(Data) Then Directory.Delete(Data, True)
        Data = Nothing
    End Sub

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
    ''' its own (the main window keeps a closed window it never showed).
    ''' </summary>
    Private Shared ReadOnly Lli As New Lazy(Of IOLDT_CIUDP.clsLLI_UDP)(
        Function()
            Dim L As New IOLDT_CIUDP.clsLLI_UDP
            L.Open()
            Return L
        End Function)

    ''' <summary>
    ''' Pumps the window's messages (the master's answers are handed to it by Invoke) until Done.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal Done As Func(Of Boolean), ByVal What As String)
        Dim T As Date = Now.AddSeconds(15)
        While Not Done()
            Assert.True(Now < T, "no " & What)
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Answers the next message box (the go-online question) with Yes.
    ''' </summary>
    Private Shared Sub AnswerYes()
        Dim T As New Threading.Thread(
            Sub()
                For i As Integer = 1 To 300
                    Dim Box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(F) F.Modal AndAlso F.Text = IOLDT_C.modCommon.cTitel)
                    If Not IsNothing(Box) Then
                        Box.Invoke(Sub() Box.DialogResult = DialogResult.Yes)
                        Exit Sub
                    End If
                    Threading.Thread.Sleep(50)
                Next
            End Sub) With {.IsBackground = True}
        T.Start()
    End Sub

    ''' <summary>
    ''' With an Address the master is the stand-in there, found by the master discovery and gone
    ''' online through clsMasterGoOnline as the master window does (the question whether to write
    ''' the tool's configuration answered with Yes).
    ''' </summary>
    Private Shared Function OpenDeviceWindow(ByVal Port As Integer, ByRef D As IOLDT_D.Device_Interface, Optional ByVal Address As String = Nothing) As IOLDT_Main.frmDevice
        Data = Path.Combine(Path.GetTempPath(), "IOLDT_DeviceWindow_" & Guid.NewGuid.ToString("N"))
        IOLDT_C.modCommon.PathUserData = Data
        CopyAll(Directory.GetFiles(Path.Combine(Base, "Data")).Concat({Path.Combine(Base, Plugin)}), Path.Combine(Data, "Devices", "IO-Link"))
        CopyAll(Directory.GetFiles(Path.Combine(Base, "Devices", "Master")), Path.Combine(Data, "Devices", "Master"))
        Dim MC As New IOLDT_MC.clsMasterCatalog(Path.Combine(Data, "Devices", "Master"), IOLDT_C.clsText.e_Language.en)
        Dim DC As New IOLDT_DC.clsDeviceCatalog(Path.Combine(Data, "Devices", "IO-Link"), IOLDT_C.clsText.e_Language.en)
        Dim Ini As New IOLDT_P.clsIni(Path.Combine(Data, "ini.xml")) With {.UserRole = IOLDT_D.Device_Interface.eUserRole.Specialist}
        Dim Project As New IOLDT_P.clsProject(MC, MC, DC, DC, If(IsNothing(Address), New IOLDT_CIUDP.clsLLI_UDP, Lli.Value), Nothing, Path.Combine(Data, "Devices"), AddressOf IOLDT_C.modCommon.msg, "en")
        For Each V In {("Ini", CObj(Ini)), ("MCtg_UI", MC), ("MCtg_BL", MC), ("DCtg_UI", DC), ("DCtg_BL", DC), ("Project", Project)}
            Program.GetType("IOLDT_Main.modMain").GetField(V.Item1, Flags).SetValue(Nothing, V.Item2)
        Next
        Dim DF As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet = Nothing
        If Not IsNothing(Address) Then
            Lli.Value.LLI_MasterDiscoveryGetReq(Address, New IOLDT_CI.CI_LLI.clsMasterDiscoveryList, Sub(L As IOLDT_CI.CI_LLI.clsMasterDiscoveryList) DF = L.MasterDiscoveryGet(0))
            WaitFor(Function() Not IsNothing(DF), "master found")
        End If
        Dim Id As String = Project.CreateNewMaster("0x7FFF", "0x000042", "SUB_TOPOL", DF)
        Dim Main As Form = MainWindow()
        Main.GetType.GetMethod("ChangeDevice", Flags).Invoke(Main, {"D_0_V0", Id & "_P00" & Port, False})
        If Not IsNothing(Address) Then
            Dim Result As IOLDT_M.Master_Interface.eGoOnlineResult = IOLDT_M.Master_Interface.eGoOnlineResult.MasterChanged
            Dim Online As Boolean = False
            AnswerYes()
            Call New IOLDT_M.clsMasterGoOnline(Project.GetMaster(Id), AddressOf IOLDT_C.modCommon.msg, Nothing).GoOnline(
                Sub(R As IOLDT_M.Master_Interface.eGoOnlineResult)
                    Result = R
                    Online = True
                End Sub, Nothing, Nothing)
            WaitFor(Function() Online, "answer to going online")
            Assert.Equal(IOLDT_M.Master_Interface.eGoOnlineResult.isOnline, Result)
        End If
        Main.GetType.GetMethod("Selected", Flags).Invoke(Main, {Id & "_P00" & Port})
        D = Project.GetMaster(Id).IOL_Master_Port(Port).Device
        If Not IsNothing(Address) Then
            Dim DCI As IOLDT_D.Device_Comm_Interface = D.DCI
            WaitFor(Function() DCI.IOL_GetCommState = IOLDT_CI.CI.eDeviceConnected.operate, "device in operate")
        End If
        Return Main.MdiChildren.OfType(Of IOLDT_Main.frmDevice).Single
    End Function

    Private Shared Sub Click(ByVal F As Form, ByVal Button As String)
        CType(F.Controls("TS"), ToolStrip).Items(Button).PerformClick()
    End Sub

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
            Dim UC As Control = Panel(F).Controls.Find("DeviceGUI", True).Single.Controls(0)
            Assert.Equal("ucExample", UC.GetType.Name)
            Assert.Equal("V_Setpoint = 100 (initial)", UC.Controls("Value").Text)
            Row(Grid(F, "Parameter"), "Setpoint").Cells(1).Value = "250"
            Assert.Equal("V_Setpoint = 250 (changed)", UC.Controls("Value").Text)
        Finally
            F.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Upload from the stand-in (the sensor on its port 3): the vendor name it holds is shown, a
    ''' parameter it doesn't hold shows its read error's text. A value edited and written as
    ''' changed reaches the stand-in and reads back with the next upload; the plug-in reads it
    ''' from the device through iIODI. The dynamic refresh reads the process data.
    ''' </summary>
    <Fact>
    Public Sub Upload_ShowsTheDevicesValues_AndAnEditWrittenReadsBack()
        Using Master As New StandIn("--udp", "127.0.0.16", "3:888:4711")
            Dim D As IOLDT_D.Device_Interface = Nothing
            Dim F As IOLDT_Main.frmDevice = OpenDeviceWindow(3, D, "127.0.0.16")
            Try
                Click(F, "TSUpload")
                Assert.Equal("Vendor 0x0378", Row(Grid(F, "Identification"), "Vendor Name").Cells(1).Value)
                Dim Setpoint As DataGridViewRow = Row(Grid(F, "Parameter"), "Setpoint")
                Assert.Equal("", Setpoint.Cells(1).Value)
                Assert.Equal("read error: " & D.GetErrorText(&H8011), Setpoint.Cells(4).Value)

                Setpoint.Cells(1).Value = "300"
                Click(F, "TSWrite")
                Assert.Equal(IOLDT_D.e_VariableState.device, D.VariableInstance(64).Value(0).State)
                D.VariableInstance(64).Value(0).Value = Nothing
                Click(F, "TSUpload")
                Assert.Equal({"300", ""}, {Setpoint.Cells(1).Value, Setpoint.Cells(4).Value})

                Dim UC As Control = Panel(F).Controls.Find("DeviceGUI", True).Single.Controls(0)
                CType(UC.Controls("Read"), Button).PerformClick()
                Assert.Equal("V_Setpoint = 300 (device)", UC.Controls("Value").Text)

                ' With the process data page in front, the dynamic refresh reads the inputs (the
                ' stand-in counts them up).
                Dim Page As TabPage = Panel(F).Controls.Find("ProcessData", True).OfType(Of TabPage).Single
                CType(Page.Parent, TabControl).SelectedTab = Page
                Dim Temperature As DataGridViewRow = Row(Grid(F, "ProcessData"), "Temperature")
                Click(F, "TSDynamic")
                WaitFor(Function() CStr(Temperature.Cells(1).Value) <> "", "process data")
                Click(F, "TSDynamic")
                Assert.True(CInt(Temperature.Cells(1).Value) > 0)
                Assert.Equal("", Temperature.Cells(4).Value)
            Finally
                F.Close()
            End Try
        End Using
    End Sub

End Class
