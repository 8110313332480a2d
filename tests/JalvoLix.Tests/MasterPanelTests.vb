''' <summary>
''' The USB/UDP IO-Link master panel (ucDT_USBIOL) as the main window opens it for a master of the
''' topology. Points are in the main window's coordinates (see GuiSession).
''' </summary>
Public Class MasterPanelTests

    ''' <summary>The test's device description with process data (2 bytes in, 1 out), stamped again, in dir.</summary>
    Friend Shared Function WriteSensorIODD(dir As String) As String
        Dim tmp = Path.Combine(Path.GetTempPath(), "jalvolix-sensor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tmp)
        Dim iodd = MainWindowJobTests.WriteIODD(tmp), src = Path.Combine(tmp, "src.xml")
        File.WriteAllText(src, File.ReadAllText(iodd).Replace("</VariableCollection>", "</VariableCollection>
      <ProcessDataCollection><ProcessData id=""PD""><ProcessDataIn id=""PDI"" bitLength=""16""><Datatype xsi:type=""UIntegerT"" bitLength=""16"" /><Name textId=""TI_ProductName"" /></ProcessDataIn><ProcessDataOut id=""PDO"" bitLength=""8""><Datatype xsi:type=""UIntegerT"" bitLength=""8"" /><Name textId=""TI_ProductName"" /></ProcessDataOut></ProcessData></ProcessDataCollection>"))
        Dim crc As UInteger, dst = Path.Combine(dir, Path.GetFileName(iodd))
        Assert.Equal(clsErr.Code.ok, New clsCRC().WriteStamp(src, dst, False, crc, True))
        Directory.Delete(tmp, True)
        Return dst
    End Function

    Private Shared Function SaveProject(s As GuiSession, file As String, saveAs As Boolean) As String
        If IO.File.Exists(file) Then IO.File.Delete(file)
        s.Click(28, 14)         ' File
        If saveAs Then
            s.Click(74, 105)    ' Save as
            Assert.NotNull(s.WaitForWindow("^Save project$"))
            s.XDoTool("key ctrl+a")
            s.XDoTool("type --delay 20 """ & file & """")
            s.XDoTool("key Return")
        Else
            s.Click(60, 83)     ' Save
        End If
        For i = 1 To 40
            If IO.File.Exists(file) Then Exit For
            Threading.Thread.Sleep(250)
        Next
        Threading.Thread.Sleep(500)
        Return IO.File.ReadAllText(file)
    End Function

    <Fact>
    Public Sub DeviceDroppedOnPort0IsAssignedToTheMasterAndRemovedAgain()
        Using s As New GuiSession
            WriteSensorIODD(Path.Combine(s.AppDir, "Devices", "IO-Link"))
            s.InstallDemoAndLogIn()
            s.WidenCatalog()
            s.Drag(1094, 230, 102, 395)     ' ELNERO USB IO-Link Master onto the topology
            Assert.NotNull(s.WaitForWindow("^Search interfaces$"))
            s.Drag(1105, 390, 600, 283)     ' Test Sensor TS-1 onto the connected device's name
            Dim prj = Path.Combine(s.AppDir, "Projects", "Plant.xml")
            Dim x = SaveProject(s, prj, True)
            Assert.Contains("Name=""IOL_CPU_PC_014F_USBIOLM#1_0""", x)
            Assert.Contains("IOLname=""IOL_335_4711_TS-1"" IOLtext=""Test Sensor TS-1""", x)

            s.Click(790, 456)               ' Remove device
            x = SaveProject(s, prj, False)
            Assert.DoesNotContain("IOL_CPU_PC_014F_USBIOLM#1_0", x)
            Assert.DoesNotContain("IOL_335_4711_TS-1", x)
            Assert.True(s.AppRunning)
        End Using
    End Sub

    ''' <summary>
    ''' cmdPDWrite takes the outputs in the chosen format; an entry that is no byte in it gives a
    ''' message and nothing is taken. The format buttons redraw the box from the taken values.
    ''' </summary>
    <Fact>
    Public Sub ProcessOutputsAreTakenInTheChosenFormatAndABadEntryIsRefused()
        Dim uc As New ucDT_USBIOL, w As New Form
        w.Controls.Add(uc)
        w.Show()
        uc.TabControl1.SelectedTab = uc.DevTool_Manual
        Dim shown As Boolean = False
        Dim t As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.Modal Then
                                       shown = True
                                       f.Close()
                                       Exit For
                                   End If
                               Next
                           End Sub
        Try
            uc.RBPDDec.Checked = True
            uc.tbOutputsW.Text = "1 2 255"
            uc.cmdPDWrite.PerformClick()
            uc.RBPDHex.Checked = True
            Assert.Equal("01 02 FF", uc.tbOutputsW.Text)

            uc.tbOutputsW.Text = "07 1G 09"
            t.Start()
            uc.cmdPDWrite.PerformClick()
            t.Stop()
            Assert.True(shown, "no message for the bad entry")
            uc.RBPDChr.Checked = True
            uc.RBPDHex.Checked = True
            Assert.Equal("01 02 FF", uc.tbOutputsW.Text)
        Finally
            t.Dispose()
            w.Dispose()
        End Try
    End Sub

End Class
