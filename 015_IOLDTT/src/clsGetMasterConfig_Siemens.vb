''' <summary>
''' Looks up the master for MKey and reads its port count, then returns 0 without changing any port;
''' the device item and the remaining arguments go unused.
''' </summary>
Public Class clsGetMasterConfig_Siemens
	Public Function GetMasterConfig(ByRef Project As IOLDT_P.clsProject, _
																	ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, _
																	ByVal MKey As String, _
																	ByRef DeviceItem As ClsTPF.clsDeviceItem, _
																	ByVal EngTool As ClsTPF.eEngineeringTool, _
																	Merge As Boolean) As Byte

		Dim Master As IOLDT_M.Master_Interface = Project.GetMaster(MKey)
		Dim nbOfPorts As Integer = Master.GetNbOfPorts
		Dim i As Integer

		Return 0
	End Function
End Class
