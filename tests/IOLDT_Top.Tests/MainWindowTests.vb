''' <summary>
''' The main window's own jobs (001) as its forms and panels do them, in the test host: user
''' management, the first login, the second start, the import of a 3.1 project and the catalog
''' import. None of them passes the evaluation check; they begin behind it.
''' </summary>
Public Class MainWindowTests
    Implements IDisposable

    Private Const Sensor As String = "IOLDT-Sensor-20200101-IODD1.1.xml"

    ''' <summary>
    ''' The test's folders (TopTests.NewFolder) are removed when it ends.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        TopTests.RemoveFolders()
    End Sub

    ''' <summary>
    ''' The settings the main window's forms read (modMain.Ini), from a file of the test's own.
    ''' </summary>
    Private Shared Function NewIni() As IOLDT_P.clsIni
        Dim Ini As New IOLDT_P.clsIni(Path.Combine(TopTests.NewFolder(), IOLDT_P.clsIni.c_FileName_Ini))
        GetType(IOLDT_Main.frmLogin).Assembly.GetType("IOLDT_Main.modMain").GetField("Ini").SetValue(Nothing, Ini)
        Return Ini
    End Function

    ''' <summary>
    ''' Runs Job, which opens a modal window, while a timer answers once a tick: a message box is
    ''' closed and its text kept; else the next step acts on the topmost modal window (posted, so
    ''' that a box it opens is answered too); a window still open after the steps is closed and
    ''' "(left open)" kept.
    ''' </summary>
    Private Shared Function Answer(ByVal Job As Action, ByVal ParamArray Steps() As Action(Of Form)) As List(Of String)
        Dim Seen As New List(Of String)
        Dim n As Integer = 0
        Using T As New Windows.Forms.Timer With {.Interval = 300}
            AddHandler T.Tick, Sub()
                                   Dim Top As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(F) F.Modal)
                                   If IsNothing(Top) Then Exit Sub
                                   If Top.GetType.Name = "MessageBoxForm" Then
                                       Seen.Add(CStr(Top.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Top)))
                                       Top.Close()
                                   ElseIf n < Steps.Length Then
                                       n += 1
                                       Dim S As Action(Of Form) = Steps(n - 1)
                                       Top.BeginInvoke(Sub() S(Top))
                                   Else
                                       Seen.Add("(left open)")
                                       Top.Close()
                                   End If
                               End Sub
            T.Start()
            Job()
        End Using
        Return Seen
    End Function

    Private Shared Function Find(Of T As Control)(ByVal F As Control, ByVal Name As String) As T
        Return CType(F.Controls.Find(Name, True)(0), T)
    End Function

    <Fact>
    Public Sub UserManagement_StoresThePasswordAndGivesTheMainWindowBack()
        Dim Ini As IOLDT_P.clsIni = NewIni()
        Using Main As New Form, U As New IOLDT_Main.frmUserManagement
            Main.Show()
            U.init()
            Dim Seen = Answer(Sub() U.ShowDialog(Main), Sub(F)
                                                            Find(Of TextBox)(F, "tbPw1").Text = "op1"
                                                            Find(Of TextBox)(F, "tbPwW1").Text = "op1"
                                                            Find(Of Button)(F, "cmdQuit0").PerformClick()
                                                        End Sub)
            Assert.Empty(Seen)
            Assert.True(Main.Enabled)
            Assert.Equal("op1", Ini.PWO)
        End Using
    End Sub

    <Fact>
    Public Sub FirstLogin_WithoutSettingsFile_TakesTheGivenSpecialistPassword()
        Dim Ini As IOLDT_P.clsIni = NewIni()
        Using L As New IOLDT_Main.frmLogin With {.RequiredUser = IOLDT_D.Device_Interface.eUserRole.Specialist}
            Dim Seen = Answer(Sub() L.ShowDialog(), Sub(F)
                                                        Find(Of TextBox)(F, "tbPassword").Text = "special"
                                                        Find(Of Button)(F, "cmdLogin").PerformClick()
                                                    End Sub)
            Assert.Empty(Seen)
        End Using
        Assert.Equal(IOLDT_D.Device_Interface.eUserRole.Specialist, Ini.UserRole)
    End Sub

    ''' <summary>
    ''' The running program is another process (here one that ends after two seconds) whose id the
    ''' instance file holds; the second start tells it and goes on once it has ended.
    ''' </summary>
    <Fact>
    Public Sub SecondStart_TellsTheRunningProgramAndWaitsForItsEnd()
        Dim Saved As String = IOLDT_C.modCommon.PathUserData
        IOLDT_C.modCommon.PathUserData = TopTests.NewFolder()
        Try
            Dim First As New IOLDT_Main.clsNewProgramInstance
            Dim Told As New ManualResetEventSlim
            AddHandler First.NewProgramInstance, Sub() Told.Set()
            Assert.True(First.ClosePrevious())
            Using Running As Process = Process.Start("sleep", "2")
                File.WriteAllText(Path.Combine(IOLDT_C.modCommon.PathUserData, "Temp", "Instance.pid"), CStr(Running.Id))
                Assert.True(New IOLDT_Main.clsNewProgramInstance().ClosePrevious())
                Assert.True(Running.HasExited)
            End Using
            Assert.True(Told.Wait(5000))
        Finally
            IOLDT_C.modCommon.PathUserData = Saved
        End Try
    End Sub

    ''' <summary>
    ''' A 3.1 project as its reader (clsProject31) and the converter read it: a master (Icon_sel
    ''' INTERFACE) and on its port 0 a device whose instance data hold a simple and a record value;
    ''' its IODD lies in the project's folder.
    ''' </summary>
    <Fact>
    Public Sub OpenProject_Version31_ImportsMasterDeviceAndVariableValues()
        Dim Root As String = TopTests.NewFolder()
        Directory.CreateDirectory(Path.Combine(Root, "Old"))
        For Each F As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Devices"))
            File.Copy(F, Path.Combine(Root, "Old", Path.GetFileName(F)))
        Next
        Dim FileName As String = Path.Combine(Root, "Old.xml")
        Dim X = <Device_Tool_Project>
                    <DocumentInfo ToolVersionMajor="3" ToolVersionMinor="1" ToolVersionBuild="7"/>
                    <Project ProjectName="Old"/>
                    <Devices>
                        <Device Name="MST_01" IsSelected="False" Gateway="CS" IPAddress="127.0.0.1">
                            <CatalogInfo VendorId="0x7FFF" DeviceId="0x000042" Icon_sel="INTERFACE"/>
                            <IOL_Master_Ports>
                                <IOL_Master_Port id="0" physics="IOLINK" PortCommunicationType="IOLINK" DSconfigure="disabled" VendorID="888" DeviceID="4711"/>
                            </IOL_Master_Ports>
                        </Device>
                        <Device Name="IOL_MST_01_0" IsSelected="False" Gateway="CS">
                            <CatalogInfo VendorId="888" DeviceId="4711" Icon_sel="IOLINK">
                                <IODD_Files><IODD_File IODD=<%= Sensor %> DateOfIODD="1.1.2020"/></IODD_Files>
                            </CatalogInfo>
                            <InstanceData>
                                <Stamp CRC="0"/>
                                <Variables>
                                    <Variable id="V_Setpoint" xsitype="UIntegerT" value="250"/>
                                    <Variable id="V_Config" xsitype="RecordT">
                                        <RecordItems><RecordItem subindex="1" value="-7"/><RecordItem subindex="2" value="3"/></RecordItems>
                                    </Variable>
                                </Variables>
                            </InstanceData>
                        </Device>
                    </Devices>
                </Device_Tool_Project>
        X.Save(FileName)

        Dim P As IOLDT_P.clsProject = TopTests.NewProject(TopTests.NewFolder())
        Dim Update As Boolean
        Dim Opened As String = Nothing
        Dim Seen = Answer(Sub() Opened = P.OpenProject(FileName, IOLDT_D.Device_Interface.eUserRole.Specialist, Update))
        Assert.Equal(FileName, Opened)
        Assert.Equal({"Old format 3.1 of the project file was found. The project will be converted to the new format."}, Seen)
        Dim D As IOLDT_D.Device_Interface = P.GetMaster(P.GetMasterKey(0)).IOL_Master_Port(0).Device
        Assert.Equal("250", D.VariableInstance(64).Value(0).Value)
        Assert.Equal({"-7", "3"}, {D.VariableInstance(65).Value(1).Value, D.VariableInstance(65).Value(2).Value})
    End Sub

    ''' <summary>
    ''' Options > Import IODD: a file that the catalog refuses gives False and only the catalog's
    ''' own message; a new device gives True and the program's text.
    ''' </summary>
    <Fact>
    Public Sub CatalogImport_ReturnsTheResultAndShowsTheProgramsTexts()
        Dim Root As String = TopTests.NewFolder()
        Dim Broken As String = Path.Combine(Root, "IOLDT-Broken-20200101-IODD1.1.xml")
        File.WriteAllText(Broken, "<IODevice>")
        Dim MC As IOLDT_MC.clsMasterCatalog = Nothing
        TopTests.NewProject(Root, MC)
        Dim DC As New IOLDT_DC.clsDeviceCatalog(Path.Combine(Root, "IO-Link"), IOLDT_C.clsText.e_Language.en)
        ' Mono's file dialog opens on the desktop folder and complains when there is none.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        Using F As New Form, C As New IOLDT_GUI.ucCatalog With {.Dock = DockStyle.Fill}
            F.Controls.Add(C)
            F.Show()
            C.InitializeCatalog(MC, DC, "", Nothing)
            For Each K In {(Broken, False, "System Error with Import IODD"), (Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Devices", Sensor), True, "The description has been imported into the catalog.")}
                Dim Done As Boolean
                Dim Seen = Answer(Sub() Done = C.ExecuteImport(IOLDT_GUI.ucCatalog_clsNodeKey.eDeviceType.LogicalDevice, 0, 0, IOLDT_IODI.iIODI.eIOLRevision.V11),
                                  Sub(D)
                                      D.Controls.OfType(Of ComboBox).First(Function(B) B.GetType Is GetType(ComboBox) And B.Text = "").Text = K.Item1
                                      D.Controls.OfType(Of Button).First(Function(B) B.Text = "Open").PerformClick()
                                  End Sub)
                Assert.Equal(K.Item2, Done)
                Assert.Single(Seen)
                Assert.StartsWith(K.Item3, Seen(0))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' File > Save As, cancelled in the file dialog: nothing is written (the saved file keeps its
    ''' one master), "" goes back for the recent list and the project stays changed.
    ''' </summary>
    <Fact>
    Public Sub SaveAs_CancelledInTheDialog_LeavesTheSavedFile()
        Dim Root As String = TopTests.NewFolder()
        Dim P As IOLDT_P.clsProject = TopTests.NewProject(Root)
        P.CreateNewMaster("0x7FFF", "0x000042", "SUB_TOPOL", Nothing)
        Dim FileName As String = Path.Combine(Root, "Plant.xml")
        P.FileName = FileName
        P.Changed = True
        Assert.Equal(FileName, P.Save(Nothing, False, False, ""))
        Dim Saved() As Byte = File.ReadAllBytes(FileName)

        P.CreateNewMaster("0x7FFF", "0x000042", "SUB_TOPOL", Nothing)
        P.Changed = True
        Dim Result As String = Nothing
        Dim Seen = Answer(Sub() Result = P.Save(Nothing, False, True, Root),
                          Sub(D) D.Controls.OfType(Of Button).First(Function(B) B.Text = "Cancel").PerformClick())
        Assert.Empty(Seen)
        Assert.Equal("", Result)
        Assert.Equal(Saved, File.ReadAllBytes(FileName))
        Assert.True(P.Changed)
    End Sub

End Class
