' Builds the project's device topology as a flat array of s_Device entries whose path strings link
' each entry to its parent, fills it from a temporary parameter file or from a project XML file,
' writes it back as XML and shows it in a TreeView. LoadFromTPF walks CPU, subsystems, devices,
' strands and their modules in that order, using StoreLastPath and RestoreLastPath to hand each
' parent's path fields down to the next entry. The level of an entry is given by which path fields
' are empty, and LoadTopologyTreeview relies on that to add nodes in one pass per level after
' sorting the array with SortTopology. The insert, delete and write methods change Devices in
' place, set FlagEdited and can rebuild the tree. Devices is the state every method shares, and it
' may be Nothing or zero-length when the topology is empty.
Option Explicit On


Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Holds one project: document and project info, change history, options and the topology array;
''' almost every public member reads or replaces entries of Devices, so array indices are only
''' meaningful until the next sort, insert or delete.
''' </summary>
Public Class clsProject


    ' ********************
    ' *** Declarations ***
    ' ********************

    ' project related sections

    Public DocumentInfo As New s_DocumentInfo


    ''' <summary>
    ''' Round-trips through the Options element: WriteProjectFile writes it with VB's
    ''' Boolean-to-text conversion and LoadProjectFile reads it back with CBool, which throws if the
    ''' attribute is missing.
    ''' </summary>
    Public Simulation As Boolean = False


    ''' <summary>
    ''' Filled field by field from the Project element on load and written back unchanged; no other
    ''' method reads it.
    ''' </summary>
    Public Info As New s_Info
    ''' <summary>
    ''' Nothing until a project file is loaded; after loading it is a zero-length array when there
    ''' are no Change elements, and WriteProjectFile then writes an empty Changes element because it
    ''' only skips the section when the array is Nothing.
    ''' </summary>
    Public Changes() As s_Change

    ' topology related sections

    Public Devices() As s_Device

    Private vFlagEdited As Boolean = False
    ''' <summary>
    ''' Setting True only calls frmMain.MenueControl on the change from False to True, so repeated
    ''' sets to True refresh the menu once; setting False never calls it.
    ''' </summary>
    Public Property FlagEdited() As Boolean
        Get
            Return vFlagEdited
        End Get
        Set(ByVal value As Boolean)
            If value And vFlagEdited = False Then
                vFlagEdited = value
                frmMain.MenueControl()
            Else
                vFlagEdited = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read from and written to the SelectedPathAtTCII element; LoadTopologyTreeview compares
    ''' entries' CPU, SubSystem and Device against it to hide nodes when TCI is set and the
    ''' invocation mode is 0 or 1.
    ''' </summary>
    Public SelectedPathAtTCII As New s_LastPath

    ''' <summary>
    ''' Copied from the parameter file's ProgID in LoadFromTPF; nothing in this class reads it
    ''' afterwards.
    ''' </summary>
    Public TCI_CS_ProgID As String = ""

    ''' <summary>
    ''' Set by LoadFromTPF to a subfolder of the parameter file's project path; WriteProjectFile
    ''' treats it as a folder when TCI is set and as the full file name otherwise, and
    ''' LoadProjectFile drops its last four characters to get the folder for IODD copies.
    ''' </summary>
    Public ProjectRelatedPath As String = ""
    ''' <summary>
    ''' Replaces Devices with a new topology read from the parameter file: entry 0 is the CPU, then
    ''' each subsystem followed by its devices, and for two device families their strands and
    ''' modules. t is always the index of the next free slot; every new entry grows the array with
    ''' ReDim Preserve, fills it and then advances t, so an entry that fails validation can be
    ''' dropped by shrinking the array without touching t.
    ''' </summary>
    Public Sub LoadFromTPF(ByVal TPFile As String)


        Dim ItemIndex As Integer
        Dim Desig As String
        Dim TPF1 As New ClsTPF
        ' TPF_Read reports success with an empty string; any other text is the reason, placed
        ' between the two localized message parts before the application ends.
        Dim Res As String = TPF1.TPF_Read(TPFile)
        If Res <> "" Then
            Dim Err As String
            ' Mid from position 2 drops the first character of the command line before it is
            ' appended to the message.
            Err = msg("ErrorTPF1") & Res & msg("ErrorTPF2") & Mid(Command(), 2, Len(Command()))
            MsgBox(Err, MsgBoxStyle.Critical)
            End
        End If
        ' The subfolder is created when Dir finds nothing under that name, so later writes of the
        ' project file and IODD copies have a folder to go to.
        ProjectRelatedPath = TPF1.IIF.General.ProjectRelatedPath & "\IO-Link Device Tool"
        If Dir(ProjectRelatedPath, FileAttribute.Directory) = "" Then MkDir(ProjectRelatedPath)
        TCI_CS_ProgID = TPF1.ProgID

        Desig = ""
        Dim LastPath As New s_LastPath

        'create node for CPU
        Dim t As Integer = 0
        ' The CPU entry always sits at index 0, and its Name and CPU are the same text, so every
        ' child's Path.CPU works as the TreeView key of this node.
        ReDim Devices(t)
        Devices(t) = New s_Device
        Devices(t).Path.CPU = "CPU" & TPF1.IIF.General.PlcID
        Devices(t).Path.Name = "CPU" & TPF1.IIF.General.PlcID
        Devices(t).CatalogInfo.ProductName = TPF1.IIF.General.PlcName
        Devices(t).Path.SubSystem = ""
        Devices(t).Path.Device = ""
        Devices(t).Path.LocalBS = ""
        Devices(t).Path.LBSModule = ""
        Devices(t).Path.IOLink = ""

        ' Saves the CPU path so the subsystem loop can restore it; only the six path fields travel
        ' through LastPath, never Name or IsSelected.
        StoreLastPath(LastPath, t)

        Devices(t).CatalogInfo.Icon_nsel = "PLC"
        Devices(t).CatalogInfo.Icon_sel = "PLC"


        t += 1
        ' Each subsystem adds one entry and then its devices; subsystems without DeviceItem still
        ' get their entry.
        For Each iItem In TPF1.IIF.SubsystemItem
            ReDim Preserve Devices(t)
            Devices(t) = New s_Device

            ' LastPath may still hold the path of the previous subsystem's last device, strand or
            ' module, but the next lines overwrite every field except CPU, so only the CPU value
            ' is inherited here.
            RestoreLastPath(LastPath, t)
            Devices(t).Path.SubSystem = "SUB" & iItem.ID
            Devices(t).Path.Device = ""
            Devices(t).Path.LocalBS = ""
            Devices(t).Path.LBSModule = ""
            Devices(t).Path.IOLink = ""
            Devices(t).Path.Name = "SUB" & iItem.ID
            Devices(t).CatalogInfo.ProductName = iItem.Name
            ' The bus category identifier picks the designation "DP" or "PN", which prefixes
            ' device names and chooses icons and the branches below; when neither case matches,
            ' Desig keeps its value from the previous subsystem, or "" for the first one.
            Select Case (iItem.BusCategory)
                Case "036D1499-387B-11D4-86E1-00E0987270B9"
                    Desig = "DP"

                Case "DFC98364-DAB8-493B-BB92-23B3F92FEBCD"
                    Desig = "PN"

            End Select
            Devices(t).Config.BusCategory = iItem.BusCategory
            ' The icon keys are the designation itself, so the TreeView image list needs entries
            ' named "DP" and "PN".
            Devices(t).CatalogInfo.Icon_sel = Desig
            Devices(t).CatalogInfo.Icon_nsel = Desig

            ' Stores the subsystem path so each device restored below inherits CPU and SubSystem.
            StoreLastPath(LastPath, t)
            t += 1

            ' DEVICE
            If Not IsNothing(iItem.DeviceItem) Then
                ' Each DeviceItem becomes one entry; some ident numbers also add strand and module
                ' entries directly after it, so the array keeps children right behind their
                ' device.
                For Each ItemD As ClsTPF.t_InvocationInterface.t_SubsystemItem.t_DeviceItem In iItem.DeviceItem
                    ReDim Preserve Devices(t)
                    Devices(t) = New s_Device

                    ' After a cube device LastPath still carries LocalBS and LBSModule of its last
                    ' strand or module; the lines below clear them so this device gets a
                    ' device-level path.
                    RestoreLastPath(LastPath, t)

                    ' Name and Device are both designation, underscore and reference, for example
                    ' "DP_" plus the reference; GetAddress later relies on the first three
                    ' characters being "PN_" or "DP_".
                    Devices(t).Path.Name = Desig & "_" & ItemD.DeviceReference
                    Devices(t).Path.Device = Desig & "_" & ItemD.DeviceReference

                    Devices(t).Path.LocalBS = ""
                    Devices(t).Path.LBSModule = ""
                    Devices(t).Path.IOLink = ""


                    ' For PN devices the module in slot 0 supplies ModulIdMask; only the first
                    ' such module counts because the loop exits on the first match.
                    If Desig = "PN" And Not IsNothing(ItemD.ModuleItem) Then
                        'foreach item in module do if slot = 0 then send IdentNumber
                        For i As Integer = 0 To ItemD.ModuleItem.Length - 1
                            If ItemD.ModuleItem(i).Slot = 0 Then
                                Devices(t).CatalogInfo.ModulIdMask = ItemD.ModuleItem(i).IdentNumber
                                Exit For

                            End If
                        Next

                    End If

                    Devices(t).CatalogInfo.VendorId = ItemD.VendorID
                    Devices(t).CatalogInfo.DeviceId = ItemD.IdentNumber
                    Devices(t).CatalogInfo.ProductName = ItemD.Name
                    Devices(t).CatalogInfo.VendorLogo = Ctg.GetVendorLogo(Desig, ItemD.VendorID, ItemD.IdentNumber)
                    Devices(t).CatalogInfo.VendorName = Ctg.GetVendorName(Desig, ItemD.VendorID, ItemD.IdentNumber)
                    Devices(t).CatalogInfo.Icon_sel = Ctg.GetIconSel(Desig, ItemD.VendorID, ItemD.IdentNumber)
                    Devices(t).CatalogInfo.Icon_nsel = Ctg.GetIconNSel(Desig, ItemD.VendorID, ItemD.IdentNumber)
                    Devices(t).Config.DeviceCommReference = ItemD.DeviceCommReference
                    Devices(t).Config.NameOfStation = ItemD.NameOfStation
                    Devices(t).Config.BusCategory = iItem.BusCategory
                    Devices(t).Config.PrmTelegram = ItemD.PrmTelegram
                    Devices(t).Config.ConfigTelegram = ItemD.ConfigTelegram
                    Devices(t).Config.BusAddress = ItemD.BusAddress
                    Devices(t).Config.SerialNumber = ""
                    Devices(t).Config.IPAddress = ItemD.IPAddress
                    ' Kept in locals because the configuration error messages below quote them
                    ' after the entry may have been dropped.
                    Dim BusAddress As Integer = ItemD.BusAddress
                    Dim IPAddress As String = ItemD.IPAddress
                    Devices(t).Config.SubNetMask = ItemD.SubnetMask
                    Devices(t).Config.DeviceNumber = ItemD.DeviceNumber
                    ' Modules refers to the same array object as ItemD.ModuleItem, so the in-place
                    ' Array.Sort calls below also change the order seen through Config.Modules.
                    Devices(t).Config.Modules = ItemD.ModuleItem
                    Devices(t).CatalogInfo.GSD = ItemD.UsedConfigFile
                    Devices(t).CatalogInfo.Bitmap = ItemD.Bitmap
                    ' Default slot; strand and module entries set their own slot later.
                    Devices(t).Config.Slot = 1
                    ' Decides whether this entry stays: the two port-checking branches set it from
                    ' the module layout, and every other ident number sets it True.
                    Dim IODOK As Boolean = False


                    ' Exact string match on the ident text, so the letter case and the "0x" prefix
                    ' must be as listed.
                    Select Case ItemD.IdentNumber
                        Case "0x0B19", "0x0B1A", "0x0201", "0x0202"

                            If Not IsNothing(ItemD.ModuleItem) Then
                                Dim p As Integer
                                ' Builds a key array of slot numbers so Array.Sort reorders
                                ' ModuleItem by ascending slot; the port mapping below depends on
                                ' positions in that order, not on the order in the file.
                                Dim SlotIDX(ItemD.ModuleItem.Length - 1) As Integer
                                For i As Integer = 0 To ItemD.ModuleItem.Length - 1
                                    SlotIDX(i) = ItemD.ModuleItem(i).Slot
                                Next

                                Array.Sort(SlotIDX, ItemD.ModuleItem)

                                'Test Module
                                If Desig = "PN" Then  'PN only (minus 2 = head modules)
                                    p = 2
                                Else
                                    p = 1
                                End If

                                ' Requires exactly p head modules plus 16 more: positions p to p+7
                                ' describe pin 4 of ports 0 to 7 and positions p+8 to p+15
                                ' describe pin 2. For PN (p = 2) that is 18 modules, and port 0
                                ' reads pin 4 from index 2 and pin 2 from index 10.
                                If ItemD.ModuleItem.Length = 16 + p Then
                                    IODOK = True

                                    'DEVICE: create IOL Master Dialog
                                    ReDim Devices(t).IOL_Master_Ports(7)
                                    For i As Integer = 0 To 7
                                        Devices(t).IOL_Master_Ports(i) = New s_Device.s_IOL_Master_Ports
                                        ' Only references 2, 26, 4 and 3 give pin 2 a signal mode;
                                        ' any other reference leaves it unconnected.
                                        Select Case ItemD.ModuleItem(i + 8 + p).GSDinfo.Reference
                                            Case 2                  'Input_NO
                                                Devices(t).IOL_Master_Ports(i).Pin2.PortType = e_iolink_modes.SIO_IN_NO
                                            Case 26                 'Input_NC
                                                Devices(t).IOL_Master_Ports(i).Pin2.PortType = e_iolink_modes.SIO_IN_NC
                                            Case 4                  'SIO_DIAG
                                                Devices(t).IOL_Master_Ports(i).Pin2.PortType = e_iolink_modes.SIO_DIAG
                                            Case 3                  'SIO_OUT
                                                Devices(t).IOL_Master_Ports(i).Pin2.PortType = e_iolink_modes.SIO_OUT
                                            Case Else
                                                Devices(t).IOL_Master_Ports(i).Pin2.PortType = e_iolink_modes.NC

                                        End Select
                                        Devices(t).IOL_Master_Ports(i).Pin2.PortDef = ItemD.ModuleItem(i + 8 + p).GSDinfo.Name

                                        ' References 2, 26, 3, 4 and 5 pick a specific pin 4 mode;
                                        ' every other value, inside or outside the 2 to 26 range,
                                        ' becomes IOLINK, so the outer range test changes nothing
                                        ' for values outside the listed cases.
                                        Select Case ItemD.ModuleItem(i + p).GSDinfo.Reference
                                            Case 2 To 26
                                                Select Case ItemD.ModuleItem(i + p).GSDinfo.Reference

                                                    Case 2                  'Input_NO
                                                        Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.SIO_IN_NO
                                                    Case 26                 'Input_NC
                                                        Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.SIO_IN_NC
                                                    Case 3                  'SIO_OUT
                                                        Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.SIO_OUT
                                                    Case 4                  'SIO_DIAG
                                                        Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.SIO_DIAG
                                                    Case 5                  'IOLINK_SIO_NO
                                                        Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.IOLINK_SIO_NO
                                                    Case Else
                                                        Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.IOLINK
                                                End Select

                                            Case Else
                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.IOLINK
                                        End Select
                                        Devices(t).IOL_Master_Ports(i).Pin4.PortDef = ItemD.ModuleItem(i + p).GSDinfo.Name
                                        Devices(t).IOL_Master_Ports(i).Pin4.NbOfInputData = ItemD.ModuleItem(i + p).GSDinfo.NbOfInputData
                                        Devices(t).IOL_Master_Ports(i).Pin4.NbOfOutputData = ItemD.ModuleItem(i + p).GSDinfo.NbOfOutputData
                                        ' SlotNumber keeps the module's real slot, not the port
                                        ' index, and is written to the project file with the port.
                                        Devices(t).IOL_Master_Ports(i).Pin4.SlotNumber = ItemD.ModuleItem(i + p).Slot
                                    Next
                                End If

                            End If
                            ' For this group a bad layout only shows a message; IODOK stays False
                            ' and the entry is removed further down, so loading goes on with the
                            ' next device.
                            If IODOK <> True Then
                                If Desig = "DP" Then
                                    MsgBox("Error Read Temporary Parameter File: Configuration Error BNI at bus address " & BusAddress & vbCrLf & "Please change configuration in engineering tool", MsgBoxStyle.Critical)
                                Else
                                    MsgBox("Error Read Temporary Parameter File: Configuration Error BNI with device number " & IPAddress & vbCrLf & "Please change configuration in engineering tool", MsgBoxStyle.Critical)
                                End If

                            End If

                        ' This group always skips two head modules and needs at least six modules;
                        ' ports 0 to 3 read pin 4 from sorted positions 2 to 5, and pin 2 is
                        ' always unconnected.
                        Case "0x0C2F", "0x0CA3"

                            If Not IsNothing(ItemD.ModuleItem) Then
                                Dim p As Integer
                                Dim SlotIDX(ItemD.ModuleItem.Length - 1) As Integer
                                For i As Integer = 0 To ItemD.ModuleItem.Length - 1
                                    SlotIDX(i) = ItemD.ModuleItem(i).Slot
                                Next
                                Array.Sort(SlotIDX, ItemD.ModuleItem)

                                'Test Module
                                If Desig = "PN" Then
                                    p = 2
                                Else
                                    p = 2
                                End If

                                If ItemD.ModuleItem.Length >= 4 + p Then
                                    IODOK = True
                                    ReDim Devices(t).IOL_Master_Ports(3)
                                    For i As Integer = 0 To 3
                                        Devices(t).IOL_Master_Ports(i) = New s_Device.s_IOL_Master_Ports
                                        Devices(t).IOL_Master_Ports(i).Pin2.PortType = e_iolink_modes.NC
                                        Select Case ItemD.ModuleItem(i + p).GSDinfo.Reference

                                            Case 60
                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.NC
                                            Case 61
                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.SIO_IN_NC
                                            Case 62
                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.SIO_IN_NO
                                            Case 63
                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.IOLINK_SIO_NC
                                            Case 64
                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.IOLINK_SIO_NO
                                            Case 65
                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.SIO_OUT
                                            Case Else
                                                ' An unlisted reference is still accepted as IO-Link
                                                ' when the module name starts with "IOL_"; otherwise
                                                ' IODOK turns False, the remaining ports are still
                                                ' filled, and the message below ends the
                                                ' application.
                                                If Mid(ItemD.ModuleItem(i + p).GSDinfo.Name, 1, 4) = "IOL_" Then
                                                    Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.IOLINK
                                                Else
                                                    IODOK = False
                                                End If

                                        End Select
                                        Devices(t).IOL_Master_Ports(i).Pin4.NbOfInputData = ItemD.ModuleItem(i + p).GSDinfo.NbOfInputData
                                        Devices(t).IOL_Master_Ports(i).Pin4.NbOfOutputData = ItemD.ModuleItem(i + p).GSDinfo.NbOfOutputData
                                        Devices(t).IOL_Master_Ports(i).Pin4.PortDef = ItemD.ModuleItem(i + p).GSDinfo.Name
                                        Devices(t).IOL_Master_Ports(i).Pin4.SlotNumber = ItemD.ModuleItem(i + p).Slot
                                    Next
                                End If
                            End If
                            ' Unlike the first group, a layout error here ends the whole
                            ' application after the message, quoting bus address for DP and device
                            ' number for PN.
                            If IODOK <> True Then
                                If Desig = "DP" Then
                                    MsgBox(msg("TPF_ConfigErrorDP") & ": " & Devices(t).Config.BusAddress & " (MVK)" & vbCrLf & msg("TPF_ConfigError2"), MsgBoxStyle.Critical)
                                Else
                                    MsgBox(msg("TPF_ConfigErrorPN") & ":  " & Devices(t).Config.DeviceNumber & " (MVK)" & vbCrLf & msg("TPF_ConfigError2"), MsgBoxStyle.Critical)
                                End If
                                End
                            End If
                        Case Else ' Not BNI or MVK
                            IODOK = True


                    End Select
                    ' Dropping the last slot removes the half-built entry; t is not advanced, so
                    ' the next device is created in the same index.
                    If IODOK = False Then
                        ReDim Preserve Devices(t - 1)
                    Else
                        ' CBool converts the item's selection value, and the first selected entry
                        ' later becomes the selected TreeView node.
                        Devices(t).Path.IsSelected = CBool(ItemD.IsSelected)
                        Devices(t).CatalogInfo.SupportsIOL = Ctg.GetSupportsIOL(Desig, ItemD.VendorID, ItemD.IdentNumber)
                        Devices(t).CatalogInfo.SupportsDP = Ctg.GetSupportsDP(Desig, ItemD.VendorID, ItemD.IdentNumber)
                        Devices(t).CatalogInfo.SupportsLBS = Ctg.GetSupportsLBS(Desig, ItemD.VendorID, ItemD.IdentNumber)
                        If ItemIndex = 0 Then
                            Devices(t).CatalogInfo.GSD = ItemD.UsedConfigFile

                        Else
                            Devices(t).CatalogInfo.GSD = ""
                        End If
                        ' Makes sure IODD_Files has an element 0, since only that element receives
                        ' the catalog's IODD file name.
                        If IsNothing(Devices(t).CatalogInfo.IODD_Files) Then
                            ReDim Devices(t).CatalogInfo.IODD_Files(0)
                            Devices(t).CatalogInfo.IODD_Files(0) = New ClsCatalog.s_IODD_File

                        End If
                        Devices(t).CatalogInfo.IODD_Files(0).IODD = Ctg.GetIODD(Desig, ItemD.VendorID, ItemD.IdentNumber)
                        ' Saving the device path and then advancing t means Devices(t - 1) is this
                        ' device in the checks that follow.
                        StoreLastPath(LastPath, t)

                        t += 1


                        ' For DP devices with either of these two ident numbers, strand entries
                        ' and module entries are added after the device.
                        If Desig = "DP" And (Devices(t - 1).CatalogInfo.DeviceId = "0x0B8F" Or Devices(t - 1).CatalogInfo.DeviceId = "0x0B3D") Then 'Cube detected
                            If Not IsNothing(ItemD.ModuleItem) Then
                                Dim SlotIDX(ItemD.ModuleItem.Length - 1) As Integer
                                For i As Integer = 0 To ItemD.ModuleItem.Length - 1
                                    SlotIDX(i) = ItemD.ModuleItem(i).Slot
                                Next
                                Array.Sort(SlotIDX, ItemD.ModuleItem)

                                ' Startbit collects one bit per strand found (strand 0 = 1, 1 = 2,
                                ' 2 = 4, 3 = 8) and ConfiguredLBS is the mask that must result: 1
                                ' for the single-strand variant, 15 for all four strands. Modules
                                ' for strands 0 and 1 only give 3, which differs from 15 and ends
                                ' the application.
                                Dim Startbit As Integer = 0
                                Dim ConfiguredLBS As Integer = 0
                                ' An array declared with upper bound -1 starts empty; each ReDim
                                ' Preserve LBS(LBS.Length) then grows it by one.
                                Dim LBS(-1) As s_LocalBS
                                If Devices(t - 1).CatalogInfo.DeviceId = "0x0B3D" Then 'Simple Cube 011b
                                    ConfiguredLBS = 1
                                    ReDim Preserve LBS(LBS.Length)
                                    LBS(LBS.Length - 1) = New s_LocalBS
                                    ' The single-strand variant gets one strand at slot 0 without
                                    ' looking at the modules, so with no following strand its
                                    ' range covers every slot above 0.
                                    LBS(LBS.Length - 1).ID = "LBS_0_" & ItemD.DeviceReference
                                    LBS(LBS.Length - 1).Strang = 0
                                    LBS(LBS.Length - 1).Slot = 0
                                    Startbit = Startbit Or 1

                                Else                                                  'intelligent Cube
                                    ConfiguredLBS = 15
                                    'loop whole module
                                    For Each m As ClsTPF.t_InvocationInterface.t_SubsystemItem.t_DeviceItem.t_ModuleItem In ItemD.ModuleItem
                                        Select Case m.IdentNumber
                                            Case "0x00C8"
                                                ReDim Preserve LBS(LBS.Length)
                                                LBS(LBS.Length - 1) = New s_LocalBS
                                                LBS(LBS.Length - 1).ID = "LBS_0_" & ItemD.DeviceReference
                                                LBS(LBS.Length - 1).Strang = 0
                                                LBS(LBS.Length - 1).Slot = m.Slot
                                                Startbit = Startbit Or 1

                                            Case "0x00C9"
                                                ReDim Preserve LBS(LBS.Length)
                                                LBS(LBS.Length - 1) = New s_LocalBS
                                                LBS(LBS.Length - 1).ID = "LBS_1_" & ItemD.DeviceReference
                                                LBS(LBS.Length - 1).Strang = 1
                                                LBS(LBS.Length - 1).Slot = m.Slot
                                                Startbit = Startbit Or 2

                                            Case "0x00CA"
                                                ReDim Preserve LBS(LBS.Length)
                                                LBS(LBS.Length - 1) = New s_LocalBS
                                                LBS(LBS.Length - 1).ID = "LBS_2_" & ItemD.DeviceReference
                                                LBS(LBS.Length - 1).Strang = 2
                                                LBS(LBS.Length - 1).Slot = m.Slot
                                                Startbit = Startbit Or 4

                                            Case "0x00CB"
                                                ReDim Preserve LBS(LBS.Length)
                                                LBS(LBS.Length - 1) = New s_LocalBS
                                                LBS(LBS.Length - 1).ID = "LBS_3_" & ItemD.DeviceReference
                                                LBS(LBS.Length - 1).Strang = 3
                                                LBS(LBS.Length - 1).Slot = m.Slot
                                                Startbit = Startbit Or 8

                                        End Select
                                    Next
                                End If
                                ' A missing strand shows the configuration error and ends the
                                ' application; only a complete set reaches the module mapping.
                                If Startbit <> ConfiguredLBS Then
                                    MsgBox(msg("TPF_ConfigErrorDP") & ": " & BusAddress & " (Cube)" & vbCrLf & msg("TPF_ConfigError2"), MsgBoxStyle.Critical)
                                    End
                                Else
                                    'set at Local in LBS[] length of CP1204 SLOT
                                    For Each Ldr In LBS
                                        Ldr.SlotEnd = &HFFFF
                                        For Each iDD In LBS
                                            If iDD.Strang - Ldr.Strang = 1 Then
                                                Ldr.SlotEnd = iDD.Slot - 1
                                                Exit For

                                            End If
                                        Next
                                        Ldr = Nothing
                                    Next
                                    '3 Sort
                                    ReDim SlotIDX(ItemD.ModuleItem.Length - 1)
                                    For i As Integer = 0 To ItemD.ModuleItem.Length - 1
                                        SlotIDX(i) = ItemD.ModuleItem(i).Slot
                                    Next
                                    Array.Sort(SlotIDX, ItemD.ModuleItem)

                                    ' For every strand an entry is added under the device,
                                    ' followed by one entry per module in that strand's slot
                                    ' range, so strands and their modules stay adjacent in the
                                    ' array.
                                    For Each LBSItem In LBS
                                        '1 Create Device
                                        ReDim Preserve Devices(t)
                                        Devices(t) = New s_Device
                                        '2 load Pfad from Device
                                        RestoreLastPath(LastPath, t)
                                        '3 set .path.localBS to LBS
                                        Devices(t).Path.LocalBS = LBSItem.ID
                                        Devices(t).Path.Name = LBSItem.ID
                                        Devices(t).Path.LBSModule = ""
                                        Devices(t).Path.IOLink = ""
                                        '4 set .catalogInfo.Bmp, .catalogInfo.Product =  LBS
                                        Devices(t).CatalogInfo.ProductName = msg("Strang") & " " & LBSItem.Strang
                                        Devices(t).CatalogInfo.Icon_sel = "CubeBus"
                                        Devices(t).CatalogInfo.Icon_nsel = "CubeBus"
                                        '7 set Devices slot=LBS cs slot!
                                        Devices(t).Config.Slot = LBSItem.Slot

                                        '9 store Pfad to Device 
                                        StoreLastPath(LastPath, t)
                                        t += 1

                                        'Module list
                                        If Not IsNothing(ItemD.ModuleItem) Then
                                            For cc As Integer = 0 To ItemD.ModuleItem.Length - 1
                                                Dim iDD As ClsTPF.t_InvocationInterface.t_SubsystemItem.t_DeviceItem.t_ModuleItem = ItemD.ModuleItem(cc)

                                                ' Keeps only modules strictly after the strand's own
                                                ' slot and not past its SlotEnd.
                                                If iDD.Slot > LBSItem.Slot And iDD.Slot <= LBSItem.SlotEnd Then

                                                    ' Modules whose GSD name starts with "IOL" get no
                                                    ' entry of their own; they are read as ports of the
                                                    ' module before them.
                                                    If Mid(iDD.GSDinfo.Name, 1, 3) <> "IOL" Then

                                                        '1 Device create
                                                        ReDim Preserve Devices(t)
                                                        Devices(t) = New s_Device
                                                        '2 load Pfad from Device
                                                        RestoreLastPath(LastPath, t)
                                                        Devices(t).Path.IsSelected = False
                                                        Devices(t).Path.IOLink = ""
                                                        ' Name and LBSModule are "LBM_", the module
                                                        ' reference, "_" and the strand ID, which makes the
                                                        ' name unique per strand when references repeat.
                                                        Devices(t).Path.Name = "LBM_" & iDD.ModuleReference & "_" & LBSItem.ID
                                                        Devices(t).Path.LBSModule = "LBM_" & iDD.ModuleReference & "_" & LBSItem.ID
                                                        Devices(t).CatalogInfo.ProductName = iDD.GSDinfo.Name
                                                        Devices(t).Config.Slot = ItemD.ModuleItem(cc).Slot

                                                        ' Modules whose GSD name starts with either
                                                        ' five-character text are treated as four-port
                                                        ' IO-Link masters whose ports come from the next
                                                        ' four modules in slot order.
                                                        If Left(iDD.GSDinfo.Name, 5) = "56752" Or Left(iDD.GSDinfo.Name, 5) = "56765" Then
                                                            ' Points at the whole module array of the device,
                                                            ' not only this module.
                                                            Devices(t).Config.Modules = ItemD.ModuleItem
                                                            Devices(t).CatalogInfo.SupportsIOL = 4
                                                            Devices(t).CatalogInfo.Icon_sel = "CubeIOLModule"
                                                            Devices(t).CatalogInfo.Icon_nsel = "CubeIOLModule"
                                                            IODOK = True
                                                            ReDim Devices(t).IOL_Master_Ports(3)

                                                            For i As Integer = 0 To 3
                                                                ' Port i reads the module at position cc + i + 1; if
                                                                ' the array ends first or that module's name does
                                                                ' not start with "IOL", IODOK becomes False. With cc
                                                                ' = 5 the ports come from positions 6, 7, 8 and 9.
                                                                If ItemD.ModuleItem.Length > cc + i + 1 Then

                                                                    Devices(t).IOL_Master_Ports(i) = New s_Device.s_IOL_Master_Ports
                                                                    If Mid(ItemD.ModuleItem(cc + i + 1).GSDinfo.Name, 1, 3) = "IOL" Then

                                                                        Devices(t).IOL_Master_Ports(i).Pin2.PortType = e_iolink_modes.NC

                                                                        Select Case ItemD.ModuleItem(cc + i + 1).GSDinfo.Reference
                                                                            ' Each pair of references maps to the same pin 4
                                                                            ' mode; 65 is the only output reference and any
                                                                            ' other value becomes IOLINK.
                                                                            Case 60, 198
                                                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.NC
                                                                            Case 61, 199
                                                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.SIO_IN_NC
                                                                            Case 62, 200
                                                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.SIO_IN_NO
                                                                            Case 63, 201
                                                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.IOLINK_SIO_NC
                                                                            Case 64, 202
                                                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.IOLINK_SIO_NO
                                                                            Case 65
                                                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.SIO_OUT
                                                                            Case Else
                                                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.IOLINK


                                                                        End Select

                                                                        Devices(t).IOL_Master_Ports(i).Pin4.NbOfInputData = ItemD.ModuleItem(cc + i + 1).GSDinfo.NbOfInputData
                                                                        Devices(t).IOL_Master_Ports(i).Pin4.NbOfOutputData = ItemD.ModuleItem(cc + i + 1).GSDinfo.NbOfOutputData
                                                                        Devices(t).IOL_Master_Ports(i).Pin4.PortDef = ItemD.ModuleItem(cc + i + 1).GSDinfo.Name
                                                                        Devices(t).IOL_Master_Ports(i).Pin4.SlotNumber = ItemD.ModuleItem(cc + i + 1).Slot

                                                                    Else   'not IOL at next Port
                                                                        IODOK = False
                                                                    End If

                                                                Else
                                                                    'next module not in module list
                                                                    IODOK = False
                                                                End If
                                                            Next
                                                            ' Any bad port ends the application after the
                                                            ' configuration error message quoting the bus
                                                            ' address.
                                                            If Not IODOK Then
                                                                MsgBox(msg("TPF_ConfigErrorDP") & ": " & BusAddress & " (Cube)" & vbCrLf & msg("TPF_ConfigError2"), MsgBoxStyle.Critical)
                                                                End
                                                                Exit For
                                                            End If
                                                        Else
                                                            ' Modules outside the two name prefixes get no
                                                            ' IO-Link ports and the plain module icon.
                                                            Devices(t).CatalogInfo.SupportsIOL = 0
                                                            Devices(t).CatalogInfo.Icon_sel = "CubeModule"
                                                            Devices(t).CatalogInfo.Icon_nsel = "CubeModule"

                                                        End If
                                                        '19 store LBS-Modul pfad cp1204()
                                                        StoreLastPath(LastPath, t)
                                                        t += 1
                                                    End If
                                                End If
                                            Next
                                        End If


                                    Next

                                End If
                            End If
                        ElseIf Desig = "PN" And Devices(t - 1).CatalogInfo.VendorId = "0x012F" And (Devices(t - 1).CatalogInfo.DeviceId = "0x025E" Or Devices(t - 1).CatalogInfo.DeviceId = "0x0203" Or Devices(t - 1).CatalogInfo.DeviceId = "0x020E") Then
                            ' The PN branch matches one vendor ID and three device IDs and follows
                            ' the DP branch step by step, except that strand modules may use
                            ' either of two ident texts and the ports of IO-Link modules come from
                            ' the module's own submodules.
                            If Not IsNothing(ItemD.ModuleItem) Then
                                Dim SlotIDX(ItemD.ModuleItem.Length - 1) As Integer
                                For i As Integer = 0 To ItemD.ModuleItem.Length - 1
                                    SlotIDX(i) = ItemD.ModuleItem(i).Slot
                                Next
                                Array.Sort(SlotIDX, ItemD.ModuleItem)

                                Dim Startbit As Integer = 0
                                Dim ConfiguredLBS As Integer = 0
                                Dim LBS(-1) As s_LocalBS
                                ' With this device ID only one strand at slot 0 is created and all
                                ' later slots belong to it.
                                If Devices(t - 1).CatalogInfo.DeviceId = "0x025E" Then 'Simple Cube 011b
                                    ConfiguredLBS = 1
                                    ReDim Preserve LBS(LBS.Length)
                                    LBS(LBS.Length - 1) = New s_LocalBS
                                    LBS(LBS.Length - 1).ID = "LBS_0_" & ItemD.DeviceReference
                                    LBS(LBS.Length - 1).Strang = 0
                                    LBS(LBS.Length - 1).Slot = 0
                                    Startbit = Startbit Or 1

                                Else 'intelligent Cube
                                    ConfiguredLBS = 15
                                    'loop whole module
                                    For Each m As ClsTPF.t_InvocationInterface.t_SubsystemItem.t_DeviceItem.t_ModuleItem In ItemD.ModuleItem
                                        Select Case m.IdentNumber
                                            ' Each strand accepts a short ident or a long one;
                                            ' both set the same strand number and bit.
                                            Case "0x00C8", "0xDCCE0001"
                                                ReDim Preserve LBS(LBS.Length)
                                                LBS(LBS.Length - 1) = New s_LocalBS
                                                LBS(LBS.Length - 1).ID = "LBS_0_" & ItemD.DeviceReference
                                                LBS(LBS.Length - 1).Strang = 0
                                                LBS(LBS.Length - 1).Slot = m.Slot
                                                Startbit = Startbit Or 1

                                            Case "0x00C9", "0xDCCE0002"
                                                ReDim Preserve LBS(LBS.Length)
                                                LBS(LBS.Length - 1) = New s_LocalBS
                                                LBS(LBS.Length - 1).ID = "LBS_1_" & ItemD.DeviceReference
                                                LBS(LBS.Length - 1).Strang = 1
                                                LBS(LBS.Length - 1).Slot = m.Slot
                                                Startbit = Startbit Or 2

                                            Case "0x00CA", "0xDCCE0003"
                                                ReDim Preserve LBS(LBS.Length)
                                                LBS(LBS.Length - 1) = New s_LocalBS
                                                LBS(LBS.Length - 1).ID = "LBS_2_" & ItemD.DeviceReference
                                                LBS(LBS.Length - 1).Strang = 2
                                                LBS(LBS.Length - 1).Slot = m.Slot
                                                Startbit = Startbit Or 4

                                            Case "0x00CB", "0xDCCE0004"
                                                ReDim Preserve LBS(LBS.Length)
                                                LBS(LBS.Length - 1) = New s_LocalBS
                                                LBS(LBS.Length - 1).ID = "LBS_3_" & ItemD.DeviceReference
                                                LBS(LBS.Length - 1).Strang = 3
                                                LBS(LBS.Length - 1).Slot = m.Slot
                                                Startbit = Startbit Or 8

                                        End Select
                                    Next
                                End If
                                If Startbit <> ConfiguredLBS Then
                                    ' The message quotes the IP address because PN devices are
                                    ' identified that way in this branch.
                                    MsgBox(msg("TPF_ConfigErrorDP") & ": " & IPAddress & " (Cube)" & vbCrLf & msg("TPF_ConfigError2"), MsgBoxStyle.Critical)
                                    End
                                Else
                                    'set at Local in LBS[] length of CP1204 SLOT
                                    For Each Ldr In LBS
                                        ' Same range rule as the DP branch: a strand ends one slot
                                        ' before the strand numbered one higher, and the highest
                                        ' ends at &HFFFF.
                                        Ldr.SlotEnd = &HFFFF
                                        For Each iDD In LBS
                                            If iDD.Strang - Ldr.Strang = 1 Then
                                                Ldr.SlotEnd = iDD.Slot - 1
                                                Exit For

                                            End If
                                        Next
                                        Ldr = Nothing
                                    Next
                                    '3 Sort
                                    ReDim SlotIDX(ItemD.ModuleItem.Length - 1)
                                    For i As Integer = 0 To ItemD.ModuleItem.Length - 1
                                        SlotIDX(i) = ItemD.ModuleItem(i).Slot
                                    Next
                                    Array.Sort(SlotIDX, ItemD.ModuleItem)

                                    For Each LBSItem In LBS
                                        '1 Create Device
                                        ReDim Preserve Devices(t)
                                        Devices(t) = New s_Device
                                        '2 load Pfad from Device
                                        RestoreLastPath(LastPath, t)
                                        '3 set .path.localBS to LBS
                                        Devices(t).Path.LocalBS = LBSItem.ID
                                        Devices(t).Path.Name = LBSItem.ID
                                        Devices(t).Path.LBSModule = ""
                                        Devices(t).Path.IOLink = ""
                                        '4 set .catalogInfo.Bmp, .catalogInfo.Product =  LBS
                                        Devices(t).CatalogInfo.ProductName = msg("Strang") & " " & LBSItem.Strang
                                        Devices(t).CatalogInfo.Icon_sel = "CubeBus"
                                        Devices(t).CatalogInfo.Icon_nsel = "CubeBus"
                                        '7 set Devices slot=LBS cs slot!
                                        Devices(t).Config.Slot = LBSItem.Slot

                                        '9 store Pfad to Device 
                                        StoreLastPath(LastPath, t)
                                        t += 1

                                        'Module list
                                        If Not IsNothing(ItemD.ModuleItem) Then
                                            For cc As Integer = 0 To ItemD.ModuleItem.Length - 1
                                                Dim iDD As ClsTPF.t_InvocationInterface.t_SubsystemItem.t_DeviceItem.t_ModuleItem = ItemD.ModuleItem(cc)

                                                If iDD.Slot > LBSItem.Slot And iDD.Slot <= LBSItem.SlotEnd Then

                                                    If Mid(iDD.GSDinfo.Name, 1, 3) <> "IOL" Then

                                                        '1 Device create
                                                        ReDim Preserve Devices(t)
                                                        Devices(t) = New s_Device
                                                        '2 load Pfad from Device
                                                        RestoreLastPath(LastPath, t)
                                                        Devices(t).Path.IsSelected = False
                                                        Devices(t).Path.IOLink = ""
                                                        Devices(t).Path.Name = "LBM_" & iDD.ModuleReference & "_" & LBSItem.ID
                                                        Devices(t).Path.LBSModule = "LBM_" & iDD.ModuleReference & "_" & LBSItem.ID
                                                        Devices(t).CatalogInfo.ProductName = iDD.GSDinfo.Name
                                                        Devices(t).Config.Slot = ItemD.ModuleItem(cc).Slot

                                                        ' Same five-character name test as the DP branch,
                                                        ' but here the ports are found in this module's
                                                        ' submodules rather than in the following modules.
                                                        If Left(iDD.GSDinfo.Name, 5) = "56752" Or Left(iDD.GSDinfo.Name, 5) = "56765" Then
                                                            Devices(t).Config.Modules = ItemD.ModuleItem
                                                            Devices(t).CatalogInfo.SupportsIOL = 4
                                                            Devices(t).CatalogInfo.Icon_sel = "CubeIOLModule"
                                                            Devices(t).CatalogInfo.Icon_nsel = "CubeIOLModule"
                                                            IODOK = True
                                                            ReDim Devices(t).IOL_Master_Ports(3)

                                                            ' Port i looks for the submodule in subslot i + 2,
                                                            ' so ports 0 to 3 map to subslots 2 to 5; y keeps
                                                            ' the matching index because the search loop exits
                                                            ' on the first hit.
                                                            For i As Integer = 0 To 3
                                                                Devices(t).IOL_Master_Ports(i) = New s_Device.s_IOL_Master_Ports
                                                                Devices(t).IOL_Master_Ports(i).Pin2.PortType = e_iolink_modes.NC
                                                                Dim SubfoundIOL As Boolean = False
                                                                Dim y As Integer
                                                                For y = 0 To ItemD.ModuleItem(cc).SubmoduleItem.Length - 1
                                                                    If ItemD.ModuleItem(cc).SubmoduleItem(y).Subslot = i + 2 Then
                                                                        SubfoundIOL = True
                                                                        Exit For

                                                                    End If
                                                                Next


                                                                If SubfoundIOL Then
                                                                    Select Case ItemD.ModuleItem(cc).SubmoduleItem(y).IdentNumber
                                                                        ' An ident of exactly this text marks an unused port
                                                                        ' with no process data.
                                                                        Case "0xDDB10000"
                                                                            Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.NC
                                                                            Devices(t).IOL_Master_Ports(i).Pin4.NbOfInputData = 0
                                                                            Devices(t).IOL_Master_Ports(i).Pin4.NbOfOutputData = 0
                                                                            Devices(t).IOL_Master_Ports(i).Pin4.PortDef = ItemD.ModuleItem(cc).SubmoduleItem(y).Name
                                                                            Devices(t).IOL_Master_Ports(i).Pin4.SlotNumber = ItemD.ModuleItem(cc).SubmoduleItem(y).Subslot
                                                                        Case Else
                                                                            ' Any other ident with this six-character start and
                                                                            ' four more characters is an IO-Link port whose data
                                                                            ' sizes are hex digits of the ident: characters 7
                                                                            ' and 8 give output bytes and 9 and 10 input bytes.
                                                                            ' "0xDDB10208" gives 2 output and 8 input bytes.
                                                                            If ItemD.ModuleItem(cc).SubmoduleItem(y).IdentNumber Like "0xDDB1????" Then

                                                                                Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.IOLINK

                                                                                Devices(t).IOL_Master_Ports(i).Pin4.NbOfInputData = CInt(Val("&H" & Mid(ItemD.ModuleItem(cc).SubmoduleItem(y).IdentNumber, 9, 2)))
                                                                                Devices(t).IOL_Master_Ports(i).Pin4.NbOfOutputData = CInt(Val("&H" & Mid(ItemD.ModuleItem(cc).SubmoduleItem(y).IdentNumber, 7, 2)))
                                                                                Devices(t).IOL_Master_Ports(i).Pin4.PortDef = ItemD.ModuleItem(cc).SubmoduleItem(y).Name
                                                                                Devices(t).IOL_Master_Ports(i).Pin4.SlotNumber = ItemD.ModuleItem(cc).SubmoduleItem(y).Subslot
                                                                            Else

                                                                                ' Any other submodule ident in a port subslot fails
                                                                                ' the device, and the check below ends the
                                                                                ' application.
                                                                                IODOK = False
                                                                            End If

                                                                    End Select
                                                                Else
                                                                    ' An empty subslot becomes an unconnected port whose
                                                                    ' SlotNumber is still its subslot number, so four
                                                                    ' ports always exist.
                                                                    Devices(t).IOL_Master_Ports(i).Pin4.PortType = e_iolink_modes.NC
                                                                    Devices(t).IOL_Master_Ports(i).Pin4.NbOfInputData = 0
                                                                    Devices(t).IOL_Master_Ports(i).Pin4.NbOfOutputData = 0
                                                                    Devices(t).IOL_Master_Ports(i).Pin4.PortDef = ""
                                                                    Devices(t).IOL_Master_Ports(i).Pin4.SlotNumber = i + 2

                                                                End If

                                                            Next

                                                            If Not IODOK Then
                                                                MsgBox(msg("TPF_ConfigErrorDP") & ": " & IPAddress & " (Cube)" & vbCrLf & msg("TPF_ConfigError2"), MsgBoxStyle.Critical)
                                                                End
                                                                Exit For
                                                            End If
                                                        Else
                                                            Devices(t).CatalogInfo.SupportsIOL = 0
                                                            Devices(t).CatalogInfo.Icon_sel = "CubeModule"
                                                            Devices(t).CatalogInfo.Icon_nsel = "CubeModule"

                                                        End If
                                                        '19 store LBS-Modul pfad cp1204()
                                                        StoreLastPath(LastPath, t)
                                                        t += 1
                                                    End If
                                                End If
                                            Next
                                        End If


                                    Next

                                End If
                            End If

                        End If
                    End If

                Next
            End If

        Next

    End Sub
    ''' <summary>
    ''' Copies the six path fields of entry t into LastPath; LastPath is an object, so the change is
    ''' visible to the caller even without ByRef.
    ''' </summary>
    Private Sub StoreLastPath(ByRef LastPath As s_LastPath, ByVal t As Integer)

        LastPath.CPU = Devices(t).Path.CPU
        LastPath.SubSystem = Devices(t).Path.SubSystem
        LastPath.Device = Devices(t).Path.Device
        LastPath.LocalBS = Devices(t).Path.LocalBS
        LastPath.LBSModule = Devices(t).Path.LBSModule
        LastPath.IOLink = Devices(t).Path.IOLink

    End Sub
    ''' <summary>
    ''' Overwrites the six path fields of entry t with LastPath; callers set Name, IsSelected and
    ''' any field that must differ afterwards.
    ''' </summary>
    Private Sub RestoreLastPath(ByRef LastPath As s_LastPath, ByVal t As Integer)

        Devices(t).Path.CPU = LastPath.CPU
        Devices(t).Path.SubSystem = LastPath.SubSystem
        Devices(t).Path.Device = LastPath.Device
        Devices(t).Path.LocalBS = LastPath.LocalBS
        Devices(t).Path.LBSModule = LastPath.LBSModule
        Devices(t).Path.IOLink = LastPath.IOLink

    End Sub

    ''' <summary>
    ''' One strand found in a cube's modules: ID becomes the entries' LocalBS, Strang is the strand
    ''' number 0 to 3, Slot is the strand module's slot and SlotEnd is the inclusive last slot of
    ''' its modules.
    ''' </summary>
    Private Class s_LocalBS
        Public ID As String = ""
        Public Strang As Integer = 0
        Public Slot As Integer = 0
        Public SlotEnd As Integer = 0

    End Class

    ' *************************************
    ' *** save topology as xml document ***
    ' *************************************

    Public Sub WriteProjectFile()
        ' UnicodeEncoding makes the writer produce UTF-16 text, which ReadAllText in
        ' LoadProjectFile can detect from the byte order mark.
        Dim xEncoding As New UnicodeEncoding()
        Dim PrjFile As String
        ' With TCI set the file name is fixed inside ProjectRelatedPath; otherwise
        ' ProjectRelatedPath must already hold the full file name.
        If TCI Then
            PrjFile = ProjectRelatedPath & "\IO-Link Device Tool Project.xml"

        Else
            PrjFile = ProjectRelatedPath

        End If
        ' An existing file is deleted first; if that fails, the message is shown and nothing is
        ' written, leaving the old file in place.
        If Dir(PrjFile, FileAttribute.Normal) <> "" Then
            Try
                Kill(PrjFile)
            Catch
                MsgBox("Error Update ProjectFile: Not enough rights. You have to be Main User or Administrator", MsgBoxStyle.Critical)
                Exit Sub
            End Try
        End If
        Dim writer As XmlTextWriter

        ' If the writer cannot be created the method returns after a message, and the old file has
        ' already been deleted.
        Try
            writer = New XmlTextWriter(PrjFile, xEncoding)
        Catch
            MsgBox("Error Write ProjectFile: Not enough rights. You have to be Main User or Administrator", MsgBoxStyle.Critical)
            Exit Sub
        End Try
        With writer
            ' Indentation of four spaces per level; LoadProjectFile reads by element path, so the
            ' layout has no effect on loading.
            .Formatting = Formatting.Indented
            .Indentation = 4

            .WriteStartDocument()

            ' write files in xml format
            .WriteStartElement("Device_Tool_Project")  'PROJECT
            .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            .WriteAttributeString("xmlns", "http://www.devicetool.example/IODD/2009/04")
            .WriteAttributeString("xsi:schemaLocation", "http://www.devicetool.example/IODD/2009/04 device-tool-project.xsd")
            .WriteStartElement("DocumentInfo")

            .WriteAttributeString("ToolVersionMajor", My.Application.Info.Version.Major)
            .WriteAttributeString("ToolVersionMinor", My.Application.Info.Version.Minor)
            .WriteAttributeString("ToolVersionBuild", My.Application.Info.Version.Build)
            ' Now.ToString uses the current culture's date format, and the text is read back as a
            ' plain string.
            .WriteAttributeString("Created", Now.ToString)
            .WriteEndElement()


            .WriteStartElement("Options")
            ' The Boolean becomes "True" or "False" through implicit conversion, which CBool
            ' accepts on load.
            .WriteAttributeString("Simulation", Simulation)
            .WriteEndElement()


            ' project info
            .WriteStartElement("Project")
            .WriteAttributeString("ProjectName", Info.ProjectName)
            .WriteAttributeString("Author", Info.Author)
            .WriteAttributeString("Company", Info.Company)
            .WriteAttributeString("Organization", Info.Organization)
            .WriteAttributeString("Version", Info.Version)
            .WriteAttributeString("Created", Info.Created)
            .WriteAttributeString("Description", Info.Description)
            .WriteEndElement()

            'change history
            If Not IsNothing(Changes) Then
                .WriteStartElement("Changes")
                For i As Integer = 0 To Changes.Length - 1
                    .WriteStartElement("Change")
                    .WriteAttributeString("Author", Changes(i).Author)
                    .WriteAttributeString("Company", Changes(i).Company)
                    .WriteAttributeString("Organization", Changes(i).Organization)
                    .WriteAttributeString("Version", Changes(i).Version)
                    .WriteAttributeString("Changed", Changes(i).Changed)
                    .WriteAttributeString("Description", Changes(i).Description)
                    .WriteEndElement()
                Next
                .WriteEndElement()
            End If

            'write last invoking position at TCI
            .WriteStartElement("SelectedPathAtTCII")
            ' These values come through the Project reference rather than Me, so they describe
            ' this object only when it is the instance Project refers to.
            .WriteAttributeString("CPU", Project.SelectedPathAtTCII.CPU)
            .WriteAttributeString("Device", Project.SelectedPathAtTCII.Device)
            .WriteAttributeString("IOLink", Project.SelectedPathAtTCII.IOLink)
            .WriteAttributeString("LBSModule", Project.SelectedPathAtTCII.LBSModule)
            .WriteAttributeString("LocalBS", Project.SelectedPathAtTCII.LocalBS)
            .WriteAttributeString("SubSystem", Project.SelectedPathAtTCII.SubSystem)
            .WriteEndElement()

            ' topology
            .WriteStartElement("Devices")
            If Not IsNothing(Devices) Then
                ' Entries are written in the current array order, which LoadTopologyTreeview may
                ' have sorted; LoadProjectFile rebuilds the array in that same order.
                For i As Integer = 0 To Devices.Length - 1
                    .WriteStartElement("Device")
                    .WriteAttributeString("CPU", Devices(i).Path.CPU)
                    .WriteAttributeString("SubSystem", Devices(i).Path.SubSystem)
                    .WriteAttributeString("Device", Devices(i).Path.Device)
                    .WriteAttributeString("LocalBS", Devices(i).Path.LocalBS)
                    .WriteAttributeString("LBSModule", Devices(i).Path.LBSModule)
                    .WriteAttributeString("IOLink", Devices(i).Path.IOLink)
                    .WriteAttributeString("Name", Devices(i).Path.Name)
                    ' Lowercase "true" or "false" is written; CBool reads both cases back.
                    .WriteAttributeString("IsSelected", LCase(CStr(Devices(i).Path.IsSelected)))

                    .WriteAttributeString("BusAddress", CStr(Devices(i).Config.BusAddress))
                    .WriteAttributeString("BusCategory", Devices(i).Config.BusCategory)
                    .WriteAttributeString("ConfigTelegram", Devices(i).Config.ConfigTelegram)
                    .WriteAttributeString("PrmTelegram", Devices(i).Config.PrmTelegram)

                    .WriteAttributeString("SerialNumber", Devices(i).Config.SerialNumber)

                    .WriteAttributeString("IPAddress", Devices(i).Config.IPAddress)
                    .WriteAttributeString("SubNetMask", Devices(i).Config.SubNetMask)

                    .WriteAttributeString("DeviceNumber", CStr(Devices(i).Config.DeviceNumber))
                    .WriteAttributeString("Port", CStr(Devices(i).Config.Port))
                    ' The two enums are stored as their numbers, which LoadProjectFile turns back
                    ' with CInt, so changing enum values changes the meaning of saved files.
                    .WriteAttributeString("Baudrate", CInt(Devices(i).Config.Baudrate).ToString)
                    .WriteAttributeString("Gateway", CInt(Devices(i).Config.Gateway).ToString)
                    .WriteAttributeString("Slot", CStr(Devices(i).Config.Slot))


                    .WriteAttributeString("InterfaceVersion", Devices(i).Config.InterfaceVersion)


                    ' CatalogInfo writes its own child element inside Device; LoadProjectFile
                    ' reads it back with LoadAsElement from the CatalogInfo path.
                    Devices(i).CatalogInfo.WriteAsElement(writer)

                    ' Only a Nothing array is skipped; a zero-length array, which every loaded
                    ' device has, produces an empty Modules element.
                    If Not IsNothing(Devices(i).Config.Modules) Then
                        .WriteStartElement("Modules")
                        For t As Integer = 0 To Devices(i).Config.Modules.Length - 1

                            .WriteStartElement("Module")
                            .WriteAttributeString("IdentNumber", Devices(i).Config.Modules(t).IdentNumber)
                            .WriteAttributeString("Slot", CStr(Devices(i).Config.Modules(t).Slot))
                            .WriteAttributeString("IsSelected", Devices(i).Config.Modules(t).IsSelected)
                            .WriteAttributeString("UserComment", Devices(i).Config.Modules(t).UserComment)
                            .WriteAttributeString("GSDNrOfOutputBytes", CStr(Devices(i).Config.Modules(t).GSDinfo.NbOfOutputData))
                            .WriteAttributeString("GSDNrOfInputBytes", CStr(Devices(i).Config.Modules(t).GSDinfo.NbOfInputData))
                            .WriteAttributeString("GSDName", Devices(i).Config.Modules(t).GSDinfo.Name)
                            .WriteAttributeString("GSDRef", CStr(Devices(i).Config.Modules(t).GSDinfo.Reference))
                            .WriteEndElement()
                        Next
                        .WriteEndElement()
                    End If

                    ' Each port gets one IOL_Master_Port element with Pin2 and Pin4 children, read
                    ' back in the same order by LoadProjectFile.
                    If Not IsNothing(Devices(i).IOL_Master_Ports) Then
                        .WriteStartElement("IOL_Master_Ports")


                        For t As Integer = 0 To Devices(i).IOL_Master_Ports.Length - 1
                            .WriteStartElement("IOL_Master_Port")

                            .WriteStartElement("Pin2")
                            .WriteAttributeString("PortDef", Devices(i).IOL_Master_Ports(t).Pin2.PortDef)
                            .WriteAttributeString("PortType", CInt(Devices(i).IOL_Master_Ports(t).Pin2.PortType).ToString)
                            .WriteAttributeString("SlotNumber", CStr(Devices(i).IOL_Master_Ports(t).Pin2.SlotNumber))

                            ' dialog contents of the IO-Link level are stored as attributes, not as elements
                            .WriteAttributeString("IOLtext", Devices(i).IOL_Master_Ports(t).Pin2.IOLtext)
                            .WriteAttributeString("IOLname", Devices(i).IOL_Master_Ports(t).Pin2.IOLname)
                            .WriteEndElement()

                            .WriteStartElement("Pin4")
                            ' dialog contents of the IO-Link level are stored as attributes, not as elements
                            .WriteAttributeString("IOLname", Devices(i).IOL_Master_Ports(t).Pin4.IOLname)
                            .WriteAttributeString("IOLtext", Devices(i).IOL_Master_Ports(t).Pin4.IOLtext)
                            .WriteAttributeString("PortDef", Devices(i).IOL_Master_Ports(t).Pin4.PortDef)
                            .WriteAttributeString("PortType", CInt(Devices(i).IOL_Master_Ports(t).Pin4.PortType).ToString)
                            .WriteAttributeString("SlotNumber", CStr(Devices(i).IOL_Master_Ports(t).Pin4.SlotNumber))
                            .WriteAttributeString("NbOfInputData", CStr(Devices(i).IOL_Master_Ports(t).Pin4.NbOfInputData))
                            .WriteAttributeString("NbOfOutputData", CStr(Devices(i).IOL_Master_Ports(t).Pin4.NbOfOutputData))
                            '' Only Set to TPF if direct Invocation
                            .WriteAttributeString("MinCycleTime", Devices(i).IOL_Master_Ports(t).Pin4.MinCycleTime)
                            .WriteAttributeString("VendorID", Devices(i).IOL_Master_Ports(t).Pin4.VendorID)
                            .WriteAttributeString("DeviceID", Devices(i).IOL_Master_Ports(t).Pin4.DeviceID)
                            .WriteAttributeString("NbOfInputDataIOLD", CStr(Devices(i).IOL_Master_Ports(t).Pin4.NbOfInputDataIOLD))
                            .WriteAttributeString("NbOfOutputDataIOLD", CStr(Devices(i).IOL_Master_Ports(t).Pin4.NbOfOutputDataIOLD))
                            .WriteAttributeString("SioSupported", CStr(Devices(i).IOL_Master_Ports(t).Pin4.sioSupported))
                            .WriteEndElement()
                            .WriteEndElement()
                        Next

                        .WriteEndElement()
                    End If

                    ' Only IO-Link entries save their IODD instance data and scope settings,
                    ' matching the condition under which LoadProjectFile reads them.
                    If Devices(i).Path.IOLink <> "" Then
                        Devices(i).IOD1.IODDInstanceWrite(writer)

                        .WriteStartElement("Scope")
                        .WriteAttributeString("initial", CStr(Devices(i).Scope.initial))
                        .WriteAttributeString("Analog1", CStr(Devices(i).Scope.Analog1))
                        .WriteAttributeString("Analog1min", CStr(Devices(i).Scope.Analog1min))
                        .WriteAttributeString("Analog1max", CStr(Devices(i).Scope.Analog1max))
                        .WriteAttributeString("Analog2", CStr(Devices(i).Scope.Analog2))
                        .WriteAttributeString("Analog2min", CStr(Devices(i).Scope.Analog2min))
                        .WriteAttributeString("Analog2max", CStr(Devices(i).Scope.Analog2max))
                        .WriteAttributeString("Digital1", CStr(Devices(i).Scope.Digital1))
                        .WriteAttributeString("Digital2", CStr(Devices(i).Scope.Digital2))
                        .WriteEndElement()
                    End If

                    .WriteEndElement()
                Next

            End If
            .WriteEndElement()

            .WriteEndElement()

            ' Close ends the open elements' writer and flushes the file; the writer reference is
            ' then dropped.
            .Close()
        End With
        writer = Nothing

    End Sub


    ''' <summary>
    ''' Returns 1 when the file does not exist and 2 when DocumentInfo carries no ToolVersionMajor;
    ''' otherwise it replaces Changes and Devices and returns 0. Every value is read from the whole
    ''' file text by element path, with "(n)" selecting the n-th element of a repeated name.
    ''' </summary>
    Public Function LoadProjectFile(ByVal PrjFile As String) As Integer '' Return 0 = OK, 1 = Not a File, 2 = XML Format incorrect
        If TCI Then
            PrjFile = PrjFile & "\IO-Link Device Tool Project.xml"
        End If

        ' Dir returns "" when no file matches, which is reported as 1 before anything else is
        ' changed.
        If Dir(PrjFile, FileAttribute.Normal) = "" Then
            Return 1
        End If

        Dim XML As String = My.Computer.FileSystem.ReadAllText(PrjFile)

        '' Open Project
        Dim Path As String
        Dim p As Integer
        Dim UsrCtlCount As Integer
        Dim UsrCtlPath As String

        Dim m As Integer

        Path = "Device_Tool_Project"

        Path = "Device_Tool_Project\DocumentInfo"
        Dim sVar As String

        With DocumentInfo
            .ToolVersionMajor = xLib.XmlGetValue(XML, Path, "ToolVersionMajor")
            .ToolVersionMinor = xLib.XmlGetValue(XML, Path, "ToolVersionMinor")
            .ToolVersionBuild = xLib.XmlGetValue(XML, Path, "ToolVersionBuild")
            .Created = xLib.XmlGetValue(XML, Path, "Created")

        End With
        ' A missing ToolVersionMajor is the format check: DocumentInfo is reset and 2 returned,
        ' and nothing else has been changed yet because the other sections are read later.
        If DocumentInfo.ToolVersionMajor = "" Then
            DocumentInfo = New s_DocumentInfo
            Return 2
        End If

        Path = "Device_Tool_Project\Options"
        ' CBool throws when the Simulation attribute is missing or not a Boolean text, so a file
        ' without it fails here.
        Me.Simulation = CBool(xLib.XmlGetValue(XML, Path, "Simulation"))

        Path = "Device_Tool_Project\Project"

        With Info
            .ProjectName = xLib.XmlGetValue(XML, Path, "ProjectName")
            .Author = xLib.XmlGetValue(XML, Path, "Author")
            .Company = xLib.XmlGetValue(XML, Path, "Company")
            .Organization = xLib.XmlGetValue(XML, Path, "Organization")
            .Version = xLib.XmlGetValue(XML, Path, "Version")
            .Created = xLib.XmlGetValue(XML, Path, "Created")
            .Description = xLib.XmlGetValue(XML, Path, "Description")

        End With
        Path = "Device_Tool_Project\Changes\Change"

        ' The Change count drives the loop, and Changes is reset to an empty array first so no
        ' older entries remain.
        UsrCtlCount = xLib.XmlGetNumberOfElements(XML, Path)
        ReDim Me.Changes(-1)
        For p = 0 To UsrCtlCount - 1
            ReDim Preserve Me.Changes(p)
            Me.Changes(p) = New s_Change

            With Me.Changes(p)
                Path = "Device_Tool_Project\Changes\Change(" & p & ")"

                .Author = xLib.XmlGetValue(XML, Path, "Author")
                .Company = xLib.XmlGetValue(XML, Path, "Company")
                .Organization = xLib.XmlGetValue(XML, Path, "Organization")
                .Version = xLib.XmlGetValue(XML, Path, "Version")
                .Changed = xLib.XmlGetValue(XML, Path, "Changed")
                .Description = xLib.XmlGetValue(XML, Path, "Description")

            End With

        Next

        Path = "Device_Tool_Project\SelectedPathAtTCII"
        With SelectedPathAtTCII
            .CPU = xLib.XmlGetValue(XML, Path, "CPU")

            .Device = xLib.XmlGetValue(XML, Path, "Device")

            .IOLink = xLib.XmlGetValue(XML, Path, "IOLink")
            .LBSModule = xLib.XmlGetValue(XML, Path, "LBSModule")
            .LocalBS = xLib.XmlGetValue(XML, Path, "LocalBS")
            .SubSystem = xLib.XmlGetValue(XML, Path, "SubSystem")


        End With

        Path = "Device_Tool_Project\Devices\Device"

        UsrCtlCount = xLib.XmlGetNumberOfElements(XML, Path)
        ' Devices is rebuilt from scratch, one entry per Device element in file order, so indices
        ' match the order in which the file was written.
        ReDim Me.Devices(-1)

        For p = 0 To UsrCtlCount - 1

            ReDim Preserve Me.Devices(p)
            Me.Devices(p) = New s_Device



            With Me.Devices(p)
                Path = "Device_Tool_Project\Devices\Device(" & p & ")"

                .Path.CPU = xLib.XmlGetValue(XML, Path, "CPU")
                .Path.SubSystem = xLib.XmlGetValue(XML, Path, "SubSystem")
                .Path.Device = xLib.XmlGetValue(XML, Path, "Device")

                .Path.LocalBS = xLib.XmlGetValue(XML, Path, "LocalBS")
                .Path.LBSModule = xLib.XmlGetValue(XML, Path, "LBSModule")
                .Path.IOLink = xLib.XmlGetValue(XML, Path, "IOLink")
                .Path.Name = xLib.XmlGetValue(XML, Path, "Name")
                .Path.IsSelected = CBool(xLib.XmlGetValue(XML, Path, "IsSelected"))


                ' CInt throws on an empty or missing value, while Slot goes through Val and
                ' becomes 0 instead.
                .Config.BusAddress = CInt(xLib.XmlGetValue(XML, Path, "BusAddress"))
                .Config.BusCategory = xLib.XmlGetValue(XML, Path, "BusCategory")
                .Config.ConfigTelegram = xLib.XmlGetValue(XML, Path, "ConfigTelegram")
                .Config.PrmTelegram = xLib.XmlGetValue(XML, Path, "PrmTelegram")

                .Config.SerialNumber = xLib.XmlGetValue(XML, Path, "SerialNumber")
                .Config.IPAddress = xLib.XmlGetValue(XML, Path, "IPAddress")
                .Config.SubNetMask = xLib.XmlGetValue(XML, Path, "SubNetMask")

                .Config.DeviceNumber = CInt(xLib.XmlGetValue(XML, Path, "DeviceNumber"))
                .Config.Port = CInt(xLib.XmlGetValue(XML, Path, "Port"))
                .Config.Baudrate = CInt(xLib.XmlGetValue(XML, Path, "Baudrate"))
                .Config.Gateway = CInt(xLib.XmlGetValue(XML, Path, "Gateway"))
                .Config.Slot = CInt(Val(xLib.XmlGetValue(XML, Path, "Slot")))
                .Config.InterfaceVersion = xLib.XmlGetValue(XML, Path, "InterfaceVersion")

                .CatalogInfo.LoadAsElement(XML, Path & "\CatalogInfo")

                UsrCtlPath = Path & "\Modules\Module"

                UsrCtlCount = xLib.XmlGetNumberOfElements(XML, UsrCtlPath)
                ' Modules starts as an empty array for every device, so devices without modules
                ' get zero-length rather than Nothing.
                ReDim .Config.Modules(-1)

                For m = 0 To UsrCtlCount - 1

                    ReDim Preserve .Config.Modules(m)
                    Dim ModulPath As String = UsrCtlPath & "(" & m & ")"

                    With .Config.Modules(m)

                        .IdentNumber = xLib.XmlGetValue(XML, ModulPath, "IdentNumber")
                        .Slot = CInt(Val(xLib.XmlGetValue(XML, ModulPath, "Slot")))
                        .IsSelected = xLib.XmlGetValue(XML, ModulPath, "IsSelected")
                        .UserComment = xLib.XmlGetValue(XML, ModulPath, "UserComment")

                        ' An absent GSD byte count becomes 0 instead of letting CInt fail on an
                        ' empty string.
                        sVar = xLib.XmlGetValue(XML, ModulPath, "GSDNrOfOutputBytes")

                        If sVar = "" Then
                            .GSDinfo.NbOfOutputData = 0
                        Else
                            .GSDinfo.NbOfOutputData = CInt(sVar)
                        End If

                        sVar = xLib.XmlGetValue(XML, ModulPath, "GSDNrOfInputBytes")

                        If sVar = "" Then
                            .GSDinfo.NbOfInputData = 0
                        Else
                            .GSDinfo.NbOfInputData = CInt(sVar)
                        End If


                        .GSDinfo.Name = xLib.XmlGetValue(XML, ModulPath, "GSDName")

                        sVar = xLib.XmlGetValue(XML, ModulPath, "GSDRef")

                        If sVar = "" Then
                            .GSDinfo.Reference = 0
                        Else
                            ' CULng accepts the reference number written by CStr and throws on
                            ' non-numeric text.
                            .GSDinfo.Reference = CULng(sVar)
                        End If

                    End With

                Next

                ' IOLink devices
                UsrCtlPath = Path & "\IOL_Master_Ports\IOL_Master_Port"

                UsrCtlCount = xLib.XmlGetNumberOfElements(XML, UsrCtlPath)
                ' The port list is rebuilt from the IOL_Master_Port elements; a device without any
                ' ends up with a zero-length array.
                ReDim .IOL_Master_Ports(-1)

                For i As Integer = 0 To UsrCtlCount - 1

                    ReDim Preserve .IOL_Master_Ports(i)
                    .IOL_Master_Ports(i) = New s_Device.s_IOL_Master_Ports

                    Dim MasterPortPath As String = UsrCtlPath & "(" & i & ")" & "\Pin2"

                    .IOL_Master_Ports(i).Pin2.PortDef = xLib.XmlGetValue(XML, MasterPortPath, "PortDef")
                    .IOL_Master_Ports(i).Pin2.PortType = CType(CInt(Val(xLib.XmlGetValue(XML, MasterPortPath, "PortType"))), e_iolink_modes)
                    .IOL_Master_Ports(i).Pin2.SlotNumber = CInt(Val(xLib.XmlGetValue(XML, MasterPortPath, "SlotNumber")))

                    .IOL_Master_Ports(i).Pin2.IOLtext = xLib.XmlGetValue(XML, MasterPortPath, "IOLtext")
                    .IOL_Master_Ports(i).Pin2.IOLname = xLib.XmlGetValue(XML, MasterPortPath, "IOLname")

                    MasterPortPath = UsrCtlPath & "(" & i & ")" & "\Pin4"
                    .IOL_Master_Ports(i).Pin4.IOLname = xLib.XmlGetValue(XML, MasterPortPath, "IOLname")
                    .IOL_Master_Ports(i).Pin4.IOLtext = xLib.XmlGetValue(XML, MasterPortPath, "IOLtext")

                    .IOL_Master_Ports(i).Pin4.PortDef = xLib.XmlGetValue(XML, MasterPortPath, "PortDef")
                    .IOL_Master_Ports(i).Pin4.PortType = CType(CInt(Val(xLib.XmlGetValue(XML, MasterPortPath, "PortType"))), e_iolink_modes)
                    .IOL_Master_Ports(i).Pin4.SlotNumber = CInt(Val(xLib.XmlGetValue(XML, MasterPortPath, "SlotNumber")))
                    .IOL_Master_Ports(i).Pin4.NbOfOutputData = CInt(Val(xLib.XmlGetValue(XML, MasterPortPath, "NbOfOutputData")))
                    .IOL_Master_Ports(i).Pin4.NbOfInputData = CInt(Val(xLib.XmlGetValue(XML, MasterPortPath, "NbOfInputData")))

                    ' Only SET to tpf if modules are selected
                    .IOL_Master_Ports(i).Pin4.VendorID = CStr(Val(xLib.XmlGetValue(XML, MasterPortPath, "VendorID")))
                    .IOL_Master_Ports(i).Pin4.DeviceID = CStr(Val(xLib.XmlGetValue(XML, MasterPortPath, "DeviceID")))
                    .IOL_Master_Ports(i).Pin4.MinCycleTime = CStr(Val(xLib.XmlGetValue(XML, MasterPortPath, "MinCycleTime")))
                    .IOL_Master_Ports(i).Pin4.NbOfInputDataIOLD = CInt(Val(xLib.XmlGetValue(XML, MasterPortPath, "NbOfInputDataIOLD")))
                    .IOL_Master_Ports(i).Pin4.NbOfOutputDataIOLD = CInt(Val(xLib.XmlGetValue(XML, MasterPortPath, "NbOfOutputDataIOLD")))
                    ' Only the text "true" in any letter case gives True; a missing attribute
                    ' gives False.
                    .IOL_Master_Ports(i).Pin4.sioSupported = (LCase(xLib.XmlGetValue(XML, MasterPortPath, "SioSupported")) = "true")

                Next 'IO-Link devices

                ' IO-Link entries load their IODD from the application's IO-Link device folder by
                ' the name in IODD_Files(0); a read error shows the error text and ends the
                ' application.
                If .Path.IOLink <> "" Then

                    .IOD1 = New clsDevice
                    Dim Err As New clsErr
                    Dim ErrCode As clsErr.Code = .IOD1.IODDRead(Application.StartupPath & "\Devices\IO-Link\" & .CatalogInfo.IODD_Files(0).IODD).Code

                    'read IODD
                    If ErrCode <> clsErr.Code.ok Then
                        MsgBox("System Error with IODDRead: " & Err.Text(ErrCode) & " in " & .CatalogInfo.IODD_Files(0).IODD, MsgBoxStyle.Critical)
                        End
                    End If


                    'binary section IODD instance
                    Select Case .IOD1.IODDInstanceRead(XML, Path)
                        ' When the saved instance data reports a CRC error, the user is told, the
                        ' catalog info is rebuilt from the IODD for the variant whose productId
                        ' equals the saved ProductId (the first variant if none matches), and the
                        ' project folder's IODD copies are replaced.
                        Case clsErr.Code.crcError
                            MsgBox(msg("CRCchangedForInstanceData") & " Device: '" & .CatalogInfo.ProductName & "' IODD: '" & .CatalogInfo.IODD_Files(0).IODD & "'", MsgBoxStyle.Exclamation)
                            'load image out of iodd files

                            Dim mOrderNumber As Integer = -1

                            For t As Integer = 0 To .IOD1.DeviceIdentity.DeviceVariantCollection.Length - 1
                                If .IOD1.DeviceIdentity.DeviceVariantCollection(t).productId = .CatalogInfo.ProductId Then
                                    mOrderNumber = t
                                    Exit For
                                End If
                            Next

                            If mOrderNumber < 0 Then
                                mOrderNumber = 0
                            End If

                            Dim x As FileInfo = My.Computer.FileSystem.GetFileInfo(Application.StartupPath & "\Devices\IO-Link\" & .CatalogInfo.IODD_Files(0).IODD)

                            'read catalogInfo
                            .CatalogInfo = New ClsCatalog.s_CatalogInfo
                            .CatalogInfo.LoadFromDevice(.IOD1, mOrderNumber, x)

                            ' The IODD folder is ProjectRelatedPath without its last four
                            ' characters.
                            Dim pPath As String = Mid(Me.ProjectRelatedPath, 1, Me.ProjectRelatedPath.Length - 4)
                            ' Devices(p) is the same object as the With target, so
                            ' DeleteIODDFromFolder sees the freshly loaded CatalogInfo and its
                            ' IODD file list.
                            DeleteIODDFromFolder(Devices(p), .CatalogInfo.IODD_Files(0).IODD, pPath)
                            Ctg.CopyAllIODDFiles(Application.StartupPath & "\Devices\IO-Link\" & .CatalogInfo.IODD_Files(0).IODD, .IOD1, pPath)

                        Case clsErr.Code.ok

                        Case Else
                            ' Any result other than ok or CRC error only breaks into the debugger,
                            ' and loading then continues with the scope settings.
                            Debugger.Break()
                    End Select

                    UsrCtlPath = Path & "\Scope"


                    ' StrToBool is given True as its default, and the other scope values go
                    ' through Val, so missing attributes give 0 rather than the -1 defaults of
                    ' s_Scope.
                    .Scope.initial = xLib.StrToBool(xLib.XmlGetValue(XML, UsrCtlPath, "initial"), True)

                    .Scope.Analog1 = CInt(Val(xLib.XmlGetValue(XML, UsrCtlPath, "Analog1")))
                    .Scope.Analog1min = CSng(Val(xLib.XmlGetValue(XML, UsrCtlPath, "Analog1min")))
                    .Scope.Analog1max = CSng(Val(xLib.XmlGetValue(XML, UsrCtlPath, "Analog1max")))
                    .Scope.Analog2 = CInt(Val(xLib.XmlGetValue(XML, UsrCtlPath, "Analog2")))
                    .Scope.Analog2min = CSng(Val(xLib.XmlGetValue(XML, UsrCtlPath, "Analog2min")))
                    .Scope.Analog2max = CSng(Val(xLib.XmlGetValue(XML, UsrCtlPath, "Analog2max")))

                    .Scope.Digital1 = CInt(Val(xLib.XmlGetValue(XML, UsrCtlPath, "Digital1")))
                    .Scope.Digital2 = CInt(Val(xLib.XmlGetValue(XML, UsrCtlPath, "Digital2")))

                End If

            End With
        Next


        ''Finish
        Return 0

    End Function
    ''' <summary>
    ''' For each IODD file name of the device, deletes every file in ProjectFolder whose name
    ''' contains "IODD1.0", ".xml" and the name's part before the "IODD1.0" marker minus ten more
    ''' characters. If the marker starts at position 25, the first 14 characters are compared,
    ''' ignoring case; a name without the marker gives a negative length, which makes Mid throw.
    ''' </summary>
    Private Sub DeleteIODDFromFolder(ByRef d As s_Device, ByVal FileName As String, ByVal ProjectFolder As String)
        Dim f As String
        Dim pFolder As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim t As String
        Dim r As Integer
        Dim Remove As String

        If Not IsNothing(d) Then
            For Each IODDFile As ClsCatalog.s_IODD_File In d.CatalogInfo.IODD_Files
                ' The folder is listed again for every IODD file, so files deleted in an earlier
                ' round are not visited twice.
                pFolder = My.Computer.FileSystem.GetFiles(ProjectFolder)

                r = InStr(IODDFile.IODD, "IODD1.0")
                Remove = Mid(IODDFile.IODD, 1, r - 11)
                For Each f In pFolder
                    t = GetFile(f)
                    If InStr(t, "IODD1.0") > 0 And InStr(LCase(t), LCase(Remove)) > 0 And InStr(LCase(t), ".xml") > 0 Then
                        My.Computer.FileSystem.DeleteFile(f)
                    End If

                Next
            Next
        End If

    End Sub

    ' *************************************
    ' *** create a network in topology ***
    ' *************************************

    Public Sub LoadTopologyTreeview(ByRef TV As TreeView)

        ' Sorting first reorders Devices itself, so indices held elsewhere are no longer valid;
        ' then one pass per level adds nodes with Path.Name as key, and later passes find their
        ' parent nodes by the keys added in earlier passes.
        SortTopology(Devices)
        TV.Nodes.Clear()
        If Not IsNothing(Devices) Then


            Dim TVnd As TreeNode = Nothing ' Selected TV-Node

            'add all CPUs to Root
            For Each Dev In Devices
                ' Only entries without SubSystem, Device and IOLink are roots, which in a loaded
                ' topology are the CPU entries.
                If Dev.Path.SubSystem = "" And Dev.Path.Device = "" And Dev.Path.IOLink = "" Then
                    TV.Nodes.Add(Dev.Path.Name, Dev.CatalogInfo.ProductName, Dev.CatalogInfo.Icon_nsel, Dev.CatalogInfo.Icon_sel)

                    ' CBool("true") is simply True; TVnd ends up as the node of the last selected
                    ' entry met in any pass.
                    If Dev.Path.IsSelected = CBool("true") Then
                        TVnd = TV.Nodes(Dev.Path.Name)
                    End If
                End If
            Next
            'add all Subsystem childs to CPU

            For Each Dev In Devices
                If Dev.Path.SubSystem <> "" And Dev.Path.Device = "" And Dev.Path.IOLink = "" Then
                    ' And binds tighter than Or, so a subsystem shows when TCI is off, when the
                    ' invocation mode is 2, or when the mode is below 2 and both CPU and SubSystem
                    ' equal SelectedPathAtTCII.
                    If (Not TCI) Or (TCI And INI.DTini.TCI_Invocation_Mode < 2) And (Dev.Path.CPU = SelectedPathAtTCII.CPU) And (Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem) Or (TCI And INI.DTini.TCI_Invocation_Mode = 2) Then
                        TV.Nodes(Dev.Path.CPU).Nodes.Add(Dev.Path.Name, Dev.CatalogInfo.ProductName, Dev.CatalogInfo.Icon_nsel, Dev.CatalogInfo.Icon_sel)

                        If Dev.Path.IsSelected = CBool("true") Then
                            TVnd = TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.Name)
                        End If
                    End If
                End If
            Next


            'add all Device childs to Subsystem
            For Each Dev In Devices

                ' Device-level filter: everything shows without TCI or in mode 2; mode 1 keeps the
                ' selected CPU and subsystem, and mode 0 also requires the selected device. The
                ' same test guards the strand, module and IO-Link passes below.
                If (Not TCI) Or ((TCI) And (INI.DTini.TCI_Invocation_Mode = 2)) Or (TCI) And (INI.DTini.TCI_Invocation_Mode = 1 And Dev.Path.CPU = SelectedPathAtTCII.CPU And Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem) Or (TCI) And (INI.DTini.TCI_Invocation_Mode = 0 And Dev.Path.CPU = SelectedPathAtTCII.CPU And Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem And Dev.Path.Device = SelectedPathAtTCII.Device) Then

                    ' Device entries have SubSystem and Device but no LocalBS, LBSModule or
                    ' IOLink.
                    If (Dev.Path.SubSystem <> "") And (Dev.Path.Device <> "") And (Dev.Path.LocalBS = "") And (Dev.Path.LBSModule = "") And (Dev.Path.IOLink = "") Then
                        ' DP devices are labelled with their bus address in parentheses, and the
                        ' two cube ident numbers also show the slot in brackets; all other devices
                        ' show their IP address.
                        If Mid(Dev.Path.Name, 1, 2) = "DP" Then

                            If Dev.CatalogInfo.DeviceId = "0x0B8F" Or Dev.CatalogInfo.DeviceId = "0x0B3D" Then
                                TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes.Add(Dev.Path.Name, "(" & Dev.Config.BusAddress & ") " & Dev.CatalogInfo.ProductName & " [" & Dev.Config.Slot & "]", Dev.CatalogInfo.Icon_nsel, Dev.CatalogInfo.Icon_sel)

                            Else
                                TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes.Add(Dev.Path.Name, "(" & Dev.Config.BusAddress & ") " & Dev.CatalogInfo.ProductName, Dev.CatalogInfo.Icon_nsel, Dev.CatalogInfo.Icon_sel)
                            End If
                        Else
                            TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes.Add(Dev.Path.Name, "(" & Dev.Config.IPAddress & ") " & Dev.CatalogInfo.ProductName, Dev.CatalogInfo.Icon_nsel, Dev.CatalogInfo.Icon_sel)
                        End If

                        If Dev.Path.IsSelected = CBool("true") Then
                            TVnd = TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes(Dev.Path.Name)
                        End If
                    End If
                End If

            Next

            'add all LBS childs to Device
            For Each Dev In Devices

                If (Not TCI) Or ((TCI) And (INI.DTini.TCI_Invocation_Mode = 2)) Or (TCI) And (INI.DTini.TCI_Invocation_Mode = 1 And Dev.Path.CPU = SelectedPathAtTCII.CPU And Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem) Or (TCI) And (INI.DTini.TCI_Invocation_Mode = 0 And Dev.Path.CPU = SelectedPathAtTCII.CPU And Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem And Dev.Path.Device = SelectedPathAtTCII.Device) Then

                    If (Dev.Path.SubSystem <> "") And (Dev.Path.Device <> "") And (Dev.Path.LocalBS <> "") And (Dev.Path.LBSModule = "") And (Dev.Path.IOLink = "") Then
                        ' Strand entries hang below their device and show their slot in brackets.
                        TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes(Dev.Path.Device).Nodes.Add(Dev.Path.Name, Dev.CatalogInfo.ProductName & " [" & Dev.Config.Slot & "]", Dev.CatalogInfo.Icon_nsel, Dev.CatalogInfo.Icon_sel)

                        If Dev.Path.IsSelected = CBool("true") Then
                            TVnd = TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes(Dev.Path.Device).Nodes(Dev.Path.Name)
                        End If
                    End If
                End If
            Next
            'add all LBS module childs to LBS
            For Each Dev In Devices

                If (Not TCI) Or ((TCI) And (INI.DTini.TCI_Invocation_Mode = 2)) Or (TCI) And (INI.DTini.TCI_Invocation_Mode = 1 And Dev.Path.CPU = SelectedPathAtTCII.CPU And Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem) Or (TCI) And (INI.DTini.TCI_Invocation_Mode = 0 And Dev.Path.CPU = SelectedPathAtTCII.CPU And Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem And Dev.Path.Device = SelectedPathAtTCII.Device) Then

                    If (Dev.Path.SubSystem <> "") And (Dev.Path.Device <> "") And (Dev.Path.LocalBS <> "") And (Dev.Path.LBSModule <> "") And (Dev.Path.IOLink = "") Then
                        ' Module entries need the device and strand nodes from the previous
                        ' passes, and show their slot in brackets.
                        TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes(Dev.Path.Device).Nodes(Dev.Path.LocalBS).Nodes.Add(Dev.Path.Name, Dev.CatalogInfo.ProductName & " [" & Dev.Config.Slot & "]", Dev.CatalogInfo.Icon_nsel, Dev.CatalogInfo.Icon_sel)

                        If Dev.Path.IsSelected = CBool("true") Then
                            TVnd = TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes(Dev.Path.Device).Nodes(Dev.Path.LocalBS).Nodes(Dev.Path.Name)
                        End If
                    End If
                End If
            Next
            'add all IOLink devices
            For Each Dev In Devices
                ' IO-Link entries may hang under a CPU, a device or a strand module, told apart by
                ' which path fields are empty; CPU-level entries are shown without the TCI filter.
                If Dev.Path.IOLink <> "" Then
                    If Dev.Path.SubSystem = "" And Dev.Path.Device = "" And Dev.Path.LocalBS = "" And Dev.Path.LBSModule = "" Then
                        ' CPU-level ports show Port as stored, while device and module ports show
                        ' Port + 1, so port index 0 appears as "[0]" under a CPU and "[1]" under a
                        ' device.
                        TV.Nodes(Dev.Path.CPU).Nodes.Add(Dev.Path.Name, "[" & Dev.Config.Port & "] " & Dev.CatalogInfo.ProductName, Dev.CatalogInfo.Icon_nsel, Dev.CatalogInfo.Icon_sel)

                        If Dev.Path.IsSelected = CBool("true") Then
                            TVnd = TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.Name)
                        End If
                    ElseIf Dev.Path.SubSystem <> "" And Dev.Path.Device <> "" And Dev.Path.LocalBS = "" And Dev.Path.LBSModule = "" Then
                        If (Not TCI) Or ((TCI) And (INI.DTini.TCI_Invocation_Mode = 2)) Or (TCI) And (INI.DTini.TCI_Invocation_Mode = 1 And Dev.Path.CPU = SelectedPathAtTCII.CPU And Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem) Or (TCI) And (INI.DTini.TCI_Invocation_Mode = 0 And Dev.Path.CPU = SelectedPathAtTCII.CPU And Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem And Dev.Path.Device = SelectedPathAtTCII.Device) Then
                            TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes(Dev.Path.Device).Nodes.Add(Dev.Path.Name, "[" & Dev.Config.Port + 1 & "] " & Dev.CatalogInfo.ProductName, Dev.CatalogInfo.Icon_nsel, Dev.CatalogInfo.Icon_sel)
                            If Dev.Path.IsSelected = CBool("true") Then
                                TVnd = TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes(Dev.Path.Device).Nodes(Dev.Path.Name)
                            End If
                        End If

                    Else
                        If (Not TCI) Or ((TCI) And (INI.DTini.TCI_Invocation_Mode = 2)) Or (TCI) And (INI.DTini.TCI_Invocation_Mode = 1 And Dev.Path.CPU = SelectedPathAtTCII.CPU And Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem) Or (TCI) And (INI.DTini.TCI_Invocation_Mode = 0 And Dev.Path.CPU = SelectedPathAtTCII.CPU And Dev.Path.SubSystem = SelectedPathAtTCII.SubSystem And Dev.Path.Device = SelectedPathAtTCII.Device) Then
                            TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes(Dev.Path.Device).Nodes(Dev.Path.LocalBS).Nodes(Dev.Path.LBSModule).Nodes.Add(Dev.Path.Name, "[" & Dev.Config.Port + 1 & "] " & Dev.CatalogInfo.ProductName, Dev.CatalogInfo.Icon_nsel, Dev.CatalogInfo.Icon_sel)
                            If Dev.Path.IsSelected = CBool("true") Then
                                TVnd = TV.Nodes(Dev.Path.CPU).Nodes(Dev.Path.SubSystem).Nodes(Dev.Path.Device).Nodes(Dev.Path.LocalBS).Nodes(Dev.Path.LBSModule).Nodes(Dev.Path.Name)
                            End If

                        End If
                    End If
                End If
            Next
            ' Expands all nodes first so the selected node is visible once selection is set.
            TV.ExpandAll()

            ' Selection is applied only when some entry is marked selected, using the node
            ' remembered by the passes above.
            For Each Dev In Devices
                If Dev.Path.IsSelected = CBool("true") Then
                    TV.SelectedNode = TVnd
                    Exit For
                End If
            Next

        End If

    End Sub


    ''' <summary>
    ''' Sorts the array by a text key of CPU, subsystem, parent address, strand digit, module slot
    ''' and port, joined with spaces; Array.Sort moves each entry together with its key. Children
    ''' find their parent device's address, so strands, modules and IO-Link entries sort next to
    ''' their device.
    ''' </summary>
    Private Sub SortTopology(ByRef Devices() As s_Device)

        If Not IsNothing(Devices) Then
            Dim Tstr(Devices.Length - 1) As String
            For i As Integer = 0 To Devices.Length - 1
                Tstr(i) = Devices(i).Path.CPU & " " & Devices(i).Path.SubSystem & " " & GetAddress(Devices(i), Devices) & " " & GetStrang(Devices(i), Devices) & " " & GetSlot(Devices(i), Devices) & " " & GetPort(Devices(i), Devices)
            Next
            Array.Sort(Tstr, Devices)

        End If

    End Sub

    ''' <summary>
    ''' Entries without a Device field (CPU, subsystem, CPU-level IO-Link) get an empty address;
    ''' device-level entries use the parent device's padded IP address or bus address by name
    ''' prefix.
    ''' </summary>
    Private Function GetAddress(ByVal Device As s_Device, ByRef Devices() As s_Device) As String

        If Device.Path.Device <> "" Then
            Dim tstring As String = ""

            Select Case Mid(Device.Path.Device, 1, 3)
                Case "PN_"
                    tstring = GetIPnormalized(Devices, Device)

                Case "DP_"
                    tstring = Right("000" & GetBA(Devices, Device), 4)
                Case Else
                    MsgBox("error in clsTopologie.SortTopology : not expected parent of IO-Link Device", MsgBoxStyle.Critical)
                    tstring = ""

            End Select

            Return tstring

        End If
        Return ""

    End Function

    ''' <summary>
    ''' Finds the device entry whose Name is the given Path.Device and pads each of the four
    ''' dot-separated parts of its IP address to three digits, so "7" becomes "007" and "45" becomes
    ''' "045" and text order matches numeric order. The address must contain three dots, since a
    ''' missing dot makes Mid receive a negative length.
    ''' </summary>
    Private Function GetIPnormalized(ByRef Devices() As s_Device, ByVal Device As s_Device) As String

        If Not IsNothing(Devices) Then
            For i As Integer = 0 To Devices.Length - 1
                If Devices(i).Path.Name = Device.Path.Device Then
                    Dim ip As String = Devices(i).Config.IPAddress
                    Dim ipnorm As String = Right("00" & Mid(ip, 1, InStr(ip, ".", CompareMethod.Binary) - 1), 3)
                    ip = Mid(ip, InStr(ip, ".", CompareMethod.Binary) + 1)
                    ipnorm = ipnorm & "." & Right("00" & Mid(ip, 1, InStr(ip, ".", CompareMethod.Binary) - 1), 3)
                    ip = Mid(ip, InStr(ip, ".", CompareMethod.Binary) + 1)
                    ipnorm = ipnorm & "." & Right("00" & Mid(ip, 1, InStr(ip, ".", CompareMethod.Binary) - 1), 3)
                    ip = Mid(ip, InStr(ip, ".", CompareMethod.Binary) + 1)
                    ipnorm = ipnorm & "." & Right("00" & ip, 3)
                    Return ipnorm
                End If
            Next
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Pads the parent device's bus address to four digits: 5 becomes "0005", so address 5 sorts
    ''' before 12 as text.
    ''' </summary>
    Private Function GetBA(ByRef Devices() As s_Device, ByVal Device As s_Device) As String
        If Not IsNothing(Devices) Then
            For i As Integer = 0 To Devices.Length - 1
                If Devices(i).Path.Name = Device.Path.Device Then
                    Dim ip As String = Right("000000" & Devices(i).Config.BusAddress, 4)
                    Return ip
                End If
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Finds the entry named after the given LocalBS and returns the fifth character of its
    ''' LocalBS, which for IDs built as "LBS_n_..." is the strand digit n.
    ''' </summary>
    Private Function GetStrang(ByVal Device As s_Device, ByRef Devices() As s_Device) As String
        If Not IsNothing(Devices) Then
            For i As Integer = 0 To Devices.Length - 1
                If Devices(i).Path.Name = Device.Path.LocalBS Then
                    Dim strang As String = Mid(Devices(i).Path.LocalBS, 5, 1)
                    Return strang
                End If
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns the given entry's own slot padded to two digits, "7" becoming "07", once an entry
    ''' named after its LBSModule exists; entries without a module level get "".
    ''' </summary>
    Private Function GetSlot(ByVal Device As s_Device, ByRef Devices() As s_Device) As String
        If Not IsNothing(Devices) Then
            For i As Integer = 0 To Devices.Length - 1
                If Devices(i).Path.Name = Device.Path.LBSModule Then
                    Return Right("0" & CStr(Device.Config.Slot), 2)
                End If
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' IO-Link entries have Name equal to IOLink, so this finds the entry itself and returns its
    ''' port padded to four digits.
    ''' </summary>
    Private Function GetPort(ByVal Device As s_Device, ByRef Devices() As s_Device) As String
        If Not IsNothing(Devices) Then
            For i As Integer = 0 To Devices.Length - 1
                If Devices(i).Path.Name = Device.Path.IOLink Then
                    Dim port As String = Right("000" & CStr(Devices(i).Config.Port), 4)
                    Return port
                End If
            Next
        End If
        Return ""
    End Function


    ' ********************************************
    ' *** insert and delete devices to topology ***
    ' ********************************************

    Public Sub InsertToTopology(ByVal Dev As s_Device, ByVal Refresh As Boolean)
        ' Appends Dev as the last entry, starting from index 0 when Devices is Nothing, and marks
        ' the project edited.
        Dim c As Integer = 0
        If Not IsNothing(Devices) Then c = Devices.Length
        ReDim Preserve Devices(c)
        Devices(c) = Dev
        If Refresh Then LoadTopologyTreeview(frmMain.TreeViewTopologie)
        FlagEdited = True
    End Sub

    ''' <summary>
    ''' Adds an IO-Link entry for port Port of the master Dev, fills it from the catalog entry named
    ''' in that port's Pin4.IOLname and its IODD, and writes identity and process data sizes back
    ''' into the master's port. Devices must already exist. On a catalog or IODD failure the new
    ''' slot is removed and the port's IOLname cleared.
    ''' </summary>
    Public Sub InsertIOLToTopology(ByRef Dev As s_Device, ByVal Port As Integer, ByVal Refresh As Boolean)
        Cursor.Current = Cursors.WaitCursor
        Dim c As Integer = Devices.Length
        ReDim Preserve Devices(c)
        Devices(c) = New s_Device
        With Devices(c).Path
            .CPU = Dev.Path.CPU
            .SubSystem = Dev.Path.SubSystem
            .Device = Dev.Path.Device
            .LocalBS = Dev.Path.LocalBS
            .LBSModule = Dev.Path.LBSModule

            ' The IOLink name depends on the master's level: a CPU gives "IOL_" + CPU + "_" +
            ' port, a device gives "IOL_" + Device + "_" + port, a strand module gives "IOL_" +
            ' LBSModule + "_" + port; any other path shape shows a system error and leaves IOLink
            ' empty.
            If .SubSystem = "" And .Device = "" And .LocalBS = "" And .LBSModule = "" Then
                .IOLink = "IOL_" & Dev.Path.CPU & "_" & Port
            ElseIf .SubSystem <> "" And .Device <> "" And .LocalBS = "" And .LBSModule = "" Then
                .IOLink = "IOL_" & Dev.Path.Device & "_" & Port
            ElseIf .SubSystem <> "" And .Device <> "" And .LocalBS <> "" And .LBSModule <> "" Then
                .IOLink = "IOL_" & Dev.Path.LBSModule & "_" & Port
            Else
                MsgBox("System Error: InsertIOLToTopology", MsgBoxStyle.Critical)
                .IOLink = ""
            End If
            ' Name equals IOLink; DeleteIOLFromTopology finds the entry again by building "IOL_" +
            ' master Name + "_" + port, which matches because masters built by LoadFromTPF have
            ' Name equal to their CPU, Device or LBSModule field.
            .Name = .IOLink
        End With
        Devices(c).Config.Port = Port

        Dim se As ClsCatalog.s_Device
        se = Ctg.GetDeviceFromCatalog(Dev.IOL_Master_Ports(Port).Pin4.IOLname, "IOL")

        If Not IsNothing(se) Then
            Devices(c).CatalogInfo = se.CatalogInfo
        Else
            MsgBox(msg("DeviceInCatalogReq"), MsgBoxStyle.Critical)
            ' Shrinking the array by one removes the entry appended above, so Devices is back to
            ' its previous length.
            ReDim Preserve Devices(c - 1)
            Dev.IOL_Master_Ports(Port).Pin4.IOLname = ""
            Cursor.Current = Cursors.Default
            Exit Sub
        End If

        Devices(c).IOD1 = New clsDevice
        Dim ErrCode As clsErr.Code = Devices(c).IOD1.IODDRead(Application.StartupPath & "\Devices\IO-Link\" & se.CatalogInfo.IODD_Files(0).IODD).Code
        If ErrCode <> clsErr.Code.ok Then
            MsgBox("System Error: IO-Link Catalog corrupt", MsgBoxStyle.Critical)
            Devices(c).IOD1 = Nothing
            ReDim Preserve Devices(c - 1)
            Dev.IOL_Master_Ports(Port).Pin4.IOLname = ""
            Cursor.Current = Cursors.Default
            Exit Sub
        End If
        ' Catalog entries that IsIOLInstance reports get a placeholder suffix after the product
        ' name in the port text.
        If Ctg.IsIOLInstance(se.Name) Then
            Dev.IOL_Master_Ports(Port).Pin4.IOLtext = se.CatalogInfo.ProductName & " : ### InstanzName ###"
        Else
            Dev.IOL_Master_Ports(Port).Pin4.IOLtext = se.CatalogInfo.ProductName
        End If
        Dev.IOL_Master_Ports(Port).Pin4.DeviceID = Devices(c).CatalogInfo.DeviceId
        Dev.IOL_Master_Ports(Port).Pin4.VendorID = Devices(c).CatalogInfo.VendorId

        With Dev.IOL_Master_Ports(Port).Pin4
            .MinCycleTime = Devices(c).IOD1.CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime
            ' Bit lengths are rounded up to whole bytes: 9 bits give 2 bytes, 16 bits give 2 and 0
            ' bits give 0.
            Dev.IOL_Master_Ports(Port).Pin4.NbOfInputDataIOLD = (Devices(c).IOD1.ProcessDataInBitLength + 7) \ 8
            Dev.IOL_Master_Ports(Port).Pin4.NbOfOutputDataIOLD = (Devices(c).IOD1.ProcessDataOutBitLength + 7) \ 8
            .sioSupported = Devices(c).IOD1.CommNetworkProfile.TransportLayers.PhysicalLayer.sioSupported

        End With

        If Refresh Then LoadTopologyTreeview(frmMain.TreeViewTopologie)
        FlagEdited = True
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Removes the IO-Link entry of the master's port by shifting every later entry down one place
    ''' and dropping the last slot, then clears the identity, text and data size fields of that
    ''' port's Pin4; Pin4 is changed on the master object the caller passed in.
    ''' </summary>
    Public Sub DeleteIOLFromTopology(ByVal Dev As s_Device, ByVal Port As Integer, ByVal refresh As Boolean)
        Dim Found As Boolean = False
        For i As Integer = 0 To Devices.Length - 1
            If Found = False Then
                If "IOL_" & Dev.Path.Name & "_" & Port = Devices(i).Path.Name Then
                    Found = True
                End If
            Else
                Devices(i - 1) = Devices(i)
            End If
        Next
        ReDim Preserve Devices(Devices.Length - 2)
        ' Assigning 0 to these string fields stores the text "0".
        Dev.IOL_Master_Ports(Port).Pin4.DeviceID = 0
        Dev.IOL_Master_Ports(Port).Pin4.VendorID = 0

        Dev.IOL_Master_Ports(Port).Pin4.IOLtext = ""
        Dev.IOL_Master_Ports(Port).Pin4.IOLname = ""
        Dev.IOL_Master_Ports(Port).Pin4.MinCycleTime = 0
        Dev.IOL_Master_Ports(Port).Pin4.NbOfInputDataIOLD = 0
        Dev.IOL_Master_Ports(Port).Pin4.NbOfOutputDataIOLD = 0
        If refresh Then LoadTopologyTreeview(frmMain.TreeViewTopologie)
        FlagEdited = True
    End Sub

    ''' <summary>
    ''' Removes every entry whose path lies under Dev: CPU must match, and SubSystem, Device and
    ''' IOLink must match unless empty in Dev, in which case they match anything; LocalBS and
    ''' LBSModule are not compared. Each pass removes the first match by shifting later entries
    ''' down, and passes repeat until one finds nothing. A subsystem path with empty Device removes
    ''' the subsystem entry and every entry below it.
    ''' </summary>
    Public Sub DeleteFromTopology(ByVal Dev As s_Device, ByVal refresh As Boolean)
        Dim Found As Boolean

        Do
            Found = False
            For i As Integer = 0 To Devices.Length - 1
                If Found = False Then
                    'If we have to delete all devices of an CPU
                    If Dev.Path.CPU = Devices(i).Path.CPU Then
                        'If we have to delete all devices of an network
                        If Dev.Path.SubSystem = "" Or Dev.Path.SubSystem = Devices(i).Path.SubSystem Then
                            'if we have to delete device
                            If Dev.Path.Device = "" Or Dev.Path.Device = Devices(i).Path.Device Then
                                'If we have to delete all IOL devices of a lbs module
                                If Dev.Path.IOLink = "" Or Dev.Path.IOLink = Devices(i).Path.IOLink Then
                                    Found = True
                                End If
                            End If
                        End If
                    End If
                Else
                    Devices(i - 1) = Devices(i)
                End If
            Next
            If Found = True Then
                ReDim Preserve Devices(Devices.Length - 2)
            End If
        Loop While Found = True
        ' An emptied topology is stored as Nothing, which the other methods check with IsNothing.
        If Devices.Length = 0 Then Devices = Nothing
        If refresh Then LoadTopologyTreeview(frmMain.TreeViewTopologie)
        FlagEdited = True
    End Sub

    ' ***************
    ' *** getters ***
    ' ***************

    Public Function GetDevice(ByVal Name As String) As s_Device
        ' Returns the first entry whose Name matches, or Nothing; the entry is the stored object,
        ' so changes to it change the topology.
        If Not IsNothing(Devices) Then
            For i As Integer = 0 To Devices.Length - 1
                If Devices(i).Path.Name = Name Then Return Devices(i)
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the ident number of the first module in the given slot, converted by
    ''' clsDataTypes.GetVal, or 0 when no module has that slot or the device has none.
    ''' </summary>
    Public Function GetModule(ByVal Dev As s_Device, ByVal Slot As Integer) As Integer 'Ident Code
        Dim dtype As New clsDataTypes
        Dim RetVal As Integer = 0
        If Not IsNothing(Dev.Config.Modules) Then
            For k As Integer = 0 To Dev.Config.Modules.Length - 1
                If Dev.Config.Modules(k).Slot = Slot Then Return CInt(dtype.GetVal(Dev.Config.Modules(k).IdentNumber))
            Next
        End If
        Return RetVal
    End Function



    ''' <summary>
    ''' Returns the first entry marked selected, or Nothing when none is.
    ''' </summary>
    Public Function GetSelectedDevice() As s_Device
        If Not IsNothing(Devices) Then
            For k As Integer = 0 To Devices.Length - 1
                If Devices(k).Path.IsSelected = CBool("true") Then Return Devices(k) 'if selecteddevice found -» return device
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts IO-Link entries below a device or CPU for BS "IOL" when that entry supports IO-Link.
    ''' Select Case compares Name with the entry's IOLink, Device, SubSystem and CPU in that order
    ''' and takes the first equal one. Only the two counting branches leave with their count; every
    ''' other path falls through to Return 1, which replaces any value assigned to the function name
    ''' before.
    ''' </summary>
    Public Function GetNbConnected(ByVal Name As String, ByVal BS As String)
        For i As Integer = 0 To Devices.Length - 1
            If Devices(i).Path.Name = Name Then  'find Name in devices
                Select Case Name
                    Case Devices(i).Path.IOLink
                        GetNbConnected = 0
                    Case Devices(i).Path.Device
                        Select Case BS
                            Case "IOL"
                                If Devices(i).CatalogInfo.SupportsIOL > 0 Then
                                    GetNbConnected = 0
                                    For y As Integer = 0 To Devices.Length - 1
                                        ' Entries count when their Device equals the name and
                                        ' IOLink is set, which includes IO-Link entries below the
                                        ' device's strand modules.
                                        If Devices(y).Path.Device = Name And Devices(y).Path.IOLink <> "" Then GetNbConnected = GetNbConnected + 1
                                    Next
                                    Exit Function
                                Else
                                    GetNbConnected = 0
                                End If
                            Case Else
                                GetNbConnected = 0
                        End Select
                    Case Devices(i).Path.SubSystem
                        MsgBox("Error: clsTopologie/GetNBConnected", MsgBoxStyle.Critical)
                        Debugger.Break()
                    Case Devices(i).Path.CPU
                        Select Case BS
                            Case "IOL"
                                If Devices(i).CatalogInfo.SupportsIOL > 0 Then
                                    GetNbConnected = 0
                                    For y As Integer = 0 To Devices.Length - 1
                                        If Devices(y).Path.CPU = Name And Devices(y).Path.IOLink <> "" Then GetNbConnected = GetNbConnected + 1
                                    Next
                                    Exit Function
                                Else
                                    GetNbConnected = 0
                                End If
                            Case "DP", "PN"
                                GetNbConnected = 0
                        End Select
                End Select
            End If

        Next
        Return 1

    End Function

    ' ******************
    ' *** properties ***
    ' ******************

    Public Sub SelectDevice(ByVal Name As String)
        ' Clears the flag on every entry and then sets it on the first entry with that name; if no
        ' name matches, nothing stays selected.
        If Not IsNothing(Devices) Then
            For i As Integer = 0 To Devices.Length - 1
                Devices(i).Path.IsSelected = CBool("false")
            Next
            For i As Integer = 0 To Devices.Length - 1
                If Devices(i).Path.Name = Name Then
                    Devices(i).Path.IsSelected = CBool("true")
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces the first entry with the same Name by d and sets FlagEdited only when one is found;
    ''' the tree is rebuilt whenever refresh is set.
    ''' </summary>
    Public Sub WriteToTopology(ByVal d As s_Device, ByVal refresh As Boolean)
        If Not IsNothing(Devices) Then
            For i As Integer = 0 To Devices.Length - 1
                If Devices(i).Path.Name = d.Path.Name Then
                    Me.Devices(i) = d
                    Me.FlagEdited = True
                    Exit For
                End If
            Next
        End If
        If refresh Then LoadTopologyTreeview(frmMain.TreeViewTopologie)
    End Sub

    ''' <summary>
    ''' Takes the deepest of Device, SubSystem and CPU that is set and returns the entry with that
    ''' Name; LBSModule is not considered, so for a port under a strand module the cube device entry
    ''' is returned.
    ''' </summary>
    Public Function GetIOLMaster(ByVal Dev As s_Device) As s_Device
        Dim Name As String = ""
        If Dev.Path.Device <> "" Then
            Name = Dev.Path.Device
        ElseIf Dev.Path.SubSystem <> "" Then
            Name = Dev.Path.SubSystem
        ElseIf Dev.Path.CPU <> "" Then
            Name = Dev.Path.CPU

        End If


        For i As Integer = 0 To Devices.Length - 1
            If Devices(i).Path.Name = Name Then
                Return Devices(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the subsystem entry named in the path, or the CPU entry when the path has no
    ''' subsystem.
    ''' </summary>
    Public Function GetSubsystem(ByVal Dev As s_Device) As s_Device

        Dim n As String = ""
        If Dev.Path.SubSystem <> "" Then
            n = Dev.Path.SubSystem
        Else
            n = Dev.Path.CPU
        End If
        For i As Integer = 0 To Devices.Length - 1
            If Devices(i).Path.Name = n Then
                Return Devices(i)

            End If
        Next
        Return Nothing
    End Function


    ' ****************************
    ' *** define file sections ***
    ' ****************************

    ' device topology related sections

    Public Class s_LastPath
        ''' <summary>
        ''' Carries the six path fields between entries while LoadFromTPF builds the topology; Name
        ''' and IsSelected are not part of it.
        ''' </summary>
        Public CPU As String = ""
        Public SubSystem As String = ""
        Public Device As String = ""
        Public LocalBS As String = ""
        Public LBSModule As String = ""
        Public IOLink As String = ""

    End Class

    Public Class s_DocumentInfo
        ''' <summary>
        ''' An empty ToolVersionMajor after loading is what makes LoadProjectFile reject a file.
        ''' </summary>
        Public ToolVersionMajor As String = ""
        Public ToolVersionMinor As String = ""
        Public ToolVersionBuild As String = ""
        Public Created As String = ""
    End Class


    Public Class s_Info
        Public ProjectName As String = ""
        Public Author As String = ""
        Public Company As String = ""
        Public Organization As String = ""
        Public Version As String = ""
        Public Created As String = ""
        Public Description As String = ""
    End Class

    Public Class s_Change
        Public Author As String = ""
        Public Company As String = ""
        Public Organization As String = ""
        Public Version As String = ""
        Public Changed As String = ""
        Public Description As String = ""

    End Class

    ''' <summary>
    ''' One topology entry of any level; each New s_Device also creates a new clsDevice in IOD1,
    ''' which LoadProjectFile and InsertIOLToTopology replace for IO-Link entries.
    ''' </summary>
    Public Class s_Device
        Public CatalogInfo As New ClsCatalog.s_CatalogInfo
        Public Path As New s_TopoTreeview
        Public Config As New s_Config
        Public IOL_Master_Ports() As s_IOL_Master_Ports
        Public IOD1 As New clsDevice
        Public Scope As New s_Scope


        ''' <summary>
        ''' The level of an entry follows from which path fields are set: CPU only, then SubSystem,
        ''' Device, LocalBS and LBSModule down the tree, while a set IOLink marks an IO-Link device
        ''' below any of them. Name is the TreeView key and equals the field of the entry's own
        ''' level for entries created by this class.
        ''' </summary>
        Public Class s_TopoTreeview
            Public Name As String = ""
            Public IsSelected As Boolean = False
            Public CPU As String = ""
            Public SubSystem As String = ""
            Public Device As String = ""
            Public LocalBS As String = ""
            Public LBSModule As String = ""
            Public IOLink As String = ""

        End Class

        Public Class s_Config
            Public DeviceCommReference As String = ""
            Public NameOfStation As String = ""
            Public BusCategory As String = ""
            ''' <summary>
            ''' Written with CStr and read back with CInt, so a saved project always needs a numeric
            ''' value here.
            ''' </summary>
            Public BusAddress As Integer = 0
            Public PrmTelegram As String = ""
            Public ConfigTelegram As String = ""
            Public SerialNumber As String = ""
            Public IPAddress As String = ""
            Public SubNetMask As String = ""
            Public DeviceNumber As Integer = 0

            Public Port As Integer = 0
            Public Baudrate As ClsDPFNL.e_FNL_Baudrate = ClsDPFNL.e_FNL_Baudrate.BAUD_1500K
            Public Gateway As e_Gateway = e_Gateway.CS
            ''' <summary>
            ''' May be the same array object as the parameter file's module list, so sorting or
            ''' changing either affects both.
            ''' </summary>
            Public Modules() As ClsTPF.t_InvocationInterface.t_SubsystemItem.t_DeviceItem.t_ModuleItem

            Public Master As ClsTopMaster
            ''' <summary>
            ''' Shown in brackets for cube devices, strands and modules, and used by GetSlot as the
            ''' sort key of module entries.
            ''' </summary>
            Public Slot As Integer = 0
            Public InterfaceVersion As String = ""

        End Class

        ''' <summary>
        ''' Pin2 and Pin4 of one master port; only Pin4 carries IO-Link device data, and Pin2 keeps
        ''' just its type, definition, slot and texts.
        ''' </summary>
        Public Class s_IOL_Master_Ports
            Public Pin2 As New s_pin
            Public Pin4 As New s_pin


            Public Class s_pin
                Public IOLname As String = ""
                Public IOLtext As String = ""
                Public PortDef As String = ""
                ''' <summary>
                ''' Saved as its enum number in the project file and converted back with CType on
                ''' load.
                ''' </summary>
                Public PortType As e_iolink_modes = e_iolink_modes.NC
                Public SlotNumber As Integer = 0
                Public NbOfInputData As Integer = 0
                Public NbOfOutputData As Integer = 0
                Public VendorID As String = ""
                Public DeviceID As String = ""
                ''' <summary>
                ''' Kept as text; on load it passes through Val, so only a leading number survives.
                ''' </summary>
                Public MinCycleTime As String = ""
                Public NbOfInputDataIOLD As Integer = 0
                Public NbOfOutputDataIOLD As Integer = 0
                Public sioSupported As Boolean = False
            End Class
        End Class

        Public Class s_Scope
            ''' <summary>
            ''' The -1 defaults of the channel fields are replaced with 0 when a project file is
            ''' loaded without values, because Val of an empty string gives 0.
            ''' </summary>
            Public initial As Boolean = True
            Public Analog1 As Integer = -1
            Public Analog1min As Single = 0
            Public Analog1max As Single = 0
            Public Analog2 As Integer = -1
            Public Analog2min As Single = 0
            Public Analog2max As Single = 0
            Public Digital1 As Integer = -1
            Public Digital2 As Integer = -1
        End Class


    End Class

    ''' <summary>
    ''' Written to the project file as its number via CInt, so the numbers must stay stable for
    ''' saved projects to load.
    ''' </summary>
    Public Enum e_Gateway
        None = 0
        CS = 1
        FNL = 2

    End Enum

    ''' <summary>
    ''' What a port pin is defined as (kept as its number in PortDef by the simulated master).
    ''' </summary>
    Public Enum ePortDefinition
        NC = 0
        IOLINK = 1
        DI = 2
    End Enum

    ''' <summary>
    ''' PortType values are saved as these numbers and read back with CType, so renumbering changes
    ''' the meaning of existing project files; the order of the numbers does not follow the order of
    ''' the names.
    ''' </summary>
    Public Enum e_iolink_modes
        SIO_IN_NO = 1
        SIO_IN_NC = 8
        SIO_OUT = 2
        SIO_DIAG = 3
        IOLINK_SIO_NO = 4
        IOLINK_SIO_NC = 9
        IOLINK = 5 '(=IO-Link-Device in this case)
        NC = 6
        ERR = 7
    End Enum


End Class
