''' <summary>
''' Turns a device item from an engineering tool into IO-Link port settings on one master of the
''' project. GetMasterConfig first resets every port to Not_Configured, then takes each module whose
''' slot lies in 1..port count and sets port slot-1 from the module's ident number: two idents set a
''' fixed mode, five others call SetPort with a data width. SetPort decodes the first record data
''' object through clsPortConfig into validation mode, vendor ID and device ID. Unrecognized ident
''' numbers leave the port unchanged.
''' </summary>
Public Class clsGetMasterConfig_ELNERO
	Private Enum ePortMode
		noValidation = 0
		Validation10 = 1
		Validation11 = 2
		Validation11DSON = 3
		Validation11DSDL = 4
	End Enum
	Private Class clsPortConfig
		Private vData() As Byte
		Public Mode As ePortMode
		Public VendorID As Integer
		Public DeviceID As Integer

		Public Property data() As Byte()
			Get
				Return vData
			End Get
			Set(ByVal value() As Byte)
				vData = value

				' Resizing to indices 0..6 pads a short record with zeros and cuts a longer one,
				' so the reads below never go out of range.
				ReDim Preserve vData(6)
				' A mode byte outside 0..4 matches no Case in SetPort, so inspection level and
				' data storage setting keep their earlier values.
				Mode = vData(0)
				' Bytes 1 and 2 form a big-endian value, e.g. 0x01, 0x2C gives 300.
				VendorID = vData(1) * 256 + vData(2)
				' Bytes 4..6 form a 24-bit big-endian value and byte 3 is skipped, e.g. 0x00,
				' 0x01, 0x02 gives 258.
				DeviceID = vData(4) * CInt(256 * 256) + CInt(vData(5) * 256) + CInt(vData(6))
			End Set
		End Property
	End Class

	Public Function GetMasterConfig(ByRef Project As IOLDT_P.clsProject, _
																	ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, _
																	ByVal MKey As String, _
																	ByRef DeviceItem As ClsTPF.clsDeviceItem, _
																	ByVal EngTool As ClsTPF.eEngineeringTool, _
																	Merge As Boolean) As Byte

		Dim Master As IOLDT_M.Master_Interface = Project.GetMaster(MKey)
		Dim nbOfPorts As Integer = Master.GetNbOfPorts
		Dim i As Integer
		'Alle Ports auf Not_Configured
		For i = 0 To nbOfPorts - 1
			' The reset means any port that no module below addresses ends up Not_Configured.
			Master.IOL_Master_Port(i).PortMode = IOLDT_CI.CI.eConfiguredMode.Not_Configured
		Next
		'Für jede Hardware ein Port (die Slotzuordnung aus GSD wird gleich übernommen)
		For i = 0 To DeviceItem.ModuleItem.Length - 1
			' Module slots are 1-based; slots outside the port range are skipped.
			If DeviceItem.ModuleItem(i).Slot >= 1 And DeviceItem.ModuleItem(i).Slot <= nbOfPorts Then
				With Master.IOL_Master_Port(DeviceItem.ModuleItem(i).Slot - 1)
					Select Case DeviceItem.ModuleItem(i).IdentNumber
						Case Is = "0x00000003"
							.PortMode = IOLDT_CI.CI.eConfiguredMode.Not_Used
							.PortModeDetails = IOLDT_CI.CI.eConfiguredModeDetails.Not_Used_No_Details
						Case Is = "0x00000004"
							.PortMode = IOLDT_CI.CI.eConfiguredMode.Comm_Error
							.PortModeDetails = IOLDT_CI.CI.eConfiguredModeDetails.Comm_Error_No_Details
						Case Is = "0x00000202"
							' The ident number fixes a symmetric width, e.g. "0x00000808" sets
							' both NbOfInputData and NbOfOutputData to 8.
							SetPort(2, Master.IOL_Master_Port(DeviceItem.ModuleItem(i).Slot - 1), DeviceItem.ModuleItem(i).RecordDataObject)
						Case Is = "0x00000404"
							SetPort(4, Master.IOL_Master_Port(DeviceItem.ModuleItem(i).Slot - 1), DeviceItem.ModuleItem(i).RecordDataObject)
						Case Is = "0x00000808"
							SetPort(8, Master.IOL_Master_Port(DeviceItem.ModuleItem(i).Slot - 1), DeviceItem.ModuleItem(i).RecordDataObject)
						Case Is = "0x00001010"
							SetPort(16, Master.IOL_Master_Port(DeviceItem.ModuleItem(i).Slot - 1), DeviceItem.ModuleItem(i).RecordDataObject)
						Case Is = "0x00002020"
							SetPort(32, Master.IOL_Master_Port(DeviceItem.ModuleItem(i).Slot - 1), DeviceItem.ModuleItem(i).RecordDataObject)
						Case Else
					End Select
				End With
			End If
		Next

		' The result is always 0.
		Return 0

	End Function
	''' <summary>
	''' Only RDO(0) is read, so the module needs at least one record data object.
	''' </summary>
	Private Sub SetPort(ByVal nbIOData As Integer, ByRef port As IOLDT_M.Master_Interface.clsIOL_Master_Port, ByRef RDO() As ClsTPF.clsRecordDataObject)
		With port
			.PortMode = IOLDT_CI.CI.eConfiguredMode.IOL_Auto
			.NbOfInputData = nbIOData
			.NbOfOutputData = nbIOData
			Dim tmp As New clsPortConfig
			tmp.data = RDO(0).Data
			.ConfiguredDeviceID = tmp.DeviceID
			.ConfiguredVendorID = tmp.VendorID
			Select Case tmp.Mode
				Case Is = ePortMode.noValidation
					.InspectionLevel = IOLDT_CI.CI.eInspectionLevel.No_Vendor_ID_or_DeviceID_check
					.DSconfigure = IOLDT_CI.CI.eDSConfigure.Auto_Detect
				Case Is = ePortMode.Validation10
					.InspectionLevel = IOLDT_CI.CI.eInspectionLevel.Compatible
					.ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V10
					.DSconfigure = IOLDT_CI.CI.eDSConfigure.Auto_Detect

				Case Is = ePortMode.Validation11
					.InspectionLevel = IOLDT_CI.CI.eInspectionLevel.Compatible
					.ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V11
					.DSconfigure = IOLDT_CI.CI.eDSConfigure.Auto_Detect

				Case Is = ePortMode.Validation11DSON
					.InspectionLevel = IOLDT_CI.CI.eInspectionLevel.Compatible
					.ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V11
					.DSconfigure = IOLDT_CI.CI.eDSConfigure.Download_active

				Case Is = ePortMode.Validation11DSDL
					.InspectionLevel = IOLDT_CI.CI.eInspectionLevel.Compatible
					.ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V11
					.DSconfigure = IOLDT_CI.CI.eDSConfigure.Download_inactive

			End Select
			' The serial number is cleared for every port set here.
			.ConfiguredSerialNumber = ""
		End With
	End Sub
End Class
