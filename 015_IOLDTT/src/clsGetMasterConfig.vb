' Picks a vendor-specific handler from a hex vendor ID string and forwards the work to it.
' GetMasterConfig looks up the master for a key, chooses a handler from the master's device
' identity and passes every argument through unchanged, returning that handler's byte result.
' CheckIgnore instead picks a handler from the device item's own vendor ID. Each call creates a
' new handler object, so no state carries over between calls.
Imports IOLDT_P
Public Class clsGetMasterConfig
    ''' <summary>
    ''' Vendor IDs are matched as literal strings, so the same number written another way, such as
    ''' without leading zeros, falls to Case Else.
    ''' </summary>
    Public Function GetMasterConfig(ByRef Project As clsProject, ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, ByVal MKey As String, ByRef DeviceItem As ClsTPF.clsDeviceItem, ByVal EngTool As ClsTPF.eEngineeringTool, ByVal Merge As Boolean) As Byte
        ' MKey must name a master in Project, because the master's type and identity are read
        ' right away.
        Dim Master As IOLDT_M.Master_Interface = Project.GetMaster(MKey)
        Select Case Master.MasterType.DeviceIdentity.vendorId
            Case "0x014F"
                Dim MasterConfig As New clsGetMasterConfig_ELNERO
                Return MasterConfig.GetMasterConfig(Project, DCtg_BL, MKey, DeviceItem, EngTool, Merge)
            ' Two vendor IDs map to the same handler class through separate cases.
            Case "0x018C"
                Dim MasterConfig As New clsGetMasterConfig_ELNERO
                Return MasterConfig.GetMasterConfig(Project, DCtg_BL, MKey, DeviceItem, EngTool, Merge)
            Case "0x0378" 'Elnovex
                Dim MasterConfig As New clsGetMasterConfig_Elnovex
                Return MasterConfig.GetMasterConfig(Project, DCtg_BL, MKey, DeviceItem, EngTool, Merge)
            Case "0x012F" 'Valvinix Skala
                ' Valvinix masters with device ID 0x0400 use the Belden reader; every other
                ' device ID uses the Valvinix reader.
                If Master.MasterType.FieldbusInterface.TCIInterface.deviceId = "0x0400" Then 'Old Version
                    Dim MasterConfig As New clsGetMasterConfig_Belden
                    Return MasterConfig.GetMasterConfig(Project, DCtg_BL, MKey, DeviceItem, EngTool, Merge)
                Else
                    Dim MasterConfig As New clsGetMasterConfig_Valvinix
                    Return MasterConfig.GetMasterConfig(Project, DCtg_BL, MKey, DeviceItem, EngTool, Merge)
                End If
            ' These three vendor IDs share one handler, which the 0x012F case with device ID
            ' 0x0400 also reaches.
            Case "0x016A", "0x0001", "0x0057" 'Festo, ELNERO, Belden
                Dim MasterConfig As New clsGetMasterConfig_Belden
                Return MasterConfig.GetMasterConfig(Project, DCtg_BL, MKey, DeviceItem, EngTool, Merge)
            Case "0x002A" 'Siemens
                Dim MasterConfig As New clsGetMasterConfig_Siemens
                Return MasterConfig.GetMasterConfig(Project, DCtg_BL, MKey, DeviceItem, EngTool, Merge)
            Case "0x0127" 'Molex
                Dim MasterConfig As New clsGetMasterConfig_Molex
                Return MasterConfig.GetMasterConfig(Project, DCtg_BL, MKey, DeviceItem, EngTool, Merge)
            Case Else
                ' The message box waits for the user to close it, so this path needs an
                ' interactive session.
                MsgBox("No TCI support for this Vendor ID")
                Return &H8 ' no TCI Support
        End Select

    End Function
    ''' <summary>
    ''' Unlike GetMasterConfig, the choice rests on the device item's vendor ID, and 0x012F always
    ''' goes to its own handler whatever the device ID. Every other vendor returns False.
    ''' </summary>
    Public Function CheckIgnore(ByRef DeviceItem As ClsTPF.clsDeviceItem) As Boolean

        Select Case DeviceItem.VendorID
            Case "0x012F" 'Valvinix Skala
                Dim IgnoreCheck As New clsGetMasterConfig_Valvinix
                Return IgnoreCheck.CheckIgnore(DeviceItem)
            Case "0x016A", "0x0001", "0x0057" 'Festo, ELNERO, Belden
                Dim IgnoreCheck As New clsGetMasterConfig_Belden
                Return IgnoreCheck.CheckIgnore(DeviceItem)
            Case Else
                Return False
        End Select
    End Function
End Class
