''' <summary>
''' JalvoLix's master subnets (UDP: ClsTopSubnetTCP, serial: ClsTopSubnetUSB) against the master
''' stand-in: the master reads the identity of the device on a port from its index 0.
''' </summary>
Public Class SubnetTests

    ''' <summary>A project with one master below one CPU, reached under SerialNumber.</summary>
    Friend Shared Function MasterOn(ByVal subnet As ClsTopSubnet, ByVal SerialNumber As String) As ClsTopMasterUSB
        Dim T As New clsProject
        Dim D As New clsProject.s_Device
        D.Path.Name = "CPU" : D.Config.SerialNumber = SerialNumber
        T.Devices = {D}
        subnet.InitializeTopology(T, New ClsTopCPU With {.Name = "CPU"}, D)
        Return CType(subnet.GetDevice(Nothing), ClsTopMasterUSB)
    End Function

    <Fact>
    Public Sub UdpMaster_ReadsTheDeviceIdentity_MissingIndexGivesTheError()
        Using New StandIn("--udp", "127.0.0.4", "2:0x7FFE:0x000102")
            Dim subnet As New ClsTopSubnetTCP
            Dim m As ClsTopMasterUSB = MasterOn(subnet, "127.0.0.4")
            Try
                Assert.True(m.GoOnline())
                Dim c As clsProject.s_Device.s_IOL_Master_Ports = m.GetConfig(2)
                Assert.Equal({"32766", "258", "2000"}, {c.Pin4.VendorID, c.Pin4.DeviceID, c.Pin4.MinCycleTime})
                Assert.Null(m.ReadParameter(2, 24, 0))
                Assert.Equal(ClsIIolinkCommunication.eIOL_Error.IOL_ERROR_INDEX_NOT_AVAILABLE, m.LastComError)
                ' Telegrams of 128 bytes and more (a long parameter, the master's trace of it) keep
                ' their length in two bytes.
                m.IOLM_SetTraceFilter(TRACE_FRAME)
                Dim v() As Byte = Enumerable.Range(0, 140).Select(Function(i) CByte(i)).ToArray
                Assert.True(m.WriteParameter(2, 24, 0, v))
                Assert.Contains("R: 95 00 02 03 02 18", m.ReadMessages())
                Assert.Equal(v, m.ReadParameter(2, 24, 0))
            Finally
                subnet.GoOffline("127.0.0.4")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SerialMaster_OnAPortNameTheSystemLists_ReadsTheDeviceIdentity()
        Dim port As String = StandIn.PortName(4)
        Using New StandIn("--pty", port, "0:0x7FFE:0x000103")
            Dim subnet As New ClsTopSubnetUSB
            Dim m As ClsTopMasterUSB = MasterOn(subnet, port)
            Try
                Assert.True(m.GoOnline())
                Dim c As clsProject.s_Device.s_IOL_Master_Ports = m.GetConfig(0)
                Assert.Equal({"32766", "259"}, {c.Pin4.VendorID, c.Pin4.DeviceID})
                Assert.True(m.WriteParameter(0, 24, 0, {1, 2}))
                Assert.Equal(New Byte() {1, 2}, m.ReadParameter(0, 24, 0))
            Finally
                subnet.GoOffline(port)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UdpMaster_LocalPortInUse_DoesNotGoOnline()
        Using busy As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp) With {.ExclusiveAddressUse = True}
            busy.Bind(New Net.IPEndPoint(Net.IPAddress.Any, 2000))
            Assert.False(MasterOn(New ClsTopSubnetTCP, "127.0.0.4").GoOnline())
        End Using
    End Sub

    <Runtime.InteropServices.DllImport("libc")> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libc")> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libc")> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libc")> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("libc")> Private Shared Function symlink(ByVal target As String, ByVal path As String) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libc")> Private Shared Function write(ByVal fd As Integer, ByVal buf() As Byte, ByVal n As IntPtr) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("libc")> Private Shared Function close(ByVal fd As Integer) As Integer
    End Function

    ''' <summary>
    ''' The serial route on a pseudo-terminal of the test's own: a header whose length is below its
    ''' own 5 bytes is no telegram, and the write confirmation after it still reaches the master.
    ''' </summary>
    <Fact>
    Public Sub SerialMaster_AHeaderOfNoTelegram_TheNextTelegramStillArrives()
        Dim fd As Integer = posix_openpt(&H102) ' O_RDWR | O_NOCTTY
        grantpt(fd) : unlockpt(fd)
        Dim port As String = StandIn.PortName(6)
        Assert.Equal(0, symlink(Runtime.InteropServices.Marshal.PtrToStringAnsi(ptsname(fd)), port))
        Dim subnet As New ClsTopSubnetUSB
        Try
            Dim m As ClsTopMasterUSB = MasterOn(subnet, port)
            Assert.True(m.GoOnline())
            Dim b() As Byte = {2, 0, 0, 0, 0, 5, 0, 0, 8, 0}
            write(fd, b, New IntPtr(b.Length))
            Assert.True(GuiSession.WaitUntil(Function() m.ReadMessages() <> ""))
        Finally
            subnet.GoOffline(port)
            close(fd)
            File.Delete(port)
        End Try
    End Sub
End Class
