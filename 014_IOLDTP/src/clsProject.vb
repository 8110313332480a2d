' Keeps the IO-Link masters of one project in a Hashtable keyed by project id, and turns them into
' a project XML file plus a side folder, and back again. Within this class, CreateNewMaster is
' where masters are built. It picks the catalog master type, attaches the communication layer that
' fits the fieldbus profile, fills instance data from a discovery record and registers the master.
' OpenProject and the 3.1 converter both rebuild masters through it, then restore ports and
' devices and hand the port table to the communication layer again. Save asks, picks a name,
' writes the XML, then copies the catalog files the masters and devices use into the side folder;
' OpenProject imports that folder back into the catalogs before it reads any master. vChanged
' marks unsaved edits: creating, deleting or converting sets it, and Clear, a successful save or a
' successful open clears it.
Imports System.Windows.Forms
Imports IOLDT_C.modCommon

Public Class clsProject
  ''' <summary>
  ''' Stores the catalogs, the two shared low-level links, the device path and the text-lookup
  ''' delegate for later calls. Nothing is loaded here; the project starts with no masters, no file
  ''' name and no unsaved changes.
  ''' </summary>
  Public Sub New(ByRef pMCtg_BL As IOLDT_MC.MasterCatalogBLInterface, ByRef pMCtg_UI As IOLDT_C.CatalogUIInterface, ByRef pDCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, ByRef pDCtg_UI As IOLDT_C.CatalogUIInterface, ByRef pLLI_UDP As IOLDT_CI.CI_LLI, ByRef pLLI_USB As IOLDT_CI.CI_LLI, ByVal pPathToDevices As String, ByRef pmsg As D_msg, ByVal Language As String)
    Masters.Clear()
    MCtg_BL = pMCtg_BL
    MCtg_UI = pMCtg_UI
    DCtg_BL = pDCtg_BL
    DCtg_UI = pDCtg_UI
    LLI_UDP = pLLI_UDP
    LLI_USB = pLLI_USB
    msg = pmsg
    vLanguage = Language
    vChanged = False
    PathToDevices = pPathToDevices
  End Sub
  ''' <summary>
  ''' Device catalog. DCtg_BL resolves device types by IODD name and CRC and supplies the standard
  ''' event and error collections given to each device. DCtg_UI imports device description files
  ''' from a folder when a project is opened.
  ''' </summary>
  Private DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface
  Private DCtg_UI As IOLDT_C.CatalogUIInterface
  ''' <summary>
  ''' Master catalog. MCtg_BL resolves a master type from vendor and device ID, or from a catalog
  ''' key in isInUse. MCtg_UI imports master description files from the project's Master folder.
  ''' </summary>
  Private MCtg_BL As IOLDT_MC.MasterCatalogBLInterface
  Private MCtg_UI As IOLDT_C.CatalogUIInterface
  ''' <summary>
  ''' One low-level link object per transport. CreateNewMaster hands the same object to every UDP or
  ''' USB master rather than creating one per master.
  ''' </summary>
  Private LLI_UDP As IOLDT_CI.CI_LLI
  Private LLI_USB As IOLDT_CI.CI_LLI

  ''' <summary>
  ''' Unsaved-change flag, exposed through Changed. CreateNewMaster, DeleteMaster and
  ''' ConvertProject31 set it; Clear, Save and a successful OpenProject clear it.
  ''' </summary>
  Private vChanged As Boolean = False
  ''' <summary>
  ''' Full path of the project XML. "" means the project has no file yet, which makes Save open the
  ''' file dialog.
  ''' </summary>
  Private vFileName As String = ""
  Private vLanguage As String
  ''' <summary>
  ''' Resets to an empty project with no file name. The catalogs, links, language and device path
  ''' set in the constructor are kept.
  ''' </summary>
  Public Sub Clear()
    Masters.Clear()
    FileName = ""
    vChanged = False
  End Sub
  ''' <summary>
  ''' Language passed to each device built while opening a project. Changing it does not affect
  ''' devices already created.
  ''' </summary>
  Public Property Language() As String
    Get
      Return vLanguage
    End Get
    Set(ByVal value As String)
      vLanguage = value
    End Set
  End Property
  ''' <summary>
  ''' Builds a master from the catalog and registers it under a new key, ParentId &amp; "_M" &amp;
  ''' three digits, one above the highest number already used under that parent. Returns the key, or
  ''' "" when the catalog has no master type for VendorID/DeviceID; in that case nothing is added.
  ''' DF may be Nothing, which leaves the instance data at its defaults.
  ''' </summary>
  Public Function CreateNewMaster(ByVal VendorID As String, ByVal DeviceID As String, ByVal ParentId As String, ByVal DF As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet) As String
    Dim MaxNb As Integer = 0
    Dim i As Integer
    ' Scans each key that starts with ParentId and reads its number from position 12. That is
    ' right after "_M" when ParentId has nine characters, as "SUB_" plus five characters does.
    ' Example: keys SUB_01000_M001 and SUB_01000_M003 give MaxNb 3, so the new key is
    ' SUB_01000_M004.
    For i = 0 To Masters.Count - 1
      If InStr(GetMasterKey(i), ParentId) = 1 Then
        If Val(Mid(GetMasterKey(i), 12)) > MaxNb Then MaxNb = Val(Mid(GetMasterKey(i), 12))
      End If
    Next i
    MaxNb += 1
    ' Right("000" & n, 3) zero-pads to three digits, so 4 becomes "004". From 1000 on, only the
    ' last three digits remain.
    Dim ProjectId As String = ParentId & "_M" & Right("000" & MaxNb, 3)
    Dim MT As IOLDT_MC.clsMasterType = MCtg_BL.GetMasterType(VendorID, DeviceID)
    If IsNothing(MT) Then Return ""
    Dim CI As IOLDT_CI.CI
    Dim LLI As IOLDT_CI.CI_LLI
    ' The communication layer is chosen by fieldbus profile and, for the network profiles, by the
    ' master's tool-communication type. The UDP and USB cases get the shared link object; the
    ' other cases get LLI = Nothing. Unmatched combinations get CI = Nothing, which later makes
    ' HandPortsToCI skip the master.
    Select Case MT.FieldbusInterface.type
      Case IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileEthernet, _
      IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileProfibus, _
      IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileProfinet, _
      IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileEtherCAT
        Select Case MT.FieldbusInterface.MasterToolCommunication.type
          Case IOLDT_MC.clsMasterType.eMasterToolCommunicationType.ELNERO_UDP
            LLI = LLI_UDP
            CI = New IOLDT_CIUDP.clsCI_UDP("", LLI, MT.FieldbusInterface.MasterToolCommunication.revision)
          Case IOLDT_MC.clsMasterType.eMasterToolCommunicationType.CS
            LLI = Nothing
            ' Drops the third and fourth characters of DeviceID before passing it on: "AB12CDEF"
            ' becomes "ABCDEF". DF is dereferenced here, for its program ID and station name.
            Dim DeviceID_Adaptered As String = Mid(DeviceID, 1, 2) & Mid(DeviceID, 5)
            CI = New IOLDT_CICS.clsCI_CS(DF.CommunicationServerProgID, DeviceID_Adaptered, VendorID, DF.NameOfStation, IOLDT_CI.CI.eBuscategory.busCategoryDPV1)
          Case Else
            LLI = Nothing
            CI = Nothing
        End Select
      Case IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileUSB
        LLI = LLI_USB
        CI = New IOLDT_CIUSB.clsCI_USB("", 0, LLI, MT.FieldbusInterface.MasterToolCommunication.revision)
      ' CC-Link takes the vendor ID from the catalog master type instead of the VendorID argument.
      ' It also uses a different bus category from the network case above.
      Case IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileCCLINK
        LLI = Nothing
        Dim DeviceID_Adaptered As String = Mid(DeviceID, 1, 2) & Mid(DeviceID, 5)
        Dim VendorID_Adaptered As String = MT.DeviceIdentity.vendorId
        CI = New IOLDT_CICS.clsCI_CS(DF.CommunicationServerProgID, DeviceID_Adaptered, VendorID_Adaptered, DF.NameOfStation, IOLDT_CI.CI.eBuscategory.busCategoryMC)
      Case Else
        LLI = Nothing
        CI = Nothing
    End Select
    ' From here on the master is used through Master_Interface, and Masters stores that interface.
    Dim NM As IOLDT_M.clsMaster = New IOLDT_M.clsMaster(MT, CI, LLI, DCtg_BL, ProjectId)
    Dim M As IOLDT_M.Master_Interface = NM
    If Not IsNothing(DF) Then
      ' The unique identifier comes from the MAC address for Ethernet, Profinet and EtherCAT, and
      ' from the discovered identifier for USB and CC-Link. For Profibus and any other profile it
      ' is empty.
      Select Case MT.FieldbusInterface.type
        Case IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileEthernet _
        , IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileProfinet _
        , IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileEtherCAT
          M.MasterInstanceData.UniqueDeviceIdentifier = DF.MACAddress
        Case IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileUSB
          M.MasterInstanceData.UniqueDeviceIdentifier = DF.UniqueDeviceIdentifier
        Case IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileCCLINK
          M.MasterInstanceData.UniqueDeviceIdentifier = DF.UniqueDeviceIdentifier
        Case Else
          M.MasterInstanceData.UniqueDeviceIdentifier = ""
      End Select
      M.MasterInstanceData.CommunicationServerProgID = DF.CommunicationServerProgID
      M.MasterInstanceData.MACAddress = DF.MACAddress
      M.MasterInstanceData.RevisionFirmware = DF.Version
      M.MasterInstanceData.RevisionIOLStack = DF.IOStackRevision
      M.MasterInstanceData.NameOfStation = DF.NameOfStation
      M.MasterInstanceData.IPAddress = DF.IPAddress
      ' CommRef is also set from the IP address. OpenProject reads it back into DF.COMPort and
      ' passes it to each device's communication object and master reference.
      M.MasterInstanceData.CommRef = DF.IPAddress
      M.MasterInstanceData.SerialNumber = DF.SerialNumber
    End If
    ' Hashtable.Add throws on a duplicate key. The numbering above yields a number higher than any
    ' existing one under this parent.
    Masters.Add(ProjectId, M)
    ' Ports are handed over right away with the master type's default layout. Code that later
    ' changes port count or modes calls HandPortsToCI again.
    HandPortsToCI(M)
    vChanged = True
    Return ProjectId
  End Function
  ''' <summary>
  ''' Hands the master's ports (slot, subslot, in/out lengths, mode) to its communication layer,
  ''' a copy, by row. The communication-server layer reaches and polls the ports by them.
  ''' </summary>
  Public Sub HandPortsToCI(ByVal M As IOLDT_M.Master_Interface)
    ' Masters built without a communication layer (CI = Nothing in CreateNewMaster) are skipped.
    If IsNothing(M.MCI) Then Exit Sub
    ' The array has exactly GetNbOfPorts entries, indexed by row from 0. A new array replaces the
    ' previous one, so it reflects the port count at the time of the call.
    Dim CP(M.GetNbOfPorts - 1) As IOLDT_CI.CI.clsCIMasterPort
    For r As Integer = 0 To CP.Length - 1
      Dim P As IOLDT_M.Master_Interface.clsIOL_Master_Port = M.IOL_Master_Port_byRow(r)
      CP(r) = New IOLDT_CI.CI.clsCIMasterPort With {.Slot = P.Slot, .SubSlot = P.SubSlot, .NbOfInputData = P.NbOfInputData, .NbOfOutputData = P.NbOfOutputData, .PortMode = P.PortMode}
    Next r
    M.MCI.CI_MasterPorts = CP
  End Sub
  ''' <summary>
  ''' Removing a key that is not present does nothing in a Hashtable, but the project is still
  ''' marked changed.
  ''' </summary>
  Public Sub DeleteMaster(ByVal ProjectKey As String)
    vChanged = True
    Masters.Remove(ProjectKey)
  End Sub
  ''' <summary>
  ''' Keyed by project id string. Index-based access below follows the Hashtable's enumeration
  ''' order, which is neither insertion nor sorted order, so an index holds only until the next add
  ''' or remove.
  ''' </summary>
  Private Masters As New Collections.Hashtable
  Public Function GetMaster(ByVal Key As String) As IOLDT_M.Master_Interface
    ' A Hashtable returns Nothing for an unknown key rather than throwing.
    Return Masters.Item(Key)
  End Function
  Public Function GetNbOfMasters() As Integer
    Return Masters.Count
  End Function
  Public Function GetMaster(ByVal Index As Integer) As IOLDT_M.Master_Interface
    Return Masters.Item(GetMasterKey(Index))
  End Function
  ''' <summary>
  ''' Copies the keys into an array in enumeration order and returns the one at Index, rebuilding
  ''' the array on each call. An Index outside 0 to Count-1 throws IndexOutOfRangeException.
  ''' </summary>
  Public Function GetMasterKey(ByVal Index As Integer) As String
    Dim d As Collections.ICollection = Masters.Keys
    Dim ArrKeys() As String = {}
    For Each key In d
      ReDim Preserve ArrKeys(ArrKeys.Length)
      ArrKeys(ArrKeys.Length - 1) = key.ToString
    Next key
    Return ArrKeys(Index)
  End Function

  ''' <summary>
  ''' Callers read this to decide whether to offer saving; Save and OpenProject reset it.
  ''' </summary>
  Public Property Changed() As Boolean
    Get
      Return vChanged
    End Get
    Set(ByVal value As Boolean)
      vChanged = value
    End Set
  End Property

  Public Property FileName() As String
    Get
      Return vFileName
    End Get
    Set(ByVal value As String)
      vFileName = value
    End Set
  End Property
  ''' <summary>
  ''' Returns the saved file path, or "" when the user declines, cancels the dialog, picks a
  ''' reserved IODD name or the XML cannot be written. With ask True the user is asked first. The
  ''' dialog appears when there is no file name yet or saveAs is True. LastPathSaveAsOpen receives
  ''' the chosen folder.
  ''' </summary>
  Public Function Save(ByRef frm As System.Windows.Forms.Form, ByVal ask As Boolean, ByVal saveAs As Boolean, ByRef LastPathSaveAsOpen As String) As String
    'save
    Dim NewFileName As String

    If ask Then
      If MessageBox.Show(frm, msg.Invoke("WantToSave", "Do you want to save the project?"), cTitel, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
        Return ""
      End If
    End If

    ' With a cancelled or refused dialog, nothing is written and "" is returned.
    If vFileName = "" Or saveAs Then
      NewFileName = SaveAsDialog(LastPathSaveAsOpen)
      If NewFileName = "" Then Return ""
      vFileName = NewFileName
    End If
    ' The XML is written before the folder. If the XML write fails, the folder is not touched and
    ' Changed stays set.
    If vFileName <> "" Then
      If Not WriteProjectFile() Then Return ""
      WriteProjectFolder()
      vChanged = False
    End If
    Return vFileName
  End Function
  ''' <summary>
  ''' Proposes the first free name MyProject_NNN.xml in the last-used folder. With MyProject_001.xml
  ''' and MyProject_002.xml present, it suggests MyProject_003.xml. Returns "" on cancel.
  ''' </summary>
  Private Function SaveAsDialog(ByRef LastPathSaveAsOpen As String) As String
    Dim myStream As New SaveFileDialog()
    myStream.Title = msg.Invoke("SaveProject", "Please save project previous to deletion of devices in catalog")
    With myStream
      .AddExtension = True
      .CheckPathExists = True
      .OverwritePrompt = True
      .RestoreDirectory = True
      .Filter = "Project-Files|*.xml"
      .InitialDirectory = LastPathSaveAsOpen
      Dim i As Integer = 1
      Do While Dir(.InitialDirectory & "\" & "MyProject_" & Right("000" & i, 3) & ".xml", FileAttribute.Normal) <> ""
        i += 1
      Loop
      .FileName = "MyProject_" & Right("000" & i, 3) & ".xml"
      If .ShowDialog() = DialogResult.OK Then
        ' Names ending in -IODD1.0.1.xml or -IODD1.1.xml are refused, because such files share the
        ' .xml extension and would otherwise be overwritten.
        If .FileName Like "*-IODD1.0.1.xml" Or .FileName Like "*-IODD1.1.xml" Then
          MsgBox(msg.Invoke("ErrorIsIODD", "This is the name of an IODD. You can't overwrite it with a project file."), MsgBoxStyle.Exclamation, cTitel)
          Return ""
        End If
        ' Only a confirmed name updates the remembered folder.
        LastPathSaveAsOpen = GetPath(.FileName)
        Return .FileName
      Else
        Return ""
      End If
    End With
  End Function
  ''' <summary>
  ''' Root of the local catalog. Master files are copied from its Master subfolder and device files
  ''' from its IO-Link subfolder.
  ''' </summary>
  Private PathToDevices As String
  ''' <summary>
  ''' Deletes any existing file first so the writer starts from an empty file. A failed delete or
  ''' open shows a rights message and returns False. The file is written in UTF-16 through
  ''' UnicodeEncoding.
  ''' </summary>
  Private Function WriteProjectFile() As Boolean
    If Dir(FileName) <> "" Then
      Try
        Kill(FileName)
      Catch ex As Exception
        MsgBox(msg.Invoke("ErrorUpdateProjectFile", "Error Update ProjectFile: Not enough rights. You have to be Main User or Administrator"), MsgBoxStyle.Critical)
        Return False
      End Try
    End If
    Dim E As New Text.UnicodeEncoding
    Dim XMLWriter As Xml.XmlTextWriter
    Try
      XMLWriter = New Xml.XmlTextWriter(FileName, E)
    Catch ex As Exception
      MsgBox(msg.Invoke("ErrorWriteProjectFile", "Error Write ProjectFile: Not enough rights. You have to be Main User or Administrator"), MsgBoxStyle.Critical, cTitel)
      Return False
    End Try
    With XMLWriter
      .Formatting = Xml.Formatting.Indented
      .Indentation = 4

      .WriteStartDocument()
      ' The root element and namespace attributes must match the checks in OpenProject exactly, or
      ' the file is rejected as an invalid format when opened.
      .WriteStartElement("IOLINK_Device_Tool_Project")
      .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
      .WriteAttributeString("xmlns", "http://www.calvedex.com/IOLDT/2013/09")
      .WriteAttributeString("xsi:schemaLocation", "http://www.calvedex.com/IOLDT/2013/09 elnero-io-link-device-tool-project.xsd")
      .WriteStartElement("DocumentInfo")
      ' Written as Major.Minor.Build. OpenProject compares only the first three characters, so a
      ' file from version 4.0.x passes while one from 4.1.x does not.
      .WriteAttributeString("ToolVersion", My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & _
                            My.Application.Info.Version.Build.ToString)
      .WriteAttributeString("Created", Now.ToString)
      .WriteEndElement()

      Dim i As Integer
      .WriteStartElement("Masters")
      ' Writes one Master element per master in Masters enumeration order. Identification plus the
      ' catalog CRC lets the master type be found again; instance data and each port then
      ' serialize themselves into the same writer.
      For i = 0 To Masters.Count - 1
        Dim IOLM As IOLDT_M.Master_Interface = GetMaster(i)
        .WriteStartElement("Master")
        .WriteAttributeString("Selected", IOLM.Selected.ToString)
        .WriteStartElement("Identification")
        .WriteAttributeString("VendorID", IOLM.MasterType.DeviceIdentity.vendorId)
        .WriteAttributeString("DeviceID", IOLM.MasterType.DeviceIdentity.deviceId)
        .WriteAttributeString("CRC", IOLM.MasterType.Checker_CRC.ToString)
        .WriteEndElement()

        ' The InstanceData element written here carries ProjectId, CommRef and the other
        ' attributes that OpenProject reads back by name.
        IOLM.MasterInstanceData.WriteAsXML(XMLWriter)

        'ports
        Dim nb As Integer
        .WriteStartElement("Ports")
        For nb = 0 To IOLM.GetNbOfPorts - 1
          ' Ports are written by index from 0 to GetNbOfPorts-1, and OpenProject places each one
          ' back by its id attribute.
          IOLM.IOL_Master_Port(nb).WriteAsXML(XMLWriter)
        Next nb
        .WriteEndElement()
        .WriteEndElement()
      Next i
      .WriteEndElement()

      .WriteEndElement()
      ' Closing flushes the document, so FullControlFile runs only on a complete file.
      .Close()
    End With
    XMLWriter = Nothing
    FullControlFile(FileName)
    Return True
  End Function
  ''' <summary>
  ''' Mirrors the catalog files the project uses into a folder next to the project file, named after
  ''' it without extension; OpenProject imports them back into the catalogs. Example: C:\P\Line1.xml
  ''' gets C:\P\Line1\Master and C:\P\Line1\IO-Link.
  ''' </summary>
  Private Sub WriteProjectFolder()
    Dim DirFolder As String = GetPath(FileName) & "\" & GetFileWOE(FileName)
    MKDIRFullControl(DirFolder)
    MKDIRFullControl(DirFolder & "\IO-Link")
    MKDIRFullControl(DirFolder & "\Master")
    'Remove all files in project folder
    If Dir(DirFolder & "\*.*", FileAttribute.Normal) <> "" Then Kill(DirFolder & "\*.*")
    If Dir(DirFolder & "\IO-Link\*.*", FileAttribute.Normal) <> "" Then
      Try
        Kill(DirFolder & "\IO-Link\*.*")
      Catch ex As Exception
      End Try
    End If
    If Dir(DirFolder & "\Master\*.*", FileAttribute.Normal) <> "" Then Kill(DirFolder & "\Master\*.*")

    'Copy files in folder
    Dim i As Integer
    Dim FileToCopy As String
    For i = 0 To Masters.Count - 1
      Dim IOLM As IOLDT_M.Master_Interface = GetMaster(i)
      FileToCopy = ""
      ' Copies the master's description file, logo and picture in turn. On the first failure the
      ' rest are skipped. A message appears only if the file that failed is not already in the
      ' target folder.
      Try
        FileToCopy = IOLM.MasterType.DocumentInfo.fileName
        My.Computer.FileSystem.CopyFile(PathToDevices & "\Master\" & FileToCopy, DirFolder & "\Master\" & FileToCopy, True)
        FullControlFile(DirFolder & "\Master\" & FileToCopy)
        FileToCopy = IOLM.MasterType.DocumentInfo.fileNameLogo
        My.Computer.FileSystem.CopyFile(PathToDevices & "\Master\" & FileToCopy, DirFolder & "\Master\" & FileToCopy, True)
        FullControlFile(DirFolder & "\Master\" & FileToCopy)
        FileToCopy = IOLM.MasterType.DocumentInfo.fileNamePicture
        My.Computer.FileSystem.CopyFile(PathToDevices & "\Master\" & FileToCopy, DirFolder & "\Master\" & FileToCopy, True)
        FullControlFile(DirFolder & "\Master\" & FileToCopy)
      Catch ex As Exception
        If Not My.Computer.FileSystem.FileExists(DirFolder & "\Master\" & FileToCopy) Then MsgBox(msg.Invoke("ContentIOLMFolderCorrupt", "Content of Master Folder is corrupt"), MsgBoxStyle.Critical)
      End Try
      Dim nb As Integer
      For nb = 0 To IOLM.GetNbOfPorts - 1
        ' Ports without a device, or whose device has no device type (a generic device),
        ' contribute no files.
        If IsNothing(IOLM.IOL_Master_Port(nb).Device) Then Continue For
        If IsNothing(IOLM.IOL_Master_Port(nb).Device.DeviceType) Then Continue For
        'copy all required files of the IODD according to IO-LINK test specification
        'used DD
        Dim AssociatedFile As IOLDT_DC.clsIODD.s_AssociatedFiles
        ' Each device copies every file its type lists in UsedIODDFiles. A failure is reported
        ' only when that file is missing from the target afterwards.
        For Each AssociatedFile In IOLM.IOL_Master_Port(nb).Device.DeviceType.UsedIODDFiles
          Try
            My.Computer.FileSystem.CopyFile(PathToDevices & "\IO-Link\" & AssociatedFile.Name, DirFolder & "\IO-Link\" & AssociatedFile.Name, True)
            FullControlFile(DirFolder & "\IO-Link\" & AssociatedFile.Name)
          Catch ex As Exception
            If Not My.Computer.FileSystem.FileExists(DirFolder & "\IO-Link\" & AssociatedFile.Name) Then MsgBox(msg.Invoke("ContentIOLFolderCorrupt", "Content of IO-Link Folder is corrupt. File missing: " & AssociatedFile.Name), MsgBoxStyle.Critical)
          End Try
        Next AssociatedFile

        'used deviceGUI file
        FileToCopy = IOLM.IOL_Master_Port(nb).Device.DeviceType.DeviceGUI_FileName
        ' Continue For moves to the next port; the GUI file is the last step for a port, and its
        ' copy errors are ignored.
        If FileToCopy = "" Then Continue For
        Try
          My.Computer.FileSystem.CopyFile(PathToDevices & "\IO-Link\" & FileToCopy, DirFolder & "\IO-Link\" & FileToCopy, True)
        Catch ex As Exception
        End Try
      Next nb
    Next i
  End Sub
  ''' <summary>
  ''' Shows an open dialog starting in Path and forwards the chosen file to OpenProject. Returns ""
  ''' on cancel, otherwise whatever OpenProject returns.
  ''' </summary>
  Public Function OpenDialog(ByVal Path As String, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole, ByRef TCIupdateRequired As Boolean) As String
    Dim DialogBox As OpenFileDialog = New OpenFileDialog
    DialogBox.Title = msg.Invoke("OpenProject", "Open project")
    DialogBox.Filter = "Project-Files|*.xml"
    DialogBox.Multiselect = False
    DialogBox.InitialDirectory = Path
    If DialogBox.ShowDialog() = DialogResult.OK Then
      Return OpenProject(DialogBox.FileName, UserRole, TCIupdateRequired)
    Else
      Return ""
    End If
  End Function
  ''' <summary>
  ''' Loads a project file in three steps. It imports the catalog files from the side folder, checks
  ''' the header and version, then rebuilds each master through CreateNewMaster and restores its
  ''' ports, devices and saved values. Returns the file name on success, or "" when the format is
  ''' invalid and no 3.1 conversion succeeds. Masters is not cleared here, so callers wanting a
  ''' fresh project call Clear first.
  ''' </summary>
  Public Function OpenProject(ByVal FileName As String, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole, ByRef TCIupdateRequired As Boolean) As String
    '----------------------------------------------
    ' Open Project
    '----------------------------------------------
    vFileName = FileName
    ' Set True below only when the Master folder import reports invalid XML.
    TCIupdateRequired = False
    'catalog IO-Link
    Dim ProjectDir As String = GetPathWithSlash(FileName) & GetFileWOE(FileName)
    If My.Computer.FileSystem.DirectoryExists(ProjectDir & "\IO-Link") Then
      ProjectDir = ProjectDir & "\IO-Link"
    End If

    ' Both catalog imports run before any master is created, because CreateNewMaster and the
    ' device lookups below resolve types only through the catalogs.
    DCtg_UI.ImportDeviceTypes(ProjectDir, IOLDT_C.CatalogUIInterface.eRange.RangeAll, "")

    'catalog Master
    Dim XMLpath As String
    XMLpath = GetPathWithSlash(FileName) & GetFileWOE(FileName) & "\Master"
    Dim ErrCode As IOLDT_C.clsErr.Code = MCtg_UI.ImportDeviceTypes(XMLpath, IOLDT_C.CatalogUIInterface.eRange.RangeAll, "")
    Select Case ErrCode
      Case IOLDT_C.clsErr.Code.eInvalidXML
        TCIupdateRequired = True
      Case Else
    End Select

    ' The whole file is read as text and queried through xLib by path strings such as
    ' Masters\Master(0)\Ports\Port(2).
    Dim sPrj As String = My.Computer.FileSystem.ReadAllText(FileName)
    Dim path As String = "IOLINK_Device_Tool_Project"
    If xLib.XmlGetValue(sPrj, path, "xmlns:xsi") <> "http://www.w3.org/2001/XMLSchema-instance" Then GoTo InvalidFormat
    If xLib.XmlGetValue(sPrj, path, "xmlns") <> "http://www.calvedex.com/IOLDT/2013/09" Then GoTo InvalidFormat
    If xLib.XmlGetValue(sPrj, path, "xsi:schemaLocation") <> "http://www.calvedex.com/IOLDT/2013/09 elnero-io-link-device-tool-project.xsd" Then GoTo InvalidFormat
    path = "IOLINK_Device_Tool_Project\DocumentInfo"
    Dim ToolVersion As String = xLib.XmlGetValue(sPrj, path, "ToolVersion")
    Dim Created As String = xLib.XmlGetValue(sPrj, path, "Created")
    ' With the CustomV5 bit set in Custom.AddIn.C8, both 4.0 and 5.0 files are accepted; otherwise
    ' only 4.0. Any mismatch jumps to the 3.1 conversion path.
    If ((Custom.AddIn.C8 And Custom.AddIn.CustomV5) > 0) Then
      If (Mid(ToolVersion, 1, 3) <> "5.0" And Mid(ToolVersion, 1, 3) <> "4.0") Then GoTo InvalidFormat
    Else
      If Mid(ToolVersion, 1, 3) <> "4.0" Then GoTo InvalidFormat
    End If

    path = "IOLINK_Device_Tool_Project\Masters\Master"
    Dim nbOfMstr As Integer = xLib.XmlGetNumberOfElements(sPrj, path)
    Dim j, i As Integer
    For j = 0 To nbOfMstr - 1
      Dim ss As String = path & "(" & j & ")"
      Dim VendorID As String = xLib.XmlGetValue(sPrj, ss & "\Identification", "VendorID")
      Dim DeviceID As String = xLib.XmlGetValue(sPrj, ss & "\Identification", "DeviceID")
      Dim ProjectID As String = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "ProjectId")
      Dim InstanceID As Integer = Val(Mid(xLib.XmlGetValue(sPrj, ss & "\InstanceData", "InstanceId"), 3))
      ' The saved instance data is packed into a discovery record, so CreateNewMaster fills the
      ' master the same way as one just discovered. Subnet mask, protocol revision, IP mode and
      ' WriteNetworkName are not read from the file and get fixed values.
      Dim DF As New IOLDT_CI.CI_LLI.clsMasterDiscoveryGet
      DF.CommunicationServerProgID = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "CommunicationServerProgID")
      DF.UniqueDeviceIdentifier = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "UniqueDeviceIdentifier")
      DF.SerialNumber = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "SerialNumber")
      DF.Version = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "RevisionFirmware")
      DF.IOStackRevision = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "RevisionIOLStack")
      DF.IPAddress = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "IPAddress")
      DF.MACAddress = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "MACAddress")
      DF.NameOfStation = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "NameOfStation")
      DF.VendorID = xLib.XmlGetValue(sPrj, ss & "\Identification", "VendorID")
      DF.DeviceID = xLib.XmlGetValue(sPrj, ss & "\Identification", "DeviceID")
      DF.COMPort = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "CommRef")
      DF.USB_DeviceId = xLib.XmlGetValue(sPrj, ss & "\InstanceData", "UniqueDeviceIdentifier")
      DF.SubnetMask = ""
      DF.DiscoveryProtocolRevision = 16
      DF.IPAddressMode = IOLDT_CI.CI_LLI.eIPAddressMode.DefinedByDD
      DF.WriteNetworkName = False
      'delete old project id format
      ProjectID = Mid(ProjectID, 1, InStr(ProjectID, "_M") - 1)
      Dim ProjectKey As String = CreateNewMaster(VendorID, DeviceID, ProjectID, DF)
      ' A master whose type is missing from the catalog is reported and skipped together with its
      ' ports; the remaining masters still load.
      If ProjectKey = "" Then
        MsgBox(msg.Invoke("OpenProjectError", "Failure with open project: Master DD does not exist. Please import required IOLM and try to reload the project. Master: ") & VendorID & " " & DeviceID, MsgBoxStyle.Critical, cTitel)
        Continue For
      End If
      Dim myMaster As IOLDT_M.Master_Interface = Masters(ProjectKey)

      myMaster.Selected = xLib.XmlGetValue(sPrj, ss, "Selected") = "True"
      Dim ProjectNbOfPorts As Integer = myMaster.GetNbOfPorts
      ' The port count comes from the highest saved port id, rounded up to a whole multiple of the
      ' master type's own count. With 4 ports per type: highest id 5 gives (5 \ 4 + 1) * 4 = 8;
      ' highest id 3 gives 4; no ports gives -1 \ 4 = 0, so 4.
      Dim nb As Integer = xLib.XmlGetNumberOfElements(sPrj, ss & "\Ports\Port")
      Dim MaxPortNumber As Integer = -1
      For i = 0 To nb - 1
        Dim PP As String = ss & "\Ports\Port(" & i & ")"
        Dim pID As Integer = Val(xLib.XmlGetValue(sPrj, PP, "id"))
        If pID > MaxPortNumber Then MaxPortNumber = pID
      Next i
      'find multiple of ProjectNbOfPorts to number of Ports
      Dim NewNbOfPorts As Integer
      NewNbOfPorts = (MaxPortNumber \ ProjectNbOfPorts + 1) * ProjectNbOfPorts
      myMaster.SetNbOfPorts(NewNbOfPorts)
      ' Every port starts as not used, so ports absent from the file stay unused instead of
      ' keeping the type's defaults.
      For r As Integer = 0 To NewNbOfPorts - 1
        myMaster.IOL_Master_Port(r).PortMode = IOLDT_CI.CI.eConfiguredMode.portNotUse
      Next r
      For i = 0 To nb - 1
        Dim PP As String = ss & "\Ports\Port(" & i & ")"
        Dim PortID As Integer
        PortID = Val(xLib.XmlGetValue(sPrj, PP, "id"))
        ' The port id doubles as the port index. The port element restores its own settings before
        ' any device is attached.
        myMaster.IOL_Master_Port(PortID).ReadFromXML(sPrj, PP)
        Dim DevIODD As String = xLib.XmlGetValue(sPrj, PP & "\Device\Identification", "IODD")
        If DevIODD <> "" Then
          Dim DevCRC As String = xLib.XmlGetValue(sPrj, PP & "\Device\Identification", "CRC")
          ' Looks up the device type by IODD name and CRC. When none matches, the port keeps its
          ' settings but gets no device.
          Dim DeviceType As IOLDT_DC.clsDeviceType = DCtg_BL.DeviceType(DevIODD, DevCRC)
          If DevIODD <> "" And (Not IsNothing(DeviceType)) Then
            ' DevMaster and DeviceCom tie the device to this master, its port and its
            ' communication layer. The same construction appears for generic devices and in the
            ' 3.1 converter.
            Dim DevMaster As IOLDT_D.Device_Interface.clsMyMaster = New IOLDT_D.Device_Interface.clsMyMaster(myMaster.MasterInstanceData.ProjectId _
                                                                                                          , myMaster.MasterInstanceData.CommRef _
                                                                                                          , myMaster.MasterType.GetDeviceName _
                                                                                                          , myMaster.IOL_Master_Port(PortID).PortName _
                                                                                                          , myMaster.IOL_Master_Port(PortID).PinName _
                                                                                                          , myMaster.IOL_Master_Port(PortID).id)

            Dim DeviceCom As IOLDT_D.Device_Comm_Interface = New IOLDT_M.clsDeviceCom(myMaster.IOL_Master_Port(PortID), myMaster.MCI, myMaster.MasterInstanceData.CommRef, myMaster.IOL_Master_Port(PortID).id)
            myMaster.IOL_Master_Port(PortID).Device = New IOLDT_D.clsDevice(DeviceType _
                                                                            , Nothing _
                                                                            , myMaster.IOL_Master_Port(PortID).SelectedVariantIndex _
                                                                            , DeviceCom _
                                                                            , UserRole _
                                                                            , vLanguage _
                                                                            , DevMaster _
                                                                            , DCtg_BL.StdEventCollection _
                                                                            , DCtg_BL.StdErrorCollection)
            myMaster.IOL_Master_Port(PortID).Device.Selected = xLib.XmlGetValue(sPrj, PP & "\Device", "selected") = "True"
            'read all instance value
            Dim NbOfVariables As Integer = xLib.XmlGetNumberOfElements(sPrj, PP & "\Device\Variables\Variable")
            Dim k As Integer
            For k = 0 To NbOfVariables - 1
              Dim variableId As String = xLib.XmlGetValue(sPrj, PP & "\Device\Variables\Variable(" & k & ")", "variableID")
              Dim D As IOLDT_DC.clsDeviceType.clsVariable = DeviceType.ProfileBody.DeviceFunction.GetVariable(variableId)
              ' Variables with index 40 or 41 are not restored from the file.
              If Not (D.index = 40 Or D.index = 41) Then
                Dim VarInst As IOLDT_D.clsVariableInstance = myMaster.IOL_Master_Port(PortID).Device.VariableInstance(D.index)
                Dim nbItems As Integer = xLib.XmlGetNumberOfElements(sPrj, PP & "\Device\Variables\Variable(" & k & ")\Item")
                Dim nbItem As Integer
                For nbItem = 0 To nbItems - 1
                  Dim Path2 As String = PP & "\Device\Variables\Variable(" & k & ")\Item(" & nbItem & ")"
                  ' Each item is addressed by its subindex. The state text must name a member of
                  ' e_VariableState, because Enum.Parse throws on any other text.
                  Dim item As Integer = Val(xLib.XmlGetValue(sPrj, Path2, "subindex"))
                  Dim state As String = xLib.XmlGetValue(sPrj, Path2, "state")
                  Dim err As UInt16 = Val(xLib.XmlGetValue(sPrj, Path2, "error"))
                  Dim value As String = xLib.XmlGetValue(sPrj, Path2, "value")

                  VarInst.Value.InstanceItemValue(item).State = System.Enum.Parse(GetType(IOLDT_D.e_VariableState), state)
                  VarInst.Value.InstanceItemValue(item).Err = err
                  VarInst.Value.InstanceItemValue(item).Value = value
                Next
              End If
            Next k

            ' The collapse states of each menu section are replaced by the values saved in the
            ' file, or by an empty list when the section has no rows.
            ReadCollapsedStates(sPrj, PP & "\Device\MenuCollapseStates\ProcessData\Row", myMaster.IOL_Master_Port(PortID).Device.MenuCollapseStates.ProcessData)
            ReadCollapsedStates(sPrj, PP & "\Device\MenuCollapseStates\Identification\Row", myMaster.IOL_Master_Port(PortID).Device.MenuCollapseStates.Identification)
            ReadCollapsedStates(sPrj, PP & "\Device\MenuCollapseStates\Observation\Row", myMaster.IOL_Master_Port(PortID).Device.MenuCollapseStates.Observation)
            ReadCollapsedStates(sPrj, PP & "\Device\MenuCollapseStates\Parameter\Row", myMaster.IOL_Master_Port(PortID).Device.MenuCollapseStates.Parameter)
            ReadCollapsedStates(sPrj, PP & "\Device\MenuCollapseStates\Diagnosis\Row", myMaster.IOL_Master_Port(PortID).Device.MenuCollapseStates.Diagnosis)
          End If
        Else
          ' Without an IODD, a GenericDevice element with a vendor ID above 0 creates a device
          ' from identity values only. A vendor ID of 0 leaves the port without a device.
          Dim GenericVendorId As Integer = Val(xLib.XmlGetValue(sPrj, PP & "\GenericDevice", "vendorId"))
          If GenericVendorId > 0 Then
            Dim DeviceType As IOLDT_D.Device_Interface.clsGenericDevice = New IOLDT_D.Device_Interface.clsGenericDevice
            DeviceType.vendorId = GenericVendorId
            DeviceType.deviceId = Val(xLib.XmlGetValue(sPrj, PP & "\GenericDevice", "deviceId"))
            DeviceType.productId = xLib.XmlGetValue(sPrj, PP & "\GenericDevice", "productId")
            Dim id As String = xLib.XmlGetValue(sPrj, PP & "\GenericDevice", "revisionId")
            DeviceType.revisionId = System.Enum.Parse(GetType(IOLDT_IODI.iIODI.eIOLRevision), id)

            Dim DevMaster As IOLDT_D.Device_Interface.clsMyMaster = New IOLDT_D.Device_Interface.clsMyMaster(myMaster.MasterInstanceData.ProjectId _
                                                                                                          , myMaster.MasterInstanceData.CommRef _
                                                                                                          , myMaster.MasterType.GetDeviceName _
                                                                                                          , myMaster.IOL_Master_Port(PortID).PortName _
                                                                                                          , myMaster.IOL_Master_Port(PortID).PinName _
                                                                                                          , myMaster.IOL_Master_Port(PortID).id)

            Dim DeviceCom As IOLDT_D.Device_Comm_Interface = New IOLDT_M.clsDeviceCom(myMaster.IOL_Master_Port(PortID), myMaster.MCI, myMaster.MasterInstanceData.CommRef, myMaster.IOL_Master_Port(PortID).id)
            myMaster.IOL_Master_Port(PortID).Device = New IOLDT_D.clsDevice(Nothing _
                                                                            , DeviceType _
                                                                            , myMaster.IOL_Master_Port(PortID).SelectedVariantIndex _
                                                                            , DeviceCom _
                                                                            , UserRole _
                                                                            , vLanguage _
                                                                            , DevMaster _
                                                                            , DCtg_BL.StdEventCollection _
                                                                            , DCtg_BL.StdErrorCollection)
          End If
        End If
      Next i
      ' Called again because the port count and modes changed after CreateNewMaster first handed
      ' the ports over.
      HandPortsToCI(myMaster)
    Next j
    ' A successful open clears the change flag, even though CreateNewMaster set it for each
    ' master.
    vChanged = False
    Return vFileName
InvalidFormat:
    ' A header or version mismatch lands here. With the CustomImport31 bit set, the file is tried
    ' as the older format. A successful conversion returns its name, with Changed left True by
    ' ConvertProject31.
    If (Custom.AddIn.C8 And Custom.AddIn.CustomImport31) > 0 Then
      Dim ConvertedFile As String = OpenProject31(FileName, UserRole, TCIupdateRequired)
      If ConvertedFile <> "" Then
        MsgBox(msg.Invoke("Project31Format", "Old format 3.1 of the project file was found. The project will be converted to the new format."), MsgBoxStyle.Exclamation)
        Return ConvertedFile
      End If
    End If
    MsgBox(msg.Invoke("NotValidProjectFormat", "Format of project file is not valid."), MsgBoxStyle.Exclamation)
    ' With vFileName cleared, a later Save opens the dialog instead of writing to the rejected
    ' file.
    vFileName = ""
    Return vFileName
  End Function
  ''' <summary>
  ''' Replaces values with a new array holding the value attribute of each Row element, in order.
  ''' ByRef means the caller's field receives the new array. Non-numeric values become 0 through
  ''' Val.
  ''' </summary>
  Private Sub ReadCollapsedStates(ByRef sPrj As String, ByVal Path As String, ByRef values() As Integer)
    ReDim values(-1)
    Dim nb As Integer = xLib.XmlGetNumberOfElements(sPrj, Path)
    Dim nbItem As Integer
    For nbItem = 0 To nb - 1
      ReDim Preserve values(values.Length)
      values(values.Length - 1) = Val(xLib.XmlGetValue(sPrj, Path & "(" & nbItem & ")", "value"))
    Next nbItem
  End Sub ' ReadCollapsedStates
    ''' <summary>
    ''' A key starting with "D_" is compared with the device type on every port, matching device ID,
    ''' vendor ID and IO-Link revision. A key starting with "M_" is compared with every master's
    ''' type by device and vendor ID. Any other key returns False.
    ''' </summary>
    Public Function isInUse(ByVal key As String) As Boolean
        'return true if an IOL Device or masters is still in use in the project.

        If Mid(key, 1, 2) = "D_" Then
            Dim DD_newDevice As IOLDT_DC.clsDeviceType = DCtg_BL.DeviceType(key, False)
            Dim nbM As Integer
            For nbM = 0 To GetNbOfMasters() - 1
                Dim M As IOLDT_M.Master_Interface = GetMaster(nbM)
                Dim nbP As Integer
                For nbP = 0 To M.GetNbOfPorts - 1
                    If Not IsNothing(M.IOL_Master_Port(nbP).Device) Then
                        If Not IsNothing(M.IOL_Master_Port(nbP).Device.DeviceType) Then
                            With DD_newDevice
                                If DD_newDevice.ProfileBody.DeviceIdentity.deviceId = M.IOL_Master_Port(nbP).Device.DeviceType.ProfileBody.DeviceIdentity.deviceId And _
                                  DD_newDevice.ProfileBody.DeviceIdentity.vendorId = M.IOL_Master_Port(nbP).Device.DeviceType.ProfileBody.DeviceIdentity.vendorId And _
                                  DD_newDevice.IOLCommNetProfile.IOLRevision = M.IOL_Master_Port(nbP).Device.DeviceType.IOLCommNetProfile.IOLRevision Then
                                    Return True 'device exists
                                End If
                            End With
                        End If
                    End If
                Next nbP
            Next nbM
        End If

        If Mid(key, 1, 2) = "M_" Then
            Dim DD_newMaster As IOLDT_MC.clsMasterType = MCtg_BL.GetMasterType(key)
            Dim nbM As Integer
            For nbM = 0 To GetNbOfMasters() - 1
                Dim M As IOLDT_M.Master_Interface = GetMaster(nbM)
                With DD_newMaster
                    If DD_newMaster.DeviceIdentity.deviceId = M.MasterType.DeviceIdentity.deviceId And _
                      DD_newMaster.DeviceIdentity.vendorId = M.MasterType.DeviceIdentity.vendorId Then
                        Return True 'master exists
                    End If
                End With
            Next nbM
        End If
        Return False
    End Function
    ''' <summary>
    ''' Loads an old 3.1 project with clsProject31 and converts it into masters of this project.
    ''' Returns FileName on success, or "" when LoadProjectFile returns non-zero. The file itself is
    ''' not rewritten here.
    ''' </summary>
    Public Function OpenProject31(ByVal FileName As String, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole, ByRef TCIupdateRequired As Boolean) As String
        Dim P31 As clsProject31 = New clsProject31
        Dim ret As Integer = P31.LoadProjectFile(FileName)
        If ret <> 0 Then Return ""
        'convert Project file to new format
        If ConvertProject31(P31, FileName, UserRole, TCIupdateRequired) = True Then Return FileName Else Return ""
    End Function
    ''' <summary>
    ''' Each 3.1 entry whose Icon_sel is "INTERFACE" becomes a master; its ports come from
    ''' IOL_Master_Ports and its devices are found among the other entries by path name. Device
    ''' files are imported from the project folder itself, without the IO-Link subfolder check.
    ''' Returns True in every case.
    ''' </summary>
    Private Function ConvertProject31(ByRef P31 As clsProject31, ByVal FileName As String, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole, ByRef TCIupdateRequired As Boolean) As Boolean
        'catalog IO-Link
        TCIupdateRequired = False
        Dim ProjectDir As String = GetPathWithSlash(FileName) & GetFileWOE(FileName)
        DCtg_UI.ImportDeviceTypes(ProjectDir, IOLDT_C.CatalogUIInterface.eRange.RangeAll, "")
        ' Set before any master is built, so the converted project counts as unsaved.
        vChanged = True
        For Each d As clsProject31.s_Device In P31.Devices
            If (d.CatalogInfo.Icon_sel = "INTERFACE") Then
                Dim Key_Path As String = d.Path.Name
                Dim NewMaster As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet = New IOLDT_CI.CI_LLI.clsMasterDiscoveryGet
                NewMaster.CommunicationServerProgID = ""
                NewMaster.UniqueDeviceIdentifier = d.Config.MacAddress
                NewMaster.SerialNumber = d.Config.SerialNumber
                NewMaster.Version = ""
                NewMaster.IOStackRevision = ""
                NewMaster.IPAddress = d.Config.IPAddress
                NewMaster.MACAddress = d.Config.MacAddress
                NewMaster.NameOfStation = d.Config.NameOfStation
                NewMaster.VendorID = d.CatalogInfo.VendorId
                NewMaster.DeviceID = d.CatalogInfo.DeviceId
                NewMaster.COMPort = d.Config.IPAddress
                NewMaster.USB_DeviceId = d.Config.MacAddress
                NewMaster.SubnetMask = "255.255.255.0"
                NewMaster.DiscoveryProtocolRevision = 16
                NewMaster.IPAddressMode = IOLDT_CI.CI_LLI.eIPAddressMode.DefinedByDD
                NewMaster.WriteNetworkName = False
                ' The parent id is "SUB_" plus characters 5 and 6 of the entry's path name plus
                ' "000". That makes nine characters, which puts the _M number at position 12 where
                ' CreateNewMaster reads it.
                Dim ParentId As String = "SUB_" & Mid(Key_Path, 5, 2) & "000"
                Dim ProjectKey As String = CreateNewMaster(NewMaster.VendorID, NewMaster.DeviceID, ParentId, NewMaster)
                If ProjectKey = "" Then
                    MsgBox(msg.Invoke("OpenProjectError", "Failure with open project: Master DD does not exist. Please import required IOLM and try to reload the project. Master: ") & NewMaster.VendorID _
                           & " " & NewMaster.DeviceID, MsgBoxStyle.Critical, cTitel)
                Else
                    Dim myMaster As IOLDT_M.Master_Interface = Masters(ProjectKey)

                    myMaster.Selected = d.Path.IsSelected
                    Dim ProjectNbOfPorts As Integer = myMaster.GetNbOfPorts
                    Dim nbPorts As Integer = d.IOL_Master_Ports.Length
                    Dim MaxPortNumber As Integer = -1
                    Dim NewNbOfPorts As Integer
                    ' MaxPortNumber is not raised from the 3.1 ports, so the count equals the
                    ' master type's own. With 4 ports: -1 \ 4 = 0 in VB integer division, giving
                    ' (0 + 1) * 4 = 4.
                    NewNbOfPorts = (MaxPortNumber \ ProjectNbOfPorts + 1) * ProjectNbOfPorts
                    myMaster.SetNbOfPorts(NewNbOfPorts)
                    Dim x As Integer
                    For x = 0 To NewNbOfPorts - 1
                        myMaster.IOL_Master_Port(x).PortMode = IOLDT_CI.CI.eConfiguredMode.portNotUse
                    Next x
                    Dim i As Integer
                    For i = 0 To nbPorts - 1
                        Dim PortID As Integer
                        ' Port settings are copied by the 3.1 port's id. The configured vendor and
                        ' device IDs arrive as text and are converted with Val.
                        PortID = d.IOL_Master_Ports(i).id
                        myMaster.IOL_Master_Port(PortID).ConfiguredDeviceID = Val(d.IOL_Master_Ports(i).DeviceID)
                        myMaster.IOL_Master_Port(PortID).ConfiguredVendorID = Val(d.IOL_Master_Ports(i).VendorID)
                        myMaster.IOL_Master_Port(PortID).ConfiguredRevisionID = d.IOL_Master_Ports(i).ConfiguredRevisionID
                        myMaster.IOL_Master_Port(PortID).ConfiguredSerialNumber = d.IOL_Master_Ports(i).SerialNumber
                        myMaster.IOL_Master_Port(PortID).NbOfInputData = d.IOL_Master_Ports(i).NbOfInputData
                        myMaster.IOL_Master_Port(PortID).NbOfOutputData = d.IOL_Master_Ports(i).NbOfOutputData
                        myMaster.IOL_Master_Port(PortID).DSconfigure = d.IOL_Master_Ports(i).DSconfigure
                        myMaster.IOL_Master_Port(PortID).InspectionLevel = d.IOL_Master_Ports(i).Validation
                        myMaster.IOL_Master_Port(PortID).DSdata = d.IOL_Master_Ports(i).DSdata
                        'read device
                        'find device
                        Dim foundDevice As clsProject31.s_Device = Nothing
                        Dim found As Boolean = False
                        ' The device for port i is the entry whose path contains "IOL_" followed
                        ' by the master's path name, with the port number after one separator
                        ' character. Example: for master "ABCD01" and device "IOL_ABCD01_2", the
                        ' name starts at 5, so 5 + 6 + 1 = 12 and Mid yields "2". The number is
                        ' matched against loop index i, not PortID.
                        For Each foundDevice In P31.Devices
                            If InStr(foundDevice.Path.Name, "IOL_" & d.Path.Name) > 0 Then
                                Dim p As Integer = Val(Mid(foundDevice.Path.Name, InStr(foundDevice.Path.Name, d.Path.Name) + d.Path.Name.Length + 1))
                                If p = i Then
                                    found = True
                                    Exit For
                                End If
                            End If
                        Next foundDevice
                        If found Then
                            ' Only the first listed IODD file is used, and the catalog lookup runs
                            ' with an empty CRC.
                            Dim DevIODD As String = foundDevice.CatalogInfo.IODD_Files(0).IODD
                            If DevIODD <> "" Then
                                Dim DevCRC As String = ""
                                Dim DeviceType As IOLDT_DC.clsDeviceType = DCtg_BL.DeviceType(DevIODD, DevCRC)
                                If DevIODD <> "" And (Not IsNothing(DeviceType)) Then
                                    Dim DevMaster As IOLDT_D.Device_Interface.clsMyMaster = New IOLDT_D.Device_Interface.clsMyMaster(myMaster.MasterInstanceData.ProjectId _
                                                                                                                                    , myMaster.MasterInstanceData.CommRef _
                                                                                                                                    , myMaster.MasterType.GetDeviceName _
                                                                                                                                    , myMaster.IOL_Master_Port(PortID).PortName _
                                                                                                                                    , myMaster.IOL_Master_Port(PortID).PinName _
                                                                                                                                    , myMaster.IOL_Master_Port(PortID).id)

                                    Dim DeviceCom As IOLDT_D.Device_Comm_Interface = New IOLDT_M.clsDeviceCom(myMaster.IOL_Master_Port(PortID), myMaster.MCI, myMaster.MasterInstanceData.CommRef, myMaster.IOL_Master_Port(PortID).id)
                                    myMaster.IOL_Master_Port(PortID).Device = New IOLDT_D.clsDevice(DeviceType _
                                                                                                    , Nothing _
                                                                                                    , myMaster.IOL_Master_Port(PortID).SelectedVariantIndex _
                                                                                                    , DeviceCom _
                                                                                                    , UserRole _
                                                                                                    , vLanguage _
                                                                                                    , DevMaster _
                                                                                                    , DCtg_BL.StdEventCollection _
                                                                                                    , DCtg_BL.StdErrorCollection)
                                    myMaster.IOL_Master_Port(PortID).Device.Selected = foundDevice.Path.IsSelected
                                    'read all instance value: a 3.1 device holds InstanceData\Variables\Variable (id, xsitype),
                                    'a simple one with its value, a record or array with RecordItem/ArrayElement children (subindex, value)
                                    Dim sPrj As String = My.Computer.FileSystem.ReadAllText(FileName)
                                    Dim VP As String = "Device_Tool_Project\Devices\Device(" & Array.IndexOf(P31.Devices, foundDevice) & ")\InstanceData\Variables\Variable"
                                    Dim NbOfVariables As Integer = xLib.XmlGetNumberOfElements(sPrj, VP)
                                    Dim k As Integer
                                    For k = 0 To NbOfVariables - 1
                                        Dim variableId As String = xLib.XmlGetValue(sPrj, VP & "(" & k & ")", "id")
                                        Dim V As IOLDT_DC.clsDeviceType.clsVariable = DeviceType.ProfileBody.DeviceFunction.GetVariable(variableId)
                                        If Not IsNothing(V) AndAlso Not (V.index = 40 Or V.index = 41) Then
                                            Dim VarInst As IOLDT_D.clsVariableInstance = myMaster.IOL_Master_Port(PortID).Device.VariableInstance(V.index)
                                            ' Records read their RecordItems\RecordItem children
                                            ' and arrays their ArrayElements\ArrayElement
                                            ' children. For a simple variable the path still ends
                                            ' with ")", so it counts as one item, and its subindex
                                            ' and value are read from the variable element itself.
                                            Dim Items As String = VP & "(" & k & ")" & If(V.Datatype.ComplexDataTypeT = IOLDT_DC.clsDeviceType.eComplexDataType.RecordT, "\RecordItems\RecordItem", If(V.Datatype.ComplexDataTypeT = IOLDT_DC.clsDeviceType.eComplexDataType.ArrayT, "\ArrayElements\ArrayElement", ""))
                                            Dim nbItems As Integer = If(Items.EndsWith(")"), 1, xLib.XmlGetNumberOfElements(sPrj, Items))
                                            Dim nbItem As Integer
                                            For nbItem = 0 To nbItems - 1
                                                Dim Path2 As String = If(Items.EndsWith(")"), Items, Items & "(" & nbItem & ")")
                                                Dim item As Integer = Val(xLib.XmlGetValue(sPrj, Path2, "subindex"))
                                                ' Items restored from a 3.1 file get state
                                                ' "database" and error 0; only subindex and value
                                                ' are read from the file.
                                                Dim state As String = "database"
                                                Dim err As UInt16 = 0
                                                Dim value As String = xLib.XmlGetValue(sPrj, Path2, "value")

                                                VarInst.Value.InstanceItemValue(item).State = System.Enum.Parse(GetType(IOLDT_D.e_VariableState), state)
                                                VarInst.Value.InstanceItemValue(item).Err = err
                                                VarInst.Value.InstanceItemValue(item).Value = value

                                            Next nbItem
                                        End If
                                    Next k
                                End If
                            Else
                                Dim vendorId As Integer = 0
                                If vendorId > 0 Then
                                    Dim DeviceType As IOLDT_D.Device_Interface.clsGenericDevice = New IOLDT_D.Device_Interface.clsGenericDevice
                                    DeviceType.vendorId = vendorId
                                    DeviceType.deviceId = 0
                                    DeviceType.productId = ""
                                    Dim id As String = ""
                                    DeviceType.revisionId = System.Enum.Parse(GetType(IOLDT_IODI.iIODI.eIOLRevision), id)

                                    Dim DevMaster As IOLDT_D.Device_Interface.clsMyMaster = New IOLDT_D.Device_Interface.clsMyMaster(myMaster.MasterInstanceData.ProjectId _
                                                                                                                  , myMaster.MasterInstanceData.CommRef _
                                                                                                                  , myMaster.MasterType.GetDeviceName _
                                                                                                                  , myMaster.IOL_Master_Port(PortID).PortName _
                                                                                                                  , myMaster.IOL_Master_Port(PortID).PinName _
                                                                                                                  , myMaster.IOL_Master_Port(PortID).id)

                                    Dim DeviceCom As IOLDT_D.Device_Comm_Interface = New IOLDT_M.clsDeviceCom(myMaster.IOL_Master_Port(PortID), myMaster.MCI, myMaster.MasterInstanceData.CommRef, myMaster.IOL_Master_Port(PortID).id)
                                    myMaster.IOL_Master_Port(PortID).Device = New IOLDT_D.clsDevice(Nothing _
                                                                                                    , DeviceType _
                                                                                                    , myMaster.IOL_Master_Port(PortID).SelectedVariantIndex _
                                                                                                    , DeviceCom _
                                                                                                    , UserRole _
                                                                                                    , vLanguage _
                                                                                                    , DevMaster _
                                                                                                    , DCtg_BL.StdEventCollection _
                                                                                                    , DCtg_BL.StdErrorCollection)
                                End If
                            End If
                        End If
                    Next i
                End If
            End If
        Next d
        Return True
    End Function
    ''' <summary>
    ''' Text lookup: takes a text id and an English fallback and returns the text to display. Every
    ''' message, prompt and dialog title built from text in this class goes through it.
    ''' </summary>
    Public Delegate Function D_msg(ByVal textId As String, ByVal DefaultText As String) As String
    Private msg As D_msg

End Class
