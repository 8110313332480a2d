''' <summary>
''' A BNI DP head reached over an FNL board (ClsTopSubnetDP with Gateway FNL: ClsDPFNL through
''' ClsElneroNet and the tmgnet stand-in): the board goes online, loads the head's slave
''' parameters, starts the data exchange, and the head's ports are read through layer-2 DPV1
''' records from the gateway head of stubs/FdtCommServer (devices from FDT_GATEWAY).
''' </summary>
Public Class FnlTests

    <Fact>
    Public Sub BniOverFnl_ReadsItsPortsDevices()
        Environment.SetEnvironmentVariable("FDT_GATEWAY", "5:0x7FFE:0x000011 6:0x7FFE:0x000012:4:2")
        Dim cpu As New clsProject.s_Device, subsystem As New clsProject.s_Device, bni As New clsProject.s_Device
        cpu.Path.CPU = "CPU1" : cpu.Path.Name = "CPU1"
        With subsystem
            .Path.CPU = "CPU1" : .Path.SubSystem = "SUB1" : .Path.Name = "SUB1"
            .Config.BusCategory = "036D1499-387B-11D4-86E1-00E0987270B9"
            .Config.Gateway = clsProject.e_Gateway.FNL
            .Config.IPAddress = "127.0.0.1" : .Config.BusAddress = 2 : .Config.Baudrate = ClsDPFNL.e_FNL_Baudrate.BAUD_12M
        End With
        With bni
            .Path.CPU = "CPU1" : .Path.SubSystem = "SUB1" : .Path.Device = "DP_5" : .Path.Name = "DP_5"
            .CatalogInfo.DeviceId = "0x0B1A" : .CatalogInfo.VendorId = ""
            .Config.BusAddress = 5 : .Config.PrmTelegram = ""
            .Config.Modules = {}
            ReDim .IOL_Master_Ports(7)
            For p = 0 To 7
                .IOL_Master_Ports(p) = New clsProject.s_Device.s_IOL_Master_Ports
                .IOL_Master_Ports(p).Pin4.PortType = clsProject.e_iolink_modes.IOLINK
            Next
        End With
        Dim T As New clsProject With {.Devices = {cpu, subsystem, bni}}
        Dim top As New ClsTopCPU With {.Name = "CPU1"}
        top.InitializeTopology(T, bni)
        Dim m As ClsTopMaster = top.GetDevice(bni.Path)
        Try
            Assert.True(m.GoOnline())
            Dim ids = Function(p As Integer) m.GetConfig(p).Pin4.VendorID & ":" & m.GetConfig(p).Pin4.DeviceID
            Assert.Equal({":", "32766:17", "32766:18", ":"}, {ids(4), ids(5), ids(6), ids(7)})
            Assert.Equal("2000", m.GetConfig(5).Pin4.MinCycleTime)   ' byte 2 of index 0 (&H14)
        Finally
            top.GoOffline()
        End Try
    End Sub

    ''' <summary>
    ''' Going online with an FNL board adds its key under ELNERO Net Series\Devices with the next
    ''' free number; the keys of the ten and more boards already there keep their values.
    ''' </summary>
    <Fact>
    Public Sub FnlCreate_BesideElevenBoardKeys_AddsANewKey()
        Const Devs As String = "Software\ELNERO Net Series\Devices"
        Dim madeRoot As Boolean = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series") Is Nothing
        Dim made As New List(Of String)
        Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Devs)
            Dim had = k.GetSubKeyNames.Select(Function(n) n.ToUpper).ToList
            For n = 0 To 10
                If had.Contains("DEVICE" & n) Then Continue For
                Using d = k.CreateSubKey("Device" & n)
                    d.SetValue("ELNERODeviceName", "other" & n)
                End Using
                made.Add("Device" & n)
            Next
        End Using
        Dim name = "IOLDT127.0.0.9_3_" & CInt(ClsDPFNL.e_FNL_Baudrate.BAUD_12M)
        Try
            Call New ClsIni().FNL_Create("127.0.0.9", 3, ClsDPFNL.e_FNL_Baudrate.BAUD_12M)
            Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Devs)
                For Each n In made
                    Using d = k.OpenSubKey(n)
                        Assert.Equal("other" & n.Substring(6), d.GetValue("ELNERODeviceName"))
                    End Using
                Next
                Assert.Equal(1, k.GetSubKeyNames.Count(Function(n As String) CStr(k.OpenSubKey(n).GetValue("ELNERODeviceName")) = name))
            End Using
        Finally
            Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Devs, True)
                For Each n In k.GetSubKeyNames
                    If made.Contains(n, StringComparer.OrdinalIgnoreCase) OrElse k.OpenSubKey(n).GetValue("ELNERODeviceName") = name Then k.DeleteSubKey(n)
                Next
            End Using
            If madeRoot Then Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("Software\ELNERO Net Series")
        End Try
    End Sub
End Class
