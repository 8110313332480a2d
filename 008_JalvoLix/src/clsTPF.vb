' Reads an XML invocation file that describes subsystems, devices, modules and submodules into the
' public IIF structure, then answers lookups by device reference from it. TPF_Read takes a file
' name out of a command string and may move the file into the program's TPF folder. It then walks
' the XML with a forward-only reader, tracking the current element kind in Elements and a current
' array index at each nesting level, and stores each attribute in the item those indexes point to.
' Device config files are imported through one ClsGSD instance, and its last import also serves
' the module lookups that follow. An empty return string means success; any other string names the
' first unexpected attribute, node or missing file. ProgID, BusCategory and BusAddress read IIF
' after TPF_Read has filled it.
Option Strict Off
Option Explicit On
Imports System.Xml
Public Class ClsTPF
    ''' <summary>
    ''' Mirrors the nesting of the XML file: one root with document, conformance and general data,
    ''' then SubsystemItem, DeviceItem, ModuleItem and SubmoduleItem arrays nested inside each
    ''' other.
    ''' </summary>
    Public Structure t_InvocationInterface
        Public xmlns As String
        Public xmlns_xsi As String
        Public xmlns_prim As String
        Public xsi_schemaLocation As String
        Public DocumentInfo As t_DocumentInfo
        Public ConformanceClass As t_ConformanceClass
        Public General As t_General
        ''' <summary>
        ''' Grown one element at a time with ReDim Preserve while attributes are read, so it stays
        ''' Nothing until a SubsystemItem attribute has been seen.
        ''' </summary>
        Public SubsystemItem() As t_SubsystemItem
        Structure t_DocumentInfo
            Dim Version As String
        End Structure
        Structure t_ConformanceClass
            Dim Name As String
            ''' <summary>
            ''' Set to True by an OptionalFeature attribute whose value matches the field name;
            ''' otherwise they keep the default False.
            ''' </summary>
            Dim CsSupportsRouting As Boolean
            Dim CsSupportsStandAloneMode As Boolean
        End Structure
        Structure t_General
            Dim CurrentLanguage As String
            Dim SelectedEntryPoint As String
            ''' <summary>
            ''' Serves as the default bus category that each SubsystemItem takes until it has its
            ''' own BusCategory attribute.
            ''' </summary>
            Dim gBusCategory As String 'new Profinet
            Dim CommServerProgID As String '??? GSD-Dateien???
            Dim DisplayNameES As String
            Dim ProjectRelatedPath As String
            Dim PlcID As String
            Dim PlcName As String
            Dim SchemaPath As String
            Dim ToolPath As String
        End Structure
        Structure t_SubsystemItem
            Dim ID As String
            Dim Name As String
            Dim BusCategory As String
            Structure t_DeviceItem
                Dim Name As String
                Dim DeviceReference As String
                Dim DeviceCommReference As String
                ''' <summary>
                ''' Kept as the attribute text, not converted to Boolean.
                ''' </summary>
                Dim IsSelected As String
                ''' <summary>
                ''' Filled through Val, so text that is not a number gives 0.
                ''' </summary>
                Dim BusAddress As Integer
                Dim IdentNumber As String
                Dim VendorID As String
                Dim UsedConfigFile As String
                ''' <summary>
                ''' Filled from the "Bitmap_Device" attribute of the config file imported for this
                ''' device.
                ''' </summary>
                Dim Bitmap As String
                Dim PrmTelegram As String
                Dim ConfigTelegram As String
                Dim UserComment As String
                'new for Profinet
                Dim IPAddress As String
                Dim SubnetMask As String
                Dim DeviceNumber As Integer
                Dim NameOfStation As String
                Dim ObjectUUID_LocalIndex As String
                Dim DefaultGateway As String
                Dim StationNumber As String
                Dim SiemensTciExtra As String
                'new for Zykus
                Structure t_ModuleItem
                    Dim Name As String
                    Dim ModuleReference As String
                    Dim IsSelected As String
                    Dim IdentNumber As String
                    Dim Slot As Integer
                    Dim API As Integer
                    Dim RecordDataObject As String
                    Dim UserComment As String
                    ''' <summary>
                    ''' Filled by looking the module's hexadecimal IdentNumber up in the config file
                    ''' that was imported most recently.
                    ''' </summary>
                    Dim GSDinfo As clsGSDdata.s_GSDdata.s_Module
                    Structure t_SubmoduleItem
                        Dim Name As String
                        Dim SubmoduleReference As String
                        Dim IsSelected As String
                        Dim IdentNumber As String
                        Dim Subslot As Integer
                        Dim API As Integer
                        Dim UserComment As String
                    End Structure
                    Dim SubmoduleItem() As t_SubmoduleItem
                End Structure
                Dim ModuleItem() As t_ModuleItem
            End Structure
            Dim DeviceItem() As t_DeviceItem
        End Structure
    End Structure
    ''' <summary>
    ''' Filled by TPF_Read and read by ProgID, BusCategory, BusAddress and FindPath. TPF_Read does
    ''' not clear it first, so a field that the new file never writes keeps its earlier value.
    ''' </summary>
    Public IIF As t_InvocationInterface
    ''' <summary>
    ''' Constants holding the bus-category identifier strings for the DP and PN categories.
    ''' </summary>
    Public Const c_Buscategory_DP As String = "036D1499-387B-11D4-86E1-00E0987270B9"
    Public Const c_Buscategory_PN As String = "DFC98364-DAB8-493B-BB92-23B3F92FEBCD"
    
    ''' <summary>
    ''' Returns "" on success or a message on the first thing it does not accept. Data stored before
    ''' an early return stays in IIF.
    ''' </summary>
    Public Function TPF_Read(ByVal command As String) As String
        Dim i As Integer
        ' Holds the name of the element being read. A ParameterItem is appended to its parent's
        ' name, for example "DeviceItemParameterItem". Attribute handling is chosen by this
        ' combined name.
        Dim Elements As String
        Dim SSItNr As Integer, DeviceNr As Integer, ModuleNr As Integer, SubModuleNr As Integer
        ' Starting at -1 makes the first increment at each level give index 0.
        SSItNr = -1 : DeviceNr = -1 : ModuleNr = -1 : SubModuleNr = -1
        ' Shared by all ParameterItem levels. Within one ParameterItem, the Name attribute must
        ' come before Value, or Value is filed under the previous item's name.
        Dim ParameterItemName As String 'used by all...ParameterItemName
        ParameterItemName = ""
        Dim fileName, tpfName As String
        Dim oDialog As OpenFileDialog
        Dim oReader As XmlReader
        Dim pos As Integer
        Dim szPath As String 'Step7
        ' One instance per read. Each device's config import replaces what the module lookups
        ' below rely on.
        Dim eGSD As ClsGSD
        eGSD = New ClsGSD
        oDialog = New OpenFileDialog 'DEBUG
        szPath = ""
        ' In debug mode a file dialog replaces the given command. Closing the dialog without a
        ' choice ends the whole application.
        If DEBUG_TCI Then
            oDialog.Filter = "TPF-Dateien|*.xml"
            oDialog.Multiselect = False
            oDialog.InitialDirectory = My.Application.Info.DirectoryPath & "\TPF"
            oDialog.ShowDialog(frmMain)
            If oDialog.FileName = "" Then End
            command = oDialog.FileName
        End If
        ' Leading spaces, quotes and slashes are skipped. For example, ` "C:\a\b.xml"` gives
        ' `C:\a\b.xml"`, and the trailing quote is cut below. A command made only of these
        ' characters gives an empty name. A slash right before a name without a drive letter stays,
        ' as the root of a "/" path.
        For pos = 1 To Len(command)
            Select Case Mid(command, pos, 1)
                Case " ", """", "/" 'all Masks are located before the first free space , (") and (/)
                Case Else : Exit For
            End Select
        Next
        fileName = Mid(command, pos, Len(command))
        If Mid(command, pos - 1, 1) = "/" And Mid(fileName, 2, 1) <> ":" Then fileName = "/" & fileName
        If Right(fileName, 1) = """" Then fileName = Mid(fileName, 1, Len(fileName) - 1)
        ' The move into the TPF folder happens only when the TPFsave setting is "yes", in any
        ' letter case.
        If LCase(INI.DTini.TPFsave) = "yes" Then
            tpfName = ""
            ' tpfName is everything after the last "\" or "/", or the whole name if there is none.
            For i = Len(fileName) To 1 Step -1
                If Mid(fileName, i, 1) = "\" Or Mid(fileName, i, 1) = "/" Then Exit For
                tpfName = Mid(fileName, i, 1) & tpfName
            Next
            ' Nothing is moved when the file already lies in the program's TPF folder, given
            ' either as an absolute path or as "TPF\" plus the name. The comparison ignores case
            ' and whether a separator is "\" or "/".
            If UCase(Replace(fileName, "/", "\")) <> UCase(Replace(My.Application.Info.DirectoryPath & "\TPF\" & tpfName, "/", "\")) And UCase(Replace(fileName, "/", "\")) <> UCase("TPF\" & tpfName) Then
                Try
                    ' The file is copied and then deleted, which amounts to a move. Failures of
                    ' either step are swallowed, and fileName is switched to the TPF folder
                    ' only when both succeed.
                    FileCopy(fileName, My.Application.Info.DirectoryPath & "\TPF\" & tpfName)
                    Kill(fileName)
                    fileName = My.Application.Info.DirectoryPath & "\TPF\" & tpfName
                Catch
                End Try
            Else
                ' A file already in the folder, or given as "TPF\" plus a name, is rewritten to
                ' the absolute TPF folder path.
                fileName = My.Application.Info.DirectoryPath & "\TPF\" & tpfName
            End If
        End If
        ' An exception from opening or reading is not caught here. The Finally block closes the
        ' reader, and the exception goes on to the caller.
        oReader = New XmlTextReader(fileName)
        Try
        ' With no resolver set, the reader does not fetch external resources such as DTDs named in
        ' the file.
        CType(oReader, XmlTextReader).XmlResolver = Nothing
        With oReader
            While .Read
                Select Case .NodeType
                    Case XmlNodeType.Element
                        ' The list wrapper elements are passed over without changing Elements, so
                        ' the kind of item last seen is kept while its list is read.
                        If .Name <> "ParameterList" And
                           .Name <> "DeviceList" And
                           .Name <> "ModuleList" And
                           .Name <> "SubmoduleList" And
                           .Name <> "SubModuleList" Then
                            If .Name = "ParameterItem" Then
                                ' A ParameterItem right after its parent gives, for example,
                                ' "ModuleItem" plus "ParameterItem". The next ParameterItem leaves
                                ' the combined name unchanged because it already contains
                                ' "ParameterItem". The next non-parameter element replaces the
                                ' name entirely.
                                If InStr(Elements, "ParameterItem") = 0 Then Elements = Elements & .Name
                            Else
                                Elements = .Name
                            End If
                            'NR Anfang
                            If Elements = "SubsystemItem" Then
                                ' A new subsystem restarts the device, module and submodule
                                ' counts, so child indexes are relative to their parent. Example:
                                ' the second DeviceItem in the first subsystem gives SSItNr 0 and
                                ' DeviceNr 1.
                                SSItNr = SSItNr + 1
                                DeviceNr = -1
                                ModuleNr = -1
                                SubModuleNr = -1
                            End If
                            If Elements = "DeviceItem" Then
                                DeviceNr = DeviceNr + 1
                                ModuleNr = -1
                                SubModuleNr = -1
                            End If
                            If Elements = "ModuleItem" Then
                                ModuleNr = ModuleNr + 1
                                SubModuleNr = -1
                            End If
                            ' Both spellings of the submodule element are counted the same way.
                            If Elements = "SubmoduleItem" Or Elements = "SubModuleItem" Then
                                SubModuleNr = SubModuleNr + 1
                            End If
                            'NR Ende
                            If .AttributeCount > 0 Then
                                Do While .MoveToNextAttribute
                                    Select Case Elements
                                        Case "InvocationInterface"
                                            Select Case .Name
                                                Case "xmlns" : IIF.xmlns = .Value
                                                Case "xmlns:xsi" : IIF.xmlns_xsi = .Value
                                                Case "xmlns:prim" : IIF.xmlns_prim = .Value
                                                Case "xsi:schemaLocation" : IIF.xsi_schemaLocation = .Value
                                                ' Any attribute not listed ends the read with this
                                                ' message, here and in each branch below.
                                                Case Else : Return ("Not estimated attribute in InvocationInterface")
                                            End Select
                                        Case "prim:DocumentInfo"
                                            Select Case .Name
                                                Case "Version" : IIF.DocumentInfo.Version = .Value
                                                Case Else : Return ("Not estimated attribute in DocumentInfo")
                                            End Select
                                        Case "ConformanceClass"
                                            Select Case .Name
                                                Case "Name" : IIF.ConformanceClass.Name = .Value
                                                Case Else : Return ("Not estimated attribute in ConformanceClass")
                                            End Select
                                        ' Matched on the attribute's value, not its name. Any
                                        ' attribute whose value is one of the two feature names
                                        ' sets that flag.
                                        Case "OptionalFeature"
                                            Select Case .Value
                                                Case "CsSupportsRouting" : IIF.ConformanceClass.CsSupportsRouting = True
                                                Case "CsSupportsStandAloneMode" : IIF.ConformanceClass.CsSupportsStandAloneMode = True
                                                Case Else : Return ("Not estimated attribute in OptionalFeature")
                                            End Select
                                            'General
                                        Case "General"
                                            Select Case .Name
                                                Case "CurrentLanguage" : IIF.General.CurrentLanguage = .Value
                                                Case "ProjectRelatedPath"
                                                    ' The exact value "Projects" selects the demo tool
                                                    ' and turns the path into the Projects folder under
                                                    ' the program's start-up folder. Any other value is
                                                    ' stored as given.
                                                    If .Value = "Projects" Then
                                                        EngineeringTool = e_EngineeringTool.ELNERO_Demo
                                                        IIF.General.ProjectRelatedPath = Application.StartupPath & "\Projects"
                                                    Else
                                                        EngineeringTool = e_EngineeringTool.Andere
                                                        IIF.General.ProjectRelatedPath = .Value
                                                    End If
                                                Case "DisplayNameES" : IIF.General.DisplayNameES = .Value
                                                Case "SchemaPath"
                                                    IIF.General.SchemaPath = .Value
                                                    ' The tool is set from the end of SchemaPath, which
                                                    ' must end in "step7\S7TCI" (11 characters).
                                                    ' Example: "C:\x\step7\S7TCI" loses its last 6
                                                    ' characters, "\S7TCI", and leaves "C:\x\step7" as
                                                    ' the tool path.
                                                    If Right(.Value, 11) = "step7\S7TCI" Then
                                                        EngineeringTool = e_EngineeringTool.STEP7
                                                        szPath = Mid(.Value, 1, Len(.Value) - 6)
                                                        IIF.General.ToolPath = szPath
                                                    End If
                                                Case "CommServer-ProgID" : IIF.General.CommServerProgID = .Value
                                                ' This is stored in the General section and becomes
                                                ' the default for each SubsystemItem read
                                                ' afterwards.
                                                Case "BusCategory" : IIF.General.gBusCategory = .Value
                                                Case "PlcID" : IIF.General.PlcID = .Value
                                                Case "PlcName" : IIF.General.PlcName = .Value
                                                Case "SelectedEntryPoint" : IIF.General.SelectedEntryPoint = .Value
                                                     'SubSystem
                                                Case Else : Return ("Not estimated attribute in General")
                                            End Select
                                        Case "SubsystemItem"
                                            ' This runs for every SubsystemItem attribute and
                                            ' writes the General default only while no bus
                                            ' category is set. The subsystem's own BusCategory
                                            ' attribute survives in any attribute order.
                                            ReDim Preserve IIF.SubsystemItem(SSItNr)
                                            If IIF.SubsystemItem(SSItNr).BusCategory Is Nothing Then IIF.SubsystemItem(SSItNr).BusCategory = IIF.General.gBusCategory
                                            Select Case .Name
                                                Case "BusCategory" : IIF.SubsystemItem(SSItNr).BusCategory = .Value
                                                Case "ID" : IIF.SubsystemItem(SSItNr).ID = .Value
                                                Case "Name" : IIF.SubsystemItem(SSItNr).Name = .Value
                                                Case Else : Return ("Not estimated attribute in SubsystemItem")
                                            End Select
                                            'DeviceItem
                                        Case "DeviceItem"
                                            ' ReDim Preserve to DeviceNr resizes the current
                                            ' subsystem's device array so the current index
                                            ' exists. Earlier devices keep their values.
                                            ReDim Preserve IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr)
                                            Select Case .Name
                                                Case "DeviceReference" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).DeviceReference = .Value
                                                Case "DeviceCommReference" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).DeviceCommReference = .Value
                                                Case "Name" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).Name = .Value
                                                Case "IsSelected" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).IsSelected = .Value
                                                Case Else : Return ("Not estimated attribute in DeviceItem")
                                            End Select
                                        Case "DeviceItemParameterItem"
                                            Select Case .Name
                                                Case "Name" : ParameterItemName = .Value
                                                Case "Value"
                                                    Select Case ParameterItemName
                                                        ' Val reads the leading number, so "12" gives 12 and
                                                        ' an empty or non-numeric value gives 0.
                                                        Case "BusAddress" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).BusAddress = Val(.Value)
                                                        Case "IdentNumber" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).IdentNumber = .Value
                                                        Case "UsedConfigFile"
                                                            ' How the config file path is built depends on
                                                            ' EngineeringTool, which the General attributes set
                                                            ' earlier. If no General attribute set it, none of
                                                            ' the three cases applies and UsedConfigFile stays
                                                            ' unset.
                                                            Select Case EngineeringTool
                                                                Case e_EngineeringTool.STEP7
                                                                    ' A bare file name is placed under the tool path's
                                                                    ' GSD folder. Example: szPath "C:\x\step7" with
                                                                    ' "abc.gsd" gives "C:\x\step7\S7data\GSD\abc.gsd". A
                                                                    ' value with a backslash is used as given.
                                                                    If InStr(.Value, "\", CompareMethod.Text) = 0 Then
                                                                        IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).UsedConfigFile = szPath & "\S7data\GSD\" & .Value
                                                                    Else
                                                                        IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).UsedConfigFile = .Value
                                                                    End If
                                                                Case e_EngineeringTool.ELNERO_Demo
                                                                    ' The file extension picks the Devices subfolder:
                                                                    ' ".xml" in any letter case goes to one folder, and
                                                                    ' every other name goes to the other.
                                                                    If LCase(Right(.Value, 4)) = ".xml" Then
                                                                        IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).UsedConfigFile = Application.StartupPath & "\Devices\PROFINET\" & GetFile(.Value)
                                                                    Else
                                                                        IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).UsedConfigFile = Application.StartupPath & "\Devices\PROFIBUS\" & GetFile(.Value)
                                                                    End If
                                                                Case e_EngineeringTool.Andere
                                                                    IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).UsedConfigFile = .Value
                                                            End Select
                                                            'check for GSD be available---------------------------------------------------------------
                                                            Call ChDir(Application.StartupPath)
                                                            ' Dir returns "" when the file is not found, which
                                                            ' ends the read. Otherwise the file is imported, and
                                                            ' a result above zero ends the read with the file's
                                                            ' name.
                                                            If Dir(IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).UsedConfigFile) <> "" Then
                                                                If eGSD.Import(IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).UsedConfigFile, "") > 0 Then Return ("Error in GSD File: " & GetFile(IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).UsedConfigFile))
                                                                IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).Bitmap = eGSD.GetAttribute("Bitmap_Device")
                                                            Else
                                                                Return ("UsedConfigFile not available")
                                                            End If
                                                        Case "Prm-Telegram" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).PrmTelegram = .Value
                                                        Case "Config-Telegram" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ConfigTelegram = .Value
                                                        Case "UserComment" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).UserComment = .Value
                                                            'begin new ------------------------------------------------------------------------------------------------------------------
                                                        Case "IPAddress" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).IPAddress = .Value
                                                        Case "SubnetMask" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).SubnetMask = .Value
                                                        Case "DeviceNumber" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).DeviceNumber = Val(.Value)
                                                        Case "VendorID" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).VendorID = .Value
                                                        Case "NameOfStation" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).NameOfStation = .Value
                                                        Case "ObjectUUID_LocalIndex" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ObjectUUID_LocalIndex = .Value
                                                        Case "DefaultGateway" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).DefaultGateway = .Value
                                                        Case "StationNumber" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).StationNumber = .Value
                                                        Case "SiemensTciExtra" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).SiemensTciExtra = .Value
                                                            'end new
                                                        Case Else : Return ("Not estimated attribute in DeviceItemParameterItem")
                                                    End Select
                                                Case Else : Return ("Not estimated attribute in DeviceItemParameterItem")
                                            End Select
                                            'start new for mults --------------------------------------------------------------------------------------------------------------------------------------
                                        Case "ModuleItem"
                                            ' The same pattern as for devices: the module array of
                                            ' the current device is resized so that index ModuleNr
                                            ' exists.
                                            ReDim Preserve IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr)
                                            Select Case .Name
                                                Case "Name" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).Name = .Value
                                                Case "IsSelected" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).IsSelected = .Value
                                                Case "ModuleReference" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).ModuleReference = .Value
                                                Case Else : Return ("Not estimated attribute in ModuleItem")
                                            End Select
                                        Case "ModuleItemParameterItem"
                                            Select Case .Name
                                                Case "Name" : ParameterItemName = .Value
                                                Case "Value"
                                                    Select Case ParameterItemName
                                                        Case "IdentNumber"
                                                            Dim ModuleIDhex As ULong
                                                            IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).IdentNumber = .Value
                                                            ' The first two characters are skipped, for example
                                                            ' a "0x" prefix, and the rest is read as
                                                            ' hexadecimal. Example: "0x00000010" gives 16. Text
                                                            ' that is not hexadecimal makes Convert throw, and
                                                            ' the read stops with that exception.
                                                            ModuleIDhex = Convert.ToUInt32(Mid(.Value, 3), 16)
                                                            ' The lookup uses the config file imported for the
                                                            ' most recent device. A module whose device had no
                                                            ' UsedConfigFile parameter is looked up in whatever
                                                            ' eGSD holds at that point.
                                                            IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).GSDinfo = eGSD.GetModule(ModuleIDhex)
                                                        Case "Slot" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).Slot = Val(.Value)
                                                        Case "API" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).API = Val(.Value)
                                                        Case "UserComment" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).UserComment = .Value
                                                        Case "RecordDataObject" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).RecordDataObject = .Value
                                                        Case Else : Return ("Not estimated attribute in ModuleItemParameterItem")
                                                    End Select
                                                Case Else : Return ("Not estimated attribute in ModuleItemParameterItem")
                                            End Select
                                        Case "SubmoduleItem", "SubModuleItem"
                                            ' This resizes the current module's submodule array;
                                            ' both element spellings reach this branch.
                                            ReDim Preserve IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).SubmoduleItem(SubModuleNr)
                                            Select Case .Name
                                                Case "Name" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).SubmoduleItem(SubModuleNr).Name = .Value
                                                Case "SubmoduleReference" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).SubmoduleItem(SubModuleNr).SubmoduleReference = .Value
                                                Case "IsSelected" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).SubmoduleItem(SubModuleNr).IsSelected = .Value
                                                Case Else : Return ("Not estimated attribute in SubmoduleItem")
                                            End Select
                                        Case "SubmoduleItemParameterItem", "SubModuleItemParameterItem"
                                            Select Case .Name
                                                Case "Name" : ParameterItemName = .Value
                                                Case "Value"
                                                    ' Unlike the device and module levels, an unlisted
                                                    ' parameter name here is ignored instead of ending
                                                    ' the read.
                                                    Select Case ParameterItemName
                                                        Case "IdentNumber" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).SubmoduleItem(SubModuleNr).IdentNumber = .Value
                                                        Case "Subslot", "SubSlot" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).SubmoduleItem(SubModuleNr).Subslot = Val(.Value)
                                                        Case "API" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).SubmoduleItem(SubModuleNr).API = Val(.Value)
                                                        Case "UserComment" : IIF.SubsystemItem(SSItNr).DeviceItem(DeviceNr).ModuleItem(ModuleNr).SubmoduleItem(SubModuleNr).UserComment = .Value
                                                            'new for Profinet
                                                    End Select
                                                Case Else : Return ("Not estimated attribute in SubmoduleItemParameterItem")
                                            End Select
                                        ' Any other element that has attributes, whatever its
                                        ' name, ends the read with this message.
                                        Case Else : Return "Not estimated attribute in SubmoduleItemParameterItem"
                                    End Select
                                Loop
                            End If
                        End If
                    ' Text content and comments anywhere in the file end the read. End tags, the
                    ' XML declaration and whitespace are passed over. Every other node type, such
                    ' as CDATA or a processing instruction, ends it too.
                    Case XmlNodeType.Text : Return ("Not estimated text")
                    Case XmlNodeType.Comment : Return ("Not estimated comment")
                    Case XmlNodeType.EndElement
                    Case XmlNodeType.XmlDeclaration
                    Case XmlNodeType.Whitespace
                    Case Else : Return ("Not estimated element")
                End Select
            End While
        End With
        Finally
            ' The reader is closed on success, on an early Return and on an exception alike.
            oReader.Close()
        End Try
        oReader = Nothing
        Return ""
    End Function
    ''' <summary>
    ''' Gives the CommServer-ProgID attribute from the General section, or Nothing if no read has
    ''' set it.
    ''' </summary>
    ReadOnly Property ProgID() As String
        Get
            ProgID = IIF.General.CommServerProgID
        End Get
    End Property
    ''' <summary>
    ''' As the class's default property, an instance can be indexed by a device reference. It
    ''' returns the bus category of the subsystem holding the first device with that reference, or
    ''' "" when none is found.
    ''' </summary>
    Default ReadOnly Property BusCategory(ByVal DeviceID As String) As String
        Get
            Dim Dev As t_InvocationInterface.t_SubsystemItem.t_DeviceItem
            ' New values are passed ByRef so FindPath can fill them. They are only read when
            ' FindPath returns True.
            Dev = New t_InvocationInterface.t_SubsystemItem.t_DeviceItem
            Dim SubSys As t_InvocationInterface.t_SubsystemItem
            SubSys = New t_InvocationInterface.t_SubsystemItem
            If Me.FindPath(DeviceID, SubSys, Dev) Then
                BusCategory = SubSys.BusCategory
            Else
                BusCategory = ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Example: a device read with BusAddress "3" gives "3". A found device that had no BusAddress
    ''' parameter gives "0", and an unknown reference gives "".
    ''' </summary>
    Public ReadOnly Property BusAddress(ByVal DeviceID As String) As String
        Get
            Dim Dev As t_InvocationInterface.t_SubsystemItem.t_DeviceItem
            Dev = New t_InvocationInterface.t_SubsystemItem.t_DeviceItem
            Dim SubSys As t_InvocationInterface.t_SubsystemItem
            SubSys = New t_InvocationInterface.t_SubsystemItem
            If Me.FindPath(DeviceID, SubSys, Dev) Then
                BusAddress = CStr(Dev.BusAddress)
            Else
                BusAddress = ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Linear search with an exact, case-sensitive match on DeviceReference, where the first match
    ''' wins. On failure, SubSys and Dev hold the last items visited. A SubsystemItem or DeviceItem
    ''' array that is still Nothing is treated as empty.
    ''' </summary>
    Private Function FindPath(ByVal DevRef As String, ByRef SubSys As t_InvocationInterface.t_SubsystemItem, ByRef Dev As t_InvocationInterface.t_SubsystemItem.t_DeviceItem) As Boolean
        Dim SubSysIt As Integer, DevIt As Integer
        If IIF.SubsystemItem Is Nothing Then Return False
        ' Arrays grown with ReDim start at index 0, so the lower bound here is 0.
        For SubSysIt = IIF.SubsystemItem.GetLowerBound(0) To IIF.SubsystemItem.GetUpperBound(0)
            SubSys = Me.IIF.SubsystemItem(SubSysIt)
            ' A subsystem with no device attributes read keeps a Nothing device array and is
            ' passed over.
            If SubSys.DeviceItem Is Nothing Then Continue For
            For DevIt = SubSys.DeviceItem.GetLowerBound(0) To SubSys.DeviceItem.GetUpperBound(0)
                Dev = SubSys.DeviceItem(DevIt)
                If Dev.DeviceReference = DevRef Then Return True
            Next
        Next
        Return False
    End Function
End Class
