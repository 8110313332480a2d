' Describes the contract for a master device object and its ports: read-only access to its
' communication interfaces, type and instance data; port lookup by id or by row; port count; and
' selection and configuration state. The nested clsMasterInstanceData and clsIOL_Master_Port
' classes hold project data and serialize it as XML elements through a shared XmlTextWriter, so a
' port's Device is written inside its Port element. A port is read back attribute by attribute
' through xLib.XmlGetValue, and runtime-only fields are reset instead of read. The delegates give
' the callback signatures for going online or offline, checking the configuration, and opening
' device windows.
Imports IOLDT_D
Imports IOLDT_C
Imports IOLDT_CI
Imports IOLDT_MC

Public Interface Master_Interface

 ''' <summary>
 ''' Result passed to dlg_MasterGoOnlineCon; only isOnline (0) means success, and every other value
 ''' names why the master did not come online.
 ''' </summary>
 Enum eGoOnlineResult
  isOnline = 0
  MasterChanged = 1
  MasterNotAvailable = 2
  NoMasterAssigned = 3
  ConnectionFailed = 4
  Canceled = 5
End Enum

''' <summary>
''' Return type of dlg_frmCheckIOLConfig_TakeOver.
''' </summary>
Enum eTakeOver
  busy = 0
  takeover = 1
  cancel = 2
End Enum
 
 Class clsMasterInstanceData
  'Properties of a IOL-Master Instance (Master from Project
  Public ProjectId As String = ""
  Public UniqueDeviceIdentifier As String = ""
  Public CommunicationServerProgID As String = ""
  Public SerialNumber As String = ""
  Public CommRef As String = ""
  Public RevisionFirmware As String = ""
  Public RevisionIOLStack As String = ""
  Public NameOfStation As String = ""
  Public IPAddress As String = ""
  Public MACAddress As String = ""

  ''' <summary>
  ''' Writes one empty InstanceData element with all ten fields as attributes in fixed order, so the
  ''' writer must be at a position where an element is allowed.
  ''' </summary>
  Sub WriteAsXML(ByVal XMLobj As System.Xml.XmlTextWriter)
   Dim iIndexOf0 As Integer
   
   With XMLobj
    .WriteStartElement("InstanceData")
    .WriteAttributeString("ProjectId", ProjectId)
    .WriteAttributeString("CommunicationServerProgID", CommunicationServerProgID)
    .WriteAttributeString("UniqueDeviceIdentifier", UniqueDeviceIdentifier)
    .WriteAttributeString("SerialNumber", SerialNumber)
    .WriteAttributeString("CommRef", CommRef)
    .WriteAttributeString("RevisionFirmware", RevisionFirmware)
    .WriteAttributeString("RevisionIOLStack", RevisionIOLStack)

    ' Cuts NameOfStation at its first Chr(0), which also changes the field itself. For example
    ' "ST1" & Chr(0) & "xx" gives InStr = 4, and Mid(…, 1, 3) = "ST1". InStr returns 0 when no NUL
    ' is present, so the name is left as it is.
    iIndexOf0 = InStr(NameOfStation, Chr(0))
    If iIndexOf0 > 0 Then NameOfStation = Mid(NameOfStation, 1, iIndexOf0 - 1)

    .WriteAttributeString("NameOfStation", NameOfStation)
    .WriteAttributeString("IPAddress", IPAddress)
    .WriteAttributeString("MACAddress", MACAddress)
    .WriteEndElement()
   End With

  End Sub
 End Class

 Delegate Sub dlg_MasterGoOnlineCon(ByVal Result As eGoOnlineResult)

 Delegate Sub dlg_MasterGoOfflineCon()

 Delegate Sub dlg_cmd_CheckConfig_CB()

 Delegate Sub dlg_ImportIODD(ByVal VID As Integer, ByVal DID As Integer, ByVal RID As IOLDT_IODI.iIODI.eIOLRevision)

 ''' <summary>
 ''' D is passed ByRef, so a handler can replace the caller's device reference.
 ''' </summary>
 Delegate Sub dlg_Device_GUI_Close(ByRef D As Device_Interface)

 Delegate Sub dlg_Device_GUI_show()

 Delegate Sub dlg_Device_GUI_open(ByRef D As Device_Interface, ByVal UserRole As Device_Interface.eUserRole)

 '##ModelId 2B69908A038A
 '##ModelId 2B64C09001E2
 '##ModelId 2B63D7A90205
 '##ModelId 2B6323A303AB
 Delegate Sub dlg_frmCheckIOLConfig_Open(ByRef IOLM As Master_Interface, ByRef RP() As clsIOL_Master_Port)

 Delegate Sub dlg_frmCheckIOLConfig_Show()

 Delegate Function dlg_frmCheckIOLConfig_TakeOver() As eTakeOver


 Delegate Sub dlg_GUI_changed()

 ReadOnly Property MCI() As CI

 ReadOnly Property LLI() As CI_LLI

 ReadOnly Property MasterType() As clsMasterType

 ReadOnly Property MasterInstanceData() As clsMasterInstanceData


 '##ModelId=2B6AD8A10288
 Function IOL_Master_Port(ByVal ID As Integer) As clsIOL_Master_Port

 Function IOL_Master_Port_byRow(ByVal Row As Integer) As clsIOL_Master_Port

 '##ModelId=2B6AD8A10288
 Function GetNbOfPorts() As Integer

 '##ModelId=2B6AD8A10288
 Sub SetNbOfPorts(ByVal Nb As Integer)


 '##ModelId=2B6AD8A10288
 Property Selected() As Boolean

 Property MasterConfigState() As Byte

 '*************************************************************************************
 '****************************************************************************************
 '       IOL 4.0
 '****************************************************************************************
 '****************************************************************************************
 Class clsIOL_Master_Port

  '#DeviceID underlies all IOLMaster's
  '#ModuleName underlies all IOLMaster's
  '#PortName underlies all IOLMaster's
  '#PinName underlies all IOLMaster's
  '#CommPhysics underlies all IOLMaster's
  '#id underlies all IOLMaster's
  '#cfgMode underlies all IOLMaster's
  '#cfgDS underlies all IOLMaster's
  '#IODevice underlies all IOLMaster's
  '#PortStatus underlies all IOLMaster's
  '##ModelId=2B6AD8A10288

  '##ModelId=2B6AD90F032D
  Public Device As Device_Interface = Nothing
  '##ModelId=2B6B3469007D
  Public ModuleName As String = ""
  '##ModelId=2B6B34AA0211
  Public PortName As String = ""
  '##ModelId=2B6B34AB02A1
  Public PinName As String = ""
  '##ModelId=2B6AD996021C
  Public Physics As clsIOLCommNetProfile = Nothing


  '##ModelId=2B6B34AD026E
  Public id As Integer = 0
  '##ModelId=2B6B34AE0138
  Public PortMode As CI.eConfiguredMode
  ''' <summary>
  ''' Stored as a Byte, so ReadFromXML converts it with CByte, and a saved value above 255 would
  ''' overflow there.
  ''' </summary>
  Public PortModeDetails As Byte
  '##ModelId=2B6B34B00231
  Public DSconfigure As CI.eDSConfigure
  '##ModelId=2B6B34B103B9
  Public InspectionLevel As CI.eInspectionLevel

  '##ModelId=2B8DE3F5017F
  Public ConfiguredVendorID As Integer = 0
  '##ModelId=2B8DE3F50213
  Public ConfiguredDeviceID As Integer = 0
  '##ModelId=2B8DE3FC002D
  Public ConfiguredSerialNumber As String = ""
  '##ModelId=2B8DE40C0323
  Public ConfiguredRevisionID As IOLDT_IODI.iIODI.eIOLRevision = IOLDT_IODI.iIODI.eIOLRevision.V1_1

  ''' <summary>
  ''' Slot, SubSlot and the two data counts are written and read back as plain integers and have no
  ''' checks on range.
  ''' </summary>
  Public Slot As Integer = 0
  Public SubSlot As Integer = 0
  Public NbOfInputData As Integer = 0
  Public NbOfOutputData As Integer = 0

  '##ModelId=2B8DE6960023
  Public SelectedVariantIndex As Integer = 0

  '##ModelId=2B6AD98A02F3
  Public SerialNumber As String = ""
  '##ModelId=2B6B43EB003A
  Public ProductId As String = ""
  '##ModelId=2B6B29EB390F
  Public UniqueId As UInt32 = 0

  '##ModelId=2B8DED89026B
  Public SA As Byte = 0
  '##ModelId=2B6ADDB4007D
  Public DSdata As String = ""
  '##ModelId=2B6ADE8A0387
  Public DSstate As CI.eDSState

  ''' <summary>
  ''' ValueSIOOut and SA are not written by WriteAsXML, so they survive only through
  ''' CopyFromWithoutDevice and are lost on an XML round trip.
  ''' </summary>
  Public ValueSIOOut As Boolean = False

  '##ModelId=2B69908A038A
  Public Selected As Boolean = False

  '##ModelId=2B64C09001E2
  Public DeviceConnected As CI.eDeviceConnected = CI.eDeviceConnected.not_Connected

  '##ModelId=2B63D7A90205
  Public Function DeviceName() As String

   ' Prefers the variant name from DeviceType, indexed by SelectedVariantIndex, which must be a
   ' valid index into DeviceVariantCollection. If DeviceType is Nothing it falls back to the
   ' generic device's name, and otherwise it returns "".
   If Not IsNothing(Device) Then
    If Not IsNothing(Device.DeviceType) Then

     '****Indentation***1***************************************************************
     Return Device.DeviceType.ProfileBody.DeviceIdentity.DeviceVariantCollection(SelectedVariantIndex).Name
     '*********************************************************************************

    ElseIf Not IsNothing(Device.GenericDevice) Then
     Return Device.GenericDevice.GetGenericName

    Else
     Return ""
    End If
   Else
    Return ""
   End If

  End Function

  '##ModelId=2B6323A303AB
  Function DeviceDescription() As String

   '****Indentation***1**************************************************************
   If IsNothing(Device) OrElse IsNothing(Device.DeviceType) Then Return ""
   ' Unlike DeviceName, this has no generic-device fallback, so a port whose device has only
   ' GenericDevice gets "".
   Return Device.DeviceType.ProfileBody.DeviceIdentity.DeviceVariantCollection(SelectedVariantIndex).Description
   '********************************************************************************

  End Function

  ''' <summary>
  ''' True for the three COM modes, IOL_Visit and SIO_and_IOL; any other configured mode gives
  ''' False.
  ''' </summary>
  Function isIOLinkMode() As Boolean
   Select Case PortMode
    Case CI.eConfiguredMode.IOL_COM1, CI.eConfiguredMode.IOL_COM2, _
       CI.eConfiguredMode.IOL_COM3, CI.eConfiguredMode.IOL_Visit, _
       CI.eConfiguredMode.SIO_and_IOL
     isIOLinkMode = True
    Case Else
     isIOLinkMode = False
   End Select

  End Function

  ''' <summary>
  ''' Physics must be set before this is called, because its CommNetProfile and Technology are read
  ''' without a Nothing check. Every value is written as text through ToString, so enums appear by
  ''' name.
  ''' </summary>
  Sub WriteAsXML(ByVal XMLobj As System.Xml.XmlTextWriter)

   With XMLobj

    .WriteStartElement("Port")

    .WriteAttributeString("ModuleName", ModuleName)
    .WriteAttributeString("PortName", PortName)
    .WriteAttributeString("PinName", PinName)
    ' Written as the enum name so that ReadFromXML can rebuild it with System.Enum.Parse.
    .WriteAttributeString("Physics", Physics.CommNetProfile.ToString)
    .WriteAttributeString("Technology", Physics.Technology)
    .WriteAttributeString("id", id.ToString)
    .WriteAttributeString("PortMode", PortMode.ToString)
    .WriteAttributeString("PortModeDetails", PortModeDetails.ToString)
    .WriteAttributeString("DSconfigure", DSconfigure.ToString)
    .WriteAttributeString("InspectionLevel", InspectionLevel.ToString)
    .WriteAttributeString("ConfiguredVendorID", ConfiguredVendorID.ToString)
    .WriteAttributeString("ConfiguredDeviceID", ConfiguredDeviceID.ToString)
    .WriteAttributeString("ConfiguredSerialNumber", ConfiguredSerialNumber)
    .WriteAttributeString("ConfiguredRevisionID", ConfiguredRevisionID.ToString)
    .WriteAttributeString("NbOfInputData", NbOfInputData.ToString)
    .WriteAttributeString("NbOfOutputData", NbOfOutputData.ToString)
    .WriteAttributeString("SelectedVariantIndex", SelectedVariantIndex.ToString)
    .WriteAttributeString("SerialNumber", SerialNumber)
    .WriteAttributeString("ProductId", ProductId)
    .WriteAttributeString("UniqueId", UniqueId.ToString)
    .WriteAttributeString("DSdata", DSdata)
    .WriteAttributeString("DSstate", DSstate.ToString)
    .WriteAttributeString("DeviceConnected", DeviceConnected.ToString)
    .WriteAttributeString("Selected", Selected.ToString)
    .WriteAttributeString("Slot", Slot.ToString)
    .WriteAttributeString("SubSlot", SubSlot.ToString)
    '2009-10-27
    If Not IsNothing(Device) Then
     ' The device writes its own XML nested inside this Port element, before the element is closed
     ' below.
     Device.WriteAsXML(XMLobj)
    End If
    '2009-10-27

    .WriteEndElement() 'Port

   End With

  End Sub

  ''' <summary>
  ''' Rebuilds a port from the element at Path in sXML; Device is not restored here. Each Enum.Parse
  ''' call throws if its attribute is missing or is not a valid member name. The numeric fields use
  ''' Val, which yields 0 for empty or non-numeric text.
  ''' </summary>
  Sub ReadFromXML(ByRef sXML As String, ByVal Path As String)
   Dim eIOLCN As eIOLCommNetProfile
   Dim sTechno As String
   ModuleName = xLib.XmlGetValue(sXML, Path, "ModuleName")

   PortName = xLib.XmlGetValue(sXML, Path, "PortName")

   PinName = xLib.XmlGetValue(sXML, Path, "PinName")

   eIOLCN = System.Enum.Parse(GetType(eIOLCommNetProfile), _
     xLib.XmlGetValue(sXML, Path, "Physics"))
   sTechno = xLib.XmlGetValue(sXML, Path, "Technology")
   ' Physics is always replaced with a new object built from the saved profile and technology, so
   ' any earlier reference is dropped.
   Physics = New clsIOLCommNetProfile(eIOLCN, sTechno)

   ' Val returns a Double, so "12abc" gives 12, and the implicit conversion to Integer rounds any
   ' fraction.
   id = Val(xLib.XmlGetValue(sXML, Path, "id"))
   PortMode = System.Enum.Parse(GetType(CI.eConfiguredMode), _
     xLib.XmlGetValue(sXML, Path, "PortMode"))
   PortModeDetails = CByte(Val(xLib.XmlGetValue(sXML, Path, "PortModeDetails")))
   DSconfigure = System.Enum.Parse(GetType(CI.eDSConfigure), _
     xLib.XmlGetValue(sXML, Path, "DSconfigure"))
   InspectionLevel = System.Enum.Parse(GetType(CI.eInspectionLevel), _
     xLib.XmlGetValue(sXML, Path, "InspectionLevel"))

   ConfiguredVendorID = Val(xLib.XmlGetValue(sXML, Path, "ConfiguredVendorID"))
   ConfiguredDeviceID = Val(xLib.XmlGetValue(sXML, Path, "ConfiguredDeviceID"))
   ConfiguredSerialNumber = xLib.XmlGetValue(sXML, Path, "ConfiguredSerialNumber")
   ConfiguredRevisionID = System.Enum.Parse(GetType(IOLDT_IODI.iIODI.eIOLRevision), _
     xLib.XmlGetValue(sXML, Path, "ConfiguredRevisionID"))

   NbOfInputData = Val(xLib.XmlGetValue(sXML, Path, "NbOfInputData"))
   NbOfOutputData = Val(xLib.XmlGetValue(sXML, Path, "NbOfOutputData"))
   SelectedVariantIndex = CInt(Val(xLib.XmlGetValue(sXML, Path, "SelectedVariantIndex")))

   SerialNumber = xLib.XmlGetValue(sXML, Path, "SerialNumber")
   ProductId = xLib.XmlGetValue(sXML, Path, "ProductId")
   ' UniqueId is a UInt32, so a saved value that is negative or above 4294967295 cannot be
   ' converted.
   UniqueId = Val(xLib.XmlGetValue(sXML, Path, "UniqueId"))

   DSdata = xLib.XmlGetValue(sXML, Path, "DSdata")
   ' DSstate and DeviceConnected are runtime state, so they are reset to fixed values instead of
   ' being read from the saved attributes.
   DSstate = CI.eDSState.Disabled
   DeviceConnected = CI.eDeviceConnected.not_Connected
   ' True only for the exact text "True", which is what Boolean.ToString wrote in WriteAsXML; any
   ' other text, including an empty value, gives False.
   Selected = (xLib.XmlGetValue(sXML, Path, "Selected") = "True")

   Slot = Val(xLib.XmlGetValue(sXML, Path, "Slot"))
   SubSlot = Val(xLib.XmlGetValue(sXML, Path, "SubSlot"))

  End Sub

  ''' <summary>
  ''' Takes the source's Device reference, so both ports then share one device object, and then
  ''' copies every other field.
  ''' </summary>
  Sub CopyFrom(ByRef Source_IOL_Master_Port As clsIOL_Master_Port)
   Device = Source_IOL_Master_Port.Device
   CopyFromWithoutDevice(Source_IOL_Master_Port)
  End Sub

  ''' <summary>
  ''' Copies every field except Device. Physics is assigned by reference, so both ports then share
  ''' one profile object.
  ''' </summary>
  Sub CopyFromWithoutDevice(ByRef Source_IOL_Master_Port As clsIOL_Master_Port)

   ModuleName = Source_IOL_Master_Port.ModuleName
   PortName = Source_IOL_Master_Port.PortName
   PinName = Source_IOL_Master_Port.PinName
   Physics = Source_IOL_Master_Port.Physics
   id = Source_IOL_Master_Port.id

   PortMode = Source_IOL_Master_Port.PortMode
   PortModeDetails = Source_IOL_Master_Port.PortModeDetails
   DSconfigure = Source_IOL_Master_Port.DSconfigure
   InspectionLevel = Source_IOL_Master_Port.InspectionLevel

   ConfiguredVendorID = Source_IOL_Master_Port.ConfiguredVendorID
   ConfiguredDeviceID = Source_IOL_Master_Port.ConfiguredDeviceID
   ConfiguredSerialNumber = Source_IOL_Master_Port.ConfiguredSerialNumber
   ConfiguredRevisionID = Source_IOL_Master_Port.ConfiguredRevisionID
   NbOfInputData = Source_IOL_Master_Port.NbOfInputData
   NbOfOutputData = Source_IOL_Master_Port.NbOfOutputData
   SelectedVariantIndex = Source_IOL_Master_Port.SelectedVariantIndex
   SerialNumber = Source_IOL_Master_Port.SerialNumber
   ProductId = Source_IOL_Master_Port.ProductId
   UniqueId = Source_IOL_Master_Port.UniqueId

   SA = Source_IOL_Master_Port.SA
   DSdata = Source_IOL_Master_Port.DSdata
   DSstate = Source_IOL_Master_Port.DSstate
   ValueSIOOut = Source_IOL_Master_Port.ValueSIOOut
   DeviceConnected = Source_IOL_Master_Port.DeviceConnected
   Selected = Source_IOL_Master_Port.Selected
   Slot = Source_IOL_Master_Port.Slot
   SubSlot = Source_IOL_Master_Port.SubSlot
  End Sub

 End Class

End Interface

''' <summary>
''' Holds one device catalog reference shared across the whole program; nothing shown here assigns
''' it.
''' </summary>
Module modMaster

 '##ModelId=2B6AEF3900C8
 Public DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface

End Module
