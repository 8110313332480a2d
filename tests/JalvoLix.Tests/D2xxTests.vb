''' <summary>
''' JalvoLix's FTDI D2XX route (clsFTDI_D2XX, ClsTopSubnetUSB) through the D2XX library stand-in
''' (stubs/FTD2XX, built beside the tests) to the master stand-in's pseudo-terminal.
''' </summary>
Public Class D2xxTests

    <Fact>
    Public Sub D2xxMaster_IsListed_OpenedBySerialNumber_ReadsIndex0OfTheDevice()
        Dim port As String = StandIn.PortName(5)
        Using New StandIn("--pty", port, "0:0x7FFE:0x000105")
            Environment.SetEnvironmentVariable("FTD2XX_PORT", port)
            Dim subnet As New ClsTopSubnetUSB
            Dim sn As String = ""
            Try
                Dim ft As New clsFTDI_D2XX
                Assert.Equal(1, ft.GetFTDeviceCount())
                Assert.Equal("USB <-> Serial", ft.GetFTDeviceDescription(0))
                sn = ft.GetFTDeviceSerialNumber(0)
                Assert.NotEqual("", sn)
                Dim m As ClsTopMasterUSB = SubnetTests.MasterOn(subnet, sn)
                Assert.True(m.GoOnline())
                Dim page() As Byte = m.ReadParameter(0, 0, 0)
                Assert.NotNull(page)
                Assert.Equal(New Byte() {&H7F, &HFE, 0, 1, 5}, page.Skip(7).Take(5).ToArray)
            Finally
                subnet.GoOffline(sn)
                Environment.SetEnvironmentVariable("FTD2XX_PORT", Nothing)
            End Try
        End Using
    End Sub
End Class
