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
        Finally
            top.GoOffline()
        End Try
    End Sub
End Class
