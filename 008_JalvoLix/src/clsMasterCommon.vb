''' <summary>
''' Compares the IO-Link devices actually attached to a master's ports with the project's
''' configuration and lets the user adopt them. CheckConfig works out connection strings from the
''' master control's type and the device path, makes sure the program is online, creates a master
''' object through Factory.Create and reads each port's configuration from it. For every port in
''' IO-Link mode it resolves a catalog device, refined by the product id read from the device, or
''' falls back to GetGenericDevice, which writes a generic IODD description and reloads the catalog.
''' The results go to frmCheckIOLConfig, and on acceptance the project topology and its tree view
''' are updated port by port.
''' </summary>
Public Class clsMasterCommon

    ''' <summary>
    ''' Groups the display controls of one master port, with one set for pin 2 and one for pin 4.
    ''' </summary>
    Public Structure s_IOLPortControls
        Dim Pin2 As s_Pin
        Dim Pin4 As s_Pin
        Structure s_Pin
            Dim tbd As TextBox
            Dim tbc As TextBox
            Dim LblModul As Label
            Dim PBIOL, PBIOL_sio, PBIOL_deactivated As PictureBox
        End Structure
    End Structure

    ''' <summary>
    ''' MasterControl is late-bound through Object, so its name must be one of the three control
    ''' names tested here. The master created at the Factory call is stored in the ByRef imaster, so
    ''' the caller keeps it afterwards.
    ''' </summary>
    Sub CheckConfig(ByRef MasterControl As Object, ByRef d As clsProject.s_Device, ByRef SubS As clsProject.s_Device, ByRef imaster As ClsTopMaster)
        Dim ComPort As String = ""
        Dim ComBitrate As String = ""

        ' USB masters use "USB", or "SIMU" in simulation. Without a serial number and outside
        ' simulation the user is asked to pick a port and nothing else happens.
        If MasterControl.name = "ucDT_USBIOL" Then
            ComPort = "USB"
            If Project.Simulation Then
                ComPort = "SIMU"
                ComBitrate = 0
            End If
            If d.Config.SerialNumber = "" And Project.Simulation = False Then
                MsgBox(msg("SelectCOMPort"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        ElseIf MasterControl.name = "ucDT_Cube" Or MasterControl.name = "ucDT_BNI_PBPN" Then
            If MasterControl.name = "ucDT_Cube" Then
                Dim dp As ucDT_Cube = CType(MasterControl, ucDT_Cube)
                dp.TabControl1.SelectTab("Config")
            ElseIf MasterControl.name = "ucDT_BNI_PBPN" Then
                Dim dp As ucDT_BNI_PBPN = CType(MasterControl, ucDT_BNI_PBPN)
                dp.TabControl1.SelectTab("Config")
            End If

            ' The first two characters of the path name choose the bus type, and Mid(...,4) takes
            ' everything after a separator at position 3. For example, path "PN_12" gives
            ' "CSPN_12".
            Select Case Mid(d.Path.Name, 1, 2)
                Case "DP"
                    If SubS.Config.Gateway = clsProject.e_Gateway.FNL Then
                        ' The FNL string combines the gateway's IP address, its bus address and
                        ' its baudrate rounded by CInt. The device's own bus address goes into
                        ' ComBitrate.
                        ComPort = "IOLDT" & SubS.Config.IPAddress & "_" & SubS.Config.BusAddress & "_" & CInt(SubS.Config.Baudrate)
                        ComBitrate = d.Config.BusAddress
                    ElseIf SubS.Config.Gateway = clsProject.e_Gateway.CS Then
                        ComPort = "CSDP_" & Mid(d.Path.Name, 4)
                        ComBitrate = 0
                    Else
                        ComPort = "Dummy"
                        ComBitrate = 0
                    End If
                Case "PN"
                    ComPort = "CSPN_" & Mid(d.Path.Name, 4)
                    ComBitrate = d.Config.IPAddress
                Case "LB"
                    If SubS.Config.Gateway = clsProject.e_Gateway.FNL Then
                        ComPort = "IOLDT" & SubS.Config.IPAddress & "_" & SubS.Config.BusAddress & "_" & CInt(SubS.Config.Baudrate)
                        ComBitrate = d.Config.BusAddress
                    ElseIf SubS.Config.Gateway = clsProject.e_Gateway.CS Then
                        ComPort = "CSDP_" & Mid(d.Path.Name, 4)
                        ComBitrate = 0
                    Else
                        ComPort = "Dummy"
                        ComBitrate = 0
                    End If
                ' Any other prefix falls back to simulation and tells the user so.
                Case Else
                    ComPort = "SIMU"
                    ComBitrate = 0

                    MsgBox(msg("StartSimulation"), MsgBoxStyle.Information)
            End Select
        Else
            MsgBox(msg("SystemError: unknown Control"))
        End If

        ' When offline, any answer other than Yes cancels the whole check before a master object
        ' is created.
        If ONLINE = False Then
            If MsgBox(msg("ChangeToOnlineYesNo"), MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
            frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOnline)
        End If
        MasterControl.Cursor = Cursors.WaitCursor

        Dim ScanOK As Boolean = True
        ' For ucDT_BNI_PBPN, scanning starts at index 4. Ports 0 to 3 keep their empty defaults
        ' and are never read, matched or changed.
        Dim iStartPort As Integer = 0
        Select Case MasterControl.name
            Case "ucDT_USBIOL"
                iStartPort = 0
            Case "ucDT_Cube"
                iStartPort = 0
            Case "ucDT_BNI_PBPN"
                iStartPort = 4
            Case Else
                MsgBox(msg("SystemError: unknown Control"))
        End Select

        ' A Nothing result leads to the final Else branch, which reports not online and switches
        ' offline.
        imaster = Factory.Create(d)

        If Not IsNothing(imaster) Then
            ' Both arrays are sized to the configured port count and prefilled, so skipped ports
            ' hold empty structures rather than Nothing.
            Dim ActDevice(d.IOL_Master_Ports.Length - 1) As ClsCatalog.s_Device
            For i = 0 To d.IOL_Master_Ports.Length - 1
                ActDevice(i) = New ClsCatalog.s_Device
            Next

            Dim ActPort(d.IOL_Master_Ports.Length - 1) As clsProject.s_Device.s_IOL_Master_Ports
            For i = 0 To d.IOL_Master_Ports.Length - 1
                ActPort(i) = New clsProject.s_Device.s_IOL_Master_Ports
            Next

            ' Each GetConfig result is stored at the same index as the port it was read from.
            For i = iStartPort To d.IOL_Master_Ports.Length - 1
                ActPort(i) = imaster.GetConfig(i)
            Next


            If ScanOK Then
                For i = iStartPort To d.IOL_Master_Ports.Length - 1
                    ' Only pin-4 ports in IO-Link mode with a device id are resolved. All others
                    ' keep the empty device, which the acceptance loop treats as no device.
                    If ActPort(i).Pin4.PortType <> clsProject.e_iolink_modes.ERR _
                                                AndAlso ActPort(i).Pin4.DeviceID <> "" _
                                                AndAlso ActPort(i).Pin4.PortType = clsProject.e_iolink_modes.IOLINK Then
                        ' Devices rejected by IsValidDevice skip the catalog and go straight to
                        ' the generic path.
                        If Custom.IsValidDevice(ActPort(i).Pin4.DeviceID, ActPort(i).Pin4.VendorID) = True Then
                            ActDevice(i) = Ctg.GetIOLDeviceFromCatalogByID(ActPort(i).Pin4.VendorID, ActPort(i).Pin4.DeviceID, "")
                        Else
                            ActDevice(i) = Nothing
                        End If
                        If IsNothing(ActDevice(i)) Then
                            ActDevice(i) = GetGenericDevice(ActPort(i).Pin4.VendorID, ActPort(i).Pin4.DeviceID, imaster, i)
                        Else
                            ' After a catalog hit, index &H13 subindex 0 is read to get the
                            ' product id, so the matching variant can be chosen.
                            Dim bArr() As Byte = imaster.ReadParameter(i, &H13, 0)
                            If IsNothing(bArr) Then
                                If Ctg.GetNumberOfVariants(ActPort(i).Pin4.VendorID, ActPort(i).Pin4.DeviceID) > 1 Then
                                    'nur fehler anzeigen wenn mehrere Varianten vorhanden sind, bei einer Variante kann losgelöst von datenverlust zugeordnet werden
                                    MsgBox(msg("ReadErrorProductID"), MsgBoxStyle.Critical)
                                End If
                            Else
                                Dim dt As New clsDataTypes
                                ' The bytes are decoded as UTF-8, trimmed and cut at the first
                                ' null character. For example, "AB" followed by two zero bytes
                                ' gives "AB".
                                Dim str As String = Trim(System.Text.Encoding.UTF8.GetString(bArr, 0, bArr.Length))
                                If InStr(str, vbNullChar) > 0 Then
                                    str = Mid(str, 1, InStr(str, vbNullChar) - 1)
                                End If
                                ActDevice(i) = Ctg.GetIOLDeviceFromCatalogByID(ActPort(i).Pin4.VendorID, ActPort(i).Pin4.DeviceID, str)
                                ' If no variant carries this product id, the lookup is repeated
                                ' without one. That entry is kept only when its own ProductId is
                                ' empty; otherwise it is replaced by a bare device holding just
                                ' the vendor, device and product ids.
                                If IsNothing(ActDevice(i)) Then
                                    Dim Katalogaufnahme As Boolean = False
                                    ActDevice(i) = Ctg.GetIOLDeviceFromCatalogByID(ActPort(i).Pin4.VendorID, ActPort(i).Pin4.DeviceID, "")
                                    If ActDevice(i).CatalogInfo.ProductId = "" Then Katalogaufnahme = True
                                    If Katalogaufnahme = False Then
                                        ActDevice(i) = New ClsCatalog.s_Device
                                        ActDevice(i).CatalogInfo.VendorId = ActPort(i).Pin4.VendorID
                                        ActDevice(i).CatalogInfo.DeviceId = ActPort(i).Pin4.DeviceID
                                        ActDevice(i).CatalogInfo.ProductId = str
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' The cursor is reset before the modal ShowDialog, so the user does not see the
                ' wait cursor while deciding.
                frmCheckIOLConfig.ShowConfig(ActDevice, d.IOL_Master_Ports)

                MasterControl.Cursor = Cursors.Default
                frmCheckIOLConfig.ShowDialog()
                If frmCheckIOLConfig.Übernehmen = True Then

                    For i = iStartPort To d.IOL_Master_Ports.Length - 1
                        ' If the detected name differs from the configured one, the old entry is
                        ' removed and the new one inserted; an equal name leaves the port
                        ' untouched. For example, configured "A" and detected "B" deletes A,
                        ' stores B and inserts it. No detected name removes whatever was
                        ' configured.
                        If Mid(ActDevice(i).Name, 1, 2) <> "" Then
                            If ActDevice(i).Name <> d.IOL_Master_Ports(i).Pin4.IOLname Then
                                If d.IOL_Master_Ports(i).Pin4.IOLname <> "" Then
                                    Project.DeleteIOLFromTopology(d, i, False)
                                End If
                                If ActDevice(i).Name <> "" Then
                                    d.IOL_Master_Ports(i).Pin4.IOLname = ActDevice(i).Name
                                    Project.InsertIOLToTopology(d, i, False)
                                End If
                            End If
                        Else
                            If d.IOL_Master_Ports(i).Pin4.IOLname <> "" Then
                                Project.DeleteIOLFromTopology(d, i, False)
                            End If
                        End If
                    Next
                    ' The tree view is rebuilt once, after all ports are updated.
                    Project.LoadTopologyTreeview(frmMain.TreeViewTopologie)
                End If
            Else
                MasterControl.Cursor = Cursors.Default
                MsgBox(msg("NoOnline"), MsgBoxStyle.Exclamation)
                frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOffline)
            End If
        Else
            MasterControl.Cursor = Cursors.Default
            MsgBox(msg("NoOnline"), MsgBoxStyle.Exclamation)
            frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOffline)
        End If
        MasterControl.Cursor = Cursors.Default
    End Sub

    Private Function GetGenericDevice(ByVal VendorID As String, ByVal DeviceID As String, ByRef imaster As ClsTopMaster, ByVal Port As Integer) As ClsCatalog.s_Device
        ' Only whether index &H10 returned data is passed on to ReadIODDGenericDevice, not the
        ' bytes themselves.
        Dim bArr() As Byte = imaster.ReadParameter(Port, &H10, 0)

        Dim iodd As New clsIODD
        If iodd.ReadIODDGenericDevice(Not IsNothing(bArr)) <> clsErr.Code.ok Then
            MsgBox("System Error: IO-Link generic device ressources are corrupt", MsgBoxStyle.Critical)
            Return Nothing
        End If
        iodd.DocumentInfo.releaseDate = Now
        ' CUShort and CUInt throw if the id strings are not numeric or too large, for example a
        ' vendor id above 65535.
        iodd.ProfileBody.DeviceIdentity.vendorId = CUShort(VendorID)
        iodd.ProfileBody.DeviceIdentity.deviceId = CUInt(DeviceID)

        Dim iIDesc As Integer = 0
        Dim iODesc As Integer = 0

        ' Bytes 5 and 6 of index 0 are taken as the input and output length descriptors. If the
        ' read fails, both lengths stay 0.
        bArr = imaster.ReadParameter(Port, 0, 0)
        If IsNothing(bArr) = False Then
            iIDesc = bArr(5)
            ' When bit 7 is set, the lower five bits plus one give bytes: 131 gives 3+1 = 4 bytes,
            ' or bitLength 32. Otherwise they are a bit count rounded up to whole bytes: 10 gives
            ' (10+7)\8 = 2 bytes, or bitLength 16.
            If iIDesc >= 128 Then
                iIDesc = iIDesc And 31
                iIDesc = iIDesc + 1
            Else
                iIDesc = iIDesc And 31
                iIDesc = iIDesc + 7
                iIDesc = iIDesc \ 8
            End If
            iODesc = bArr(6)
            If iODesc >= 128 Then
                iODesc = iODesc And 31
                iODesc = iODesc + 1
            Else
                iODesc = iODesc And 31
                iODesc = iODesc + 7
                iODesc = iODesc \ 8
            End If
        End If
        ' A length of 0 replaces the entry with an empty structure, so the generic device has no
        ' process data in that direction.
        If iIDesc > 0 Then
            iodd.ProfileBody.DeviceFunction.ProcessDataCollection(0).ProcessDataIn.bitLength = iIDesc * 8
            iodd.ProfileBody.DeviceFunction.ProcessDataCollection(0).ProcessDataIn.Datatype.fixedLength = iIDesc
        Else
            iodd.ProfileBody.DeviceFunction.ProcessDataCollection(0).ProcessDataIn = New clsIODD.s_ProcessDataIO
        End If
        If iODesc > 0 Then
            iodd.ProfileBody.DeviceFunction.ProcessDataCollection(0).ProcessDataOut.bitLength = iODesc * 8
            iodd.ProfileBody.DeviceFunction.ProcessDataCollection(0).ProcessDataOut.Datatype.fixedLength = iODesc
        Else
            iodd.ProfileBody.DeviceFunction.ProcessDataCollection(0).ProcessDataOut = New clsIODD.s_ProcessDataIO
        End If

        ' The product name in every language gets the ids in hex appended. For example, VendorID
        ' "888" and DeviceID "1" add " 0378_000001". Exit For leaves only the inner loop, so one
        ' text per language is changed.
        Dim ProductTextID As String = iodd.ProfileBody.DeviceIdentity.DeviceVariantCollection(0).ProductName.textId
        For li = 0 To iodd.ExternalTextCollection.Language.Length - 1
            For i = 0 To iodd.ExternalTextCollection.Language(li).Text.Length - 1
                If iodd.ExternalTextCollection.Language(li).Text(i).id = ProductTextID Then
                    Dim s As String = iodd.ExternalTextCollection.Language(li).Text(i).value
                    s = s & " " & Right("000" & Hex(VendorID), 4) & "_" & Right("00000" & Hex(DeviceID), 6)
                    iodd.ExternalTextCollection.Language(li).Text(i).value = s
                    Exit For
                End If
            Next
        Next

        ' The three resource images are written as files into Devices\IO-Link under the
        ' application directory, next to the IODD written below.
        With My.Resources.ELNERO_Generic_icon
            .Save(IO.Path.Combine(My.Application.Info.DirectoryPath, "Devices", "IO-Link", "ELNERO-Generic-icon.png"))
        End With
        With My.Resources.ELNERO_Generic_logo
            .Save(IO.Path.Combine(My.Application.Info.DirectoryPath, "Devices", "IO-Link", "ELNERO-Generic-logo.png"))
        End With
        With My.Resources.ELNERO_Generic_pic
            .Save(IO.Path.Combine(My.Application.Info.DirectoryPath, "Devices", "IO-Link", "ELNERO-Generic-pic.png"))
        End With

        ' The date is formatted as year, month and day, with month and day zero-padded; for
        ' example, month 3 becomes "03".
        Dim Releasedate = CStr(iodd.DocumentInfo.releaseDate.Year) & Right("0" & CStr(iodd.DocumentInfo.releaseDate.Month), 2) & Right("0" & CStr(iodd.DocumentInfo.releaseDate.Day), 2)
        iodd.WriteIODD(My.Application.Info.DirectoryPath & "\Devices\IO-Link\" & "ELNERO-Generic-" & VendorID & "-" & DeviceID & "-" & Releasedate & "-IODD1.0.1.xml", Nothing)

        ' The catalog is reloaded so that the final lookup can find the file just written. The
        ' result can still be Nothing if no entry matches.
        Ctg.ActuateCatalog(frmMain.TreeViewKatalog)
        GetGenericDevice = Ctg.GetIOLDeviceFromCatalogByID(VendorID, DeviceID, "")
    End Function

End Class
