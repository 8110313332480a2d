' Registers and unregisters the tool for TCI calls, then builds a project from the data a TCI call
' hands over. To register or unregister, it writes a tool description file and a registry command
' file, runs a separate helper executable on the command file and checks its exit code. At call
' time, ReadTPF reads the TPF file named on the command line into the shared TPF field.
' CreateProject then prunes any existing project file and merges each relevant device item against
' the master catalog. ReadTPF must succeed before CreateProject, because every project step reads
' TPF.IIF, and results come back as bit sets of eCreateProject.
Option Explicit On
Option Strict On

Imports IOLDT_C.modCommon
Imports IOLDT_C.modCommNetProfile
Imports IOLDT_DC
Imports IOLDT_M
Imports IOLDT_MC
Imports IOLDT_P
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class clsTCI
#Region "Declarations"
    ''' <summary>
    ''' Settings object handed in by the constructor; Install, ReadTPF and CreateProject read their
    ''' TCI flags and the user role from it.
    ''' </summary>
    Private vIni As IOLDT_P.clsIni
    ''' <summary>
    ''' Single TPF instance shared by all methods: ReadTPF fills it, and ClearProject, MergeProject
    ''' and ProjectName read its IIF content afterwards.
    ''' </summary>
    Private TPF As New ClsTPF
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Bit flags, so several results can be ORed into one Byte; ok (0) means no bit is set.
    ''' </summary>
    Public Enum eCreateProject As Integer
        ok = 0
        noIOLM = 1
        GSDError = 2
        noSelected = 4
        globalError = 8
        MasterConfigError = &H10
    End Enum

    ''' <summary>
    ''' Device processes only selected devices in subsystems that have a selection, Subsystem
    ''' processes every device of those subsystems, and All processes every device of every
    ''' subsystem.
    ''' </summary>
    Public Enum eTCIInvocationMode As Integer
        Device
        Subsystem
        All
        ' A tool call: the devices selected in the engineering tool.
        T = Device
    End Enum

    ''' <summary>
    ''' The CreateProject bits as the main window reports them.
    ''' </summary>
    Public Enum eCreateProjectWarning As Integer
        ''' <summary>
        ''' Groups the CreateProject bits by meaning; GSD covers two bits, so its value is 2 Or 16 =
        ''' 18.
        ''' </summary>
        TPF = eCreateProject.globalError
        GSD = eCreateProject.GSDError Or eCreateProject.MasterConfigError
        IOLM = eCreateProject.noIOLM
        Ignore = eCreateProject.noSelected
    End Enum
#End Region

#Region "Properties"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Keeps the caller's settings object so later calls see the same instance.
    ''' </summary>
    Public Sub New(ByRef INI As clsIni)
        vIni = INI
    End Sub

    ''' <summary>
    ''' Registers the tool: ensures the PID file exists, collects the TCI device ids of PROFINET and
    ''' PROFIBUS master types from the catalog, and has the helper executable write them to the
    ''' registry. It returns False only when the PID file can't be written; registry failures are
    ''' shown but still return True.
    ''' </summary>
    Public Function Install(ByRef MCtg_BL As MasterCatalogBLInterface, ByVal GUID As String) As Boolean
        Dim i As Integer
        Dim TCI_PNdevices() As String
        Dim TCI_DPdevices() As String
        Dim PNId As String
        Dim DPId As String

        ' Without a PID file there is nothing for the registry entries to point at, so
        ' registration stops here.
        If CreatePID() = False Then Return False

        ' Starts with an empty array so the ReDim Preserve below grows it by one slot per accepted
        ' master type.
        ReDim TCI_PNdevices(-1)
        For Each Mtype As clsMasterType In MCtg_BL.MasterTypes
            If Mtype.FieldbusInterface.type = eFBCommNetProfile.PROFINET Then
                ' Skips master types with no TCI device id or the all-zero id "0x0000".
                If (Not Mtype.FieldbusInterface.TCIInterface.deviceId = "") And Not Mtype.FieldbusInterface.TCIInterface.deviceId = "0x0000" Then
                    ReDim Preserve TCI_PNdevices(TCI_PNdevices.Length)
                    ' Keeps only the last four characters of the device id, so for example
                    ' "0x01A5" stays "0x01A5"; a shorter id is taken whole.
                    PNId = "0x" & Right(Mtype.FieldbusInterface.TCIInterface.deviceId, 4)
                    ' The TCI vendor id wins over the device identity vendor id; with vendor
                    ' "0x002A" the entry becomes "0x002A-0x01A5".
                    If Not Mtype.FieldbusInterface.TCIInterface.vendorId = "" Then
                        TCI_PNdevices(TCI_PNdevices.Length - 1) = Mtype.FieldbusInterface.TCIInterface.vendorId & "-" & PNId
                    Else
                        TCI_PNdevices(TCI_PNdevices.Length - 1) = Mtype.DeviceIdentity.vendorId & "-" & PNId
                    End If
                End If
            End If
        Next

        ReDim TCI_DPdevices(-1)
        For Each Mtype As clsMasterType In MCtg_BL.MasterTypes
            If Mtype.FieldbusInterface.type = eFBCommNetProfile.PROFIBUS Then
                If (Not Mtype.FieldbusInterface.TCIInterface.deviceId = "") And Not Mtype.FieldbusInterface.TCIInterface.deviceId = "0x0000" Then
                    ReDim Preserve TCI_DPdevices(TCI_DPdevices.Length)
                    DPId = "0x" & Right(Mtype.FieldbusInterface.TCIInterface.deviceId, 4)
                    ' PROFIBUS entries carry only the device id, with no vendor prefix.
                    TCI_DPdevices(TCI_DPdevices.Length - 1) = DPId
                End If
            End If
        Next

        ' With no ids but the installation flag set, the command file goes out with empty device
        ' lists, so the helper can still remove older entries.
        If (TCI_PNdevices.Length > 0 Or TCI_DPdevices.Length > 0 Or vIni.TCI_Installation) Then  'call always to remove installation
            If Not WriteRegistryCommandFile(GUID, Path.Combine(My.Application.Info.DirectoryPath, "IO-Link Device Tool - PID.xml"), Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe"), TCI_PNdevices, TCI_DPdevices, False) Then
                MsgBox(msg("WriteRCFError", "Internal error to write temporary command file"), MsgBoxStyle.Critical)
            End If

            ' The helper reads the command file just written, so this call must follow
            ' WriteRegistryCommandFile.
            i = CallRCFEXE()

            Select Case i
                ' Exit code 20 is also what CallRCFEXE returns when the helper could not be
                ' started, and that case has already shown its own message.
                Case 0, 20 'ok or Cancel by user
                Case Else
                    MsgBox(msg("WriteRegistryError", "Registry can't be written. If you don't have administrator rights, please ask your administrator. You can set the TCI registry entries from option menu later."), MsgBoxStyle.Critical)
            End Select
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds the tool description with English and German texts and conformance class C3, and
    ''' writes it only when no PID file exists yet, so an existing file is never refreshed here.
    ''' </summary>
    Public Function CreatePID() As Boolean
        Dim PID_File As String
        Dim tPID As New clsPID

        tPID.VendorName = "CALVEDEX GmbH"
        Dim ToolDescription(1) As clsPID.sToolDescription
        ToolDescription(0).Name = cTitel
        ToolDescription(0).Description = "IO-Link Engineering Tool for IO-Link masters and devices"
        ToolDescription(0).Language = "en"
        ToolDescription(1).Name = cTitel
        ToolDescription(1).Description = "IO-Link Engineering Tool für IO-Link Master und Devices"
        ToolDescription(1).Language = "de"
        tPID.ToolDescription = ToolDescription
        tPID.TCIConformanceClass = clsPID.eTCIConformanceClass.C3

        PID_File = My.Application.Info.DirectoryPath & "\IO-Link Device Tool - PID.xml"
        If Not My.Computer.FileSystem.FileExists(PID_File) Then
            If Not tPID.Write_PID(PID_File) Then
                MsgBox(msg("TCI_WriteErrorPID", "PID File can't be written"), vbCritical, cTitel)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Deletes the PID file, then has the helper run a command file marked as uninstall with no
    ''' device lists. Any non-zero exit code, including 20, is reported with the code in the
    ''' message.
    ''' </summary>
    Public Sub Uninstall(ByVal GUID As String)
        Dim i As Integer
        Dim PID_File As String

        PID_File = My.Application.Info.DirectoryPath & "\IO-Link Device Tool - PID.xml"
        If My.Computer.FileSystem.FileExists(PID_File) Then
            Try
                My.Computer.FileSystem.DeleteFile(PID_File)
            Catch ex As Exception
                'doesn't matter
            End Try
        End If

        ' Passing Nothing for both lists makes WriteRegistryCommandFile leave out the PN_Devices
        ' and DP_Devices elements entirely.
        If Not WriteRegistryCommandFile(GUID, "", "", Nothing, Nothing, True) Then
            MsgBox(msg("WriteRCFError", "Internal error to write temporary command file"), MsgBoxStyle.Critical)
        End If

        i = CallRCFEXE()
        If i <> 0 Then
            MsgBox(msg("WriteRegistryError", "Registry can't be written. Error Code " & i.ToString() & ".If you don't have administrator rights, please ask your administrator. You can set the TCI registry entries from option menu later."), MsgBoxStyle.Critical)
        End If
    End Sub

    ''' <summary>
    ''' Takes the TPF path from the command line and loads it into the shared TPF field; False means
    ''' there was no usable path or the read failed.
    ''' </summary>
    Public Function ReadTPF(ByVal CommandLine As String) As Boolean
        Dim ClnCMD As String
        Dim I As Integer
        Dim ReadSuccessful As String

        ClnCMD = ""
        ' Starts at index 1, skipping the first character, and drops every double quote, so
        ' "\"C:\\x.tpf\"" becomes C:\x.tpf.
        For I = 1 To CommandLine.Length - 1
            If CommandLine(I) <> """" Then
                ClnCMD = ClnCMD & CommandLine(I)
            End If
        Next I

        If ClnCMD = "" Then Return False

        ' The debug copy of the TPF goes under the user data Temp folder; copying is switched on
        ' only when the settings ask for it.
        TPF.DebugTPFPath = PathUserData & "\Temp"
        If vIni.TCI_Debug Then TPF.StoreTPF = True
        ' TPF_Read returns an empty string on success and an error text otherwise.
        ReadSuccessful = TPF.TPF_Read(ClnCMD)
        If ReadSuccessful <> "" Then
            MsgBox("Read TPF Error: " & ReadSuccessful, vbCritical, cTitel)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds the project for one TCI call. The file name comes from the TPF project path plus
    ''' ProjectName. An existing file is opened and pruned to the masters still present, and then
    ''' the TPF devices are merged in. The returned Byte is the eCreateProject bit set, and any
    ''' exception from the merge becomes globalError (8).
    ''' </summary>
    Public Function CreateProject(ByRef Project As clsProject, ByRef DCtg_BL As DeviceCatalogBLInterface, ByRef MCtg_BL As MasterCatalogBLInterface, ByVal TCIInvocationMode As eTCIInvocationMode) As Byte
        Dim WasOpen As Boolean = False
        Dim R As Byte

        Project.FileName = TPF.IIF.ProjectRelatedPath & "\" & ProjectName() & ".xml"
        If My.Computer.FileSystem.FileExists(Project.FileName) Then
            Try
                Project.OpenProject(Project.FileName, vIni.UserRole, WasOpen)
                ' Pruning runs only after a successful open; the merge below then re-adds or
                ' updates masters from the current TPF.
                ClearProject(Project)
            Catch ex As Exception
                MsgBox(msg("TCIProjectOpenError", "System error with open TCI project. The project content is stored as backup and reset."), MsgBoxStyle.Critical, cTitel)
                Try
                    ' The broken file is kept as a .bak copy before deletion, so its content is
                    ' not lost.
                    My.Computer.FileSystem.CopyFile(Project.FileName, Project.FileName & ".bak", True)
                    My.Computer.FileSystem.DeleteFile(Project.FileName)
                    ' Clear would drop the file name, so it is saved and restored so that the
                    ' project still points at the same path.
                    Dim FN As String = Project.FileName
                    Project.Clear()
                    Project.FileName = FN
                Catch ex2 As Exception
                End Try
            End Try
        End If

        Try
            R = MergeProject(Project, DCtg_BL, MCtg_BL, TCIInvocationMode)
        Catch ex As Exception
            R = CByte(eCreateProject.globalError)
        End Try

        Return R
    End Function

    ''' <summary>
    ''' Deselects every master and deletes each one whose station name matches no device item in the
    ''' PROFINET category of the TPF. The second category's case sets nothing, so no master survives
    ''' through it.
    ''' </summary>
    Private Function ClearProject(ByRef Project As clsProject) As Boolean
        Dim m As Integer
        Dim Master As IOLDT_M.Master_Interface
        Dim i As Integer
        Dim ii As Integer
        Dim NewMaster As Boolean = False

        ' Backwards, so deleting a master does not shift the ones still to be checked.
        For m = Project.GetNbOfMasters - 1 To 0 Step -1
            NewMaster = False
            Master = Project.GetMaster(m)
            ' Deselection here lets MergeProject set Selected again only for masters that the
            ' current call marks as selected.
            Master.Selected = False
            For i = 0 To TPF.IIF.SubsystemItem.Length - 1
                For ii = 0 To TPF.IIF.SubsystemItem(i).DeviceItem.Length - 1
                    Select Case TPF.IIF.SubsystemItem(i).BusCategory
                        'Profinet
                        Case "DFC98364-DAB8-493B-BB92-23B3F92FEBCD"
                            If Master.MasterInstanceData.NameOfStation = TPF.IIF.SubsystemItem(i).DeviceItem(ii).NameOfStation Then
                                NewMaster = True
                            End If
                            'Profibus
                        Case "036D1499-387B-11D4-86E1-00E0987270B9"

                    End Select
                Next
            Next
            If Not NewMaster Then Project.DeleteMaster(Project.GetMasterKey(m))
        Next

        Return True
    End Function

    ''' <summary>
    ''' Walks the TPF subsystems and device items chosen by the invocation mode. Each device is
    ''' matched to a catalog master type and then to an existing project master, which is merged, or
    ''' a new one is created. Result bits are ORed into R. R starts with noSelected, which is
    ''' cleared once any selected master is in the project; one selected master with result 2 gives
    ''' 4 Or 2 = 6, then 6 And Not 4 = 2.
    ''' </summary>
    Private Function MergeProject(ByRef Project As clsProject, ByRef DCtg_BL As DeviceCatalogBLInterface, ByRef MCtg_BL As MasterCatalogBLInterface, ByVal TCIInvocationMode As eTCIInvocationMode) As Byte
        Dim R As Byte = CByte(eCreateProject.noSelected)
        Dim i As Integer
        Dim ii As Integer
        Dim res As Byte

        ' Marks the project as modified up front, even if no device ends up merged.
        Project.Changed = True

        For i = 0 To TPF.IIF.SubsystemItem.Length - 1
            If (isSelectedSub(TPF.IIF.SubsystemItem(i))) Or TCIInvocationMode = eTCIInvocationMode.All Then
                For ii = 0 To TPF.IIF.SubsystemItem(i).DeviceItem.Length - 1
                    res = 0
                    If (TPF.IIF.SubsystemItem(i).DeviceItem(ii).IsSelected) Or TCIInvocationMode <> eTCIInvocationMode.Device Then
                        Dim DiscModule As New IOLDT_CI.CI_LLI.clsMasterDiscoveryGet
                        Dim MasterType As String
                        Dim DevDeviceID As String
                        Dim DevVendorID As String
                        Dim MasterDeviceID As String = ""
                        Dim MasterVendorID As String = ""
                        Dim ApplicationModuleTypeID As String
                        Dim FoundMaster As String
                        Dim MasterFound As Boolean
                        Dim MasterKey As String
                        Dim Master As IOLDT_M.Master_Interface
                        Dim m As Integer
                        Dim MCdevice As IOLDT_MC.clsMasterType

                        DiscModule.NameOfStation = TPF.IIF.SubsystemItem(i).DeviceItem(ii).NameOfStation
                        DiscModule.UniqueDeviceIdentifier = ""
                        DiscModule.CommunicationServerProgID = TPF.IIF.CommServerProgID

                        MasterType = ""
                        ApplicationModuleTypeID = ""
                        Select Case TPF.IIF.SubsystemItem(i).BusCategory
                            'Profinet
                            Case "DFC98364-DAB8-493B-BB92-23B3F92FEBCD"
                                MasterType = "SUB_PN00"
                                DiscModule.IPAddress = TPF.IIF.SubsystemItem(i).DeviceItem(ii).IPAddress
                                ' The first module's ident number is the application module type
                                ' used below to pick among catalog entries with an additional id;
                                ' this assumes each device item of this category has at least one
                                ' module.
                                ApplicationModuleTypeID = TPF.IIF.SubsystemItem(i).DeviceItem(ii).ModuleItem(0).IdentNumber
                                'Profibus
                            Case "036D1499-387B-11D4-86E1-00E0987270B9"
                                MasterType = "SUB_DP00"
                                DiscModule.IPAddress = TPF.IIF.SubsystemItem(i).DeviceItem(ii).IPAddress
                            Case Else
                                ' An unknown bus category keeps a master type prefix that the
                                ' project code does not know, and leaves the address empty.
                                MasterType = "SUB_XX00" 'does not exist use as an error
                                DiscModule.IPAddress = ""
                        End Select
                        DiscModule.BusCategory = TPF.IIF.SubsystemItem(i).BusCategory
                        DevVendorID = TPF.IIF.SubsystemItem(i).DeviceItem(ii).VendorID

                        DevDeviceID = TPF.IIF.SubsystemItem(i).DeviceItem(ii).IdentNumber
                        FoundMaster = ""
                        MasterFound = False
                        ' A catalog entry matches when its TCI device id equals the device's ident
                        ' number and either the vendor ids agree or the device item has no vendor
                        ' id. Among matches, an empty additional id accepts any module, while a
                        ' set one must equal the application module type; the first match wins.
                        For Each MCdevice In MCtg_BL.MasterTypes
                            MasterVendorID = MCdevice.DeviceIdentity.vendorId
                            MasterDeviceID = MCdevice.DeviceIdentity.vendorId
                            If MCdevice.FieldbusInterface.TCIInterface.vendorId <> "" Then
                                MasterVendorID = MCdevice.FieldbusInterface.TCIInterface.vendorId
                            End If
                            ' And binds tighter than Or, so this reads as (device id And vendor)
                            ' Or (device id And empty device vendor).
                            If (MCdevice.FieldbusInterface.TCIInterface.deviceId = DevDeviceID) And
                               (MasterVendorID = DevVendorID) Or
                                (MCdevice.FieldbusInterface.TCIInterface.deviceId = DevDeviceID) And
                                (DevVendorID = "") Then
                                If MCdevice.FieldbusInterface.TCIInterface.additionalId = "" Then
                                    FoundMaster = MCdevice.DeviceIdentity.deviceId
                                    MasterFound = True
                                    Exit For
                                ElseIf MCdevice.FieldbusInterface.TCIInterface.additionalId = ApplicationModuleTypeID Then
                                    FoundMaster = MCdevice.DeviceIdentity.deviceId
                                    MasterFound = True
                                    Exit For
                                End If
                            End If
                        Next

                        If MasterFound Then
                            MasterFound = False
                            MasterKey = ""
                            ' Looks for a master already in the project: PROFINET masters are
                            ' matched by station name, and PROFIBUS masters by CommRef against the
                            ' device's IPAddress value.
                            For m = 0 To Project.GetNbOfMasters - 1
                                Master = Project.GetMaster(m)
                                MasterKey = Project.GetMasterKey(m)
                                Select Case Master.MasterType.FieldbusInterface.type
                                    Case eFBCommNetProfile.PROFINET
                                        If DiscModule.BusCategory = "DFC98364-DAB8-493B-BB92-23B3F92FEBCD" Then
                                            If Master.MasterInstanceData.NameOfStation = DiscModule.NameOfStation Then
                                                MasterFound = True
                                                Exit For
                                            End If
                                        End If
                                    Case eFBCommNetProfile.PROFIBUS
                                        If DiscModule.BusCategory = "036D1499-387B-11D4-86E1-00E0987270B9" Then
                                            If Master.MasterInstanceData.CommRef = DiscModule.IPAddress Then
                                                MasterFound = True
                                                Exit For
                                            End If
                                        End If
                                End Select
                            Next
                            If MasterFound Then
                                ' Merge True updates the existing master from the engineering
                                ' tool's data instead of building it from scratch.
                                res = GetMasterConfig(Project, DCtg_BL, MasterKey, TPF.IIF.SubsystemItem(i).DeviceItem(ii), TPF.EngineeringTool, True)
                                If res > 0 Then
                                    WriteLog("Error read master config: '" & GetCurrentResultMessage(res) & "' Master: " & TPF.IIF.SubsystemItem(i).DeviceItem(ii).Name, eWriteLog.Error)
                                End If
                                R = CByte(R Or res)
                            Else
                                ' The new master's name is the type prefix plus the subsystem
                                ' index, so subsystem 2 over PROFINET gives SUB_PN002.
                                MasterKey = Project.CreateNewMaster(MasterDeviceID, FoundMaster, MasterType & CStr(i), DiscModule)
                                If MasterKey <> "" Then
                                    Try
                                        res = GetMasterConfig(Project, DCtg_BL, MasterKey, TPF.IIF.SubsystemItem(i).DeviceItem(ii), TPF.EngineeringTool, False)
                                    Catch ex As Exception
                                        ' 16 is the MasterConfigError bit, so a thrown error reads
                                        ' as a master configuration failure.
                                        res = 16
                                    End Try
                                    If res > 0 Then
                                        WriteLog("Error read master config: '" & GetCurrentResultMessage(res) & "' Master: " & TPF.IIF.SubsystemItem(i).DeviceItem(ii).Name, eWriteLog.Error)
                                    End If
                                    R = CByte(R Or res)
                                End If
                            End If
                            If MasterKey <> "" Then
                                ' The master's selection mirrors the device item's, whether the
                                ' master was found or just created.
                                Project.GetMaster(MasterKey).Selected = TPF.IIF.SubsystemItem(i).DeviceItem(ii).IsSelected
                                If Project.GetMaster(MasterKey).Selected Then
                                    R = CByte(R And Not eCreateProject.noSelected)
                                End If
                            Else
                                ' An empty key means CreateNewMaster produced no master, which is
                                ' reported as no IOLM.
                                R = CByte(R Or eCreateProject.noIOLM)
                                WriteLog("Error read master config: '" & GetCurrentResultMessage(CByte(eCreateProject.noIOLM)) & "' Master: " & TPF.IIF.SubsystemItem(i).DeviceItem(ii).NameOfStation, eWriteLog.Error)
                            End If
                        Else
                            'if it will be merged
                            Dim ig As New clsGetMasterConfig
                            ' Devices without a catalog match are flagged as noIOLM unless
                            ' CheckIgnore accepts them.
                            If Not ig.CheckIgnore(TPF.IIF.SubsystemItem(i).DeviceItem(ii)) Then
                                R = CByte(R Or eCreateProject.noIOLM)
                                WriteLog("Error read master config: '" & GetCurrentResultMessage(CByte(eCreateProject.noIOLM)) & "' Master: " & TPF.IIF.SubsystemItem(i).DeviceItem(ii).NameOfStation, eWriteLog.Error)
                            End If
                        End If
                    End If
                Next
            End If
        Next

        Return R
    End Function

    ''' <summary>
    ''' Turns result bits into a comma-separated text in the fixed order 8, 2, 1, 16; for example,
    ''' 0x0B gives "non specific error, GSD conventions error, no IOLM found". Bit 4 (noSelected)
    ''' adds no text.
    ''' </summary>
    Private Function GetCurrentResultMessage(ByVal res As Byte) As String
        Dim R As String = ""

        If (res And &H8) > 0 Then R = R & "non specific error"
        If (res And &H2) > 0 Then
            If R <> "" Then R = R & ", "
            R = R & "GSD conventions error"
        End If
        If (res And &H1) > 0 Then
            If R <> "" Then R = R & ", "
            R = R & "no IOLM found"
        End If
        If (res And &H10) > 0 Then
            If R <> "" Then R = R & ", "
            R = R & "read GSD data error"
        End If

        Return R
    End Function

    ''' <summary>
    ''' True as soon as one device item is selected; a subsystem with no device items returns False.
    ''' </summary>
    Private Function isSelectedSub(ByRef SubS As ClsTPF.clsSubsystemItem) As Boolean
        Dim i As Integer

        For i = 0 To SubS.DeviceItem.Length - 1
            If SubS.DeviceItem(i).IsSelected Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' For the two engineering system names handled here, cuts the project path at a known marker
    ''' folder and passes the part before it to GetFile; for example, D:\P\AdditionalFiles\TCI\x
    ''' gives D:\P. Any other system uses the fixed name TCI_Project.
    ''' </summary>
    Private Function ProjectName() As String
        Select Case TPF.IIF.DisplayNameES
            Case "STEP 7"
                Dim NF As String = TPF.IIF.ProjectRelatedPath
                Dim P As String = Mid(NF, 1, InStr(NF, "\Global\CALVEDEX GmbH\") - 1)
                Dim F As String = GetFile(P)
                Return F
            Case "Siemens TIA Portal"
                Dim NF As String = TPF.IIF.ProjectRelatedPath
                Dim P As String = Mid(NF, 1, InStr(NF, "\AdditionalFiles\TCI\") - 1)
                Dim F As String = GetFile(P)
                Return F
            Case Else
                Return "TCI_Project"
        End Select
    End Function

    ''' <summary>
    ''' Delegates the configuration to clsGetMasterConfig, then hands the master's ports over with
    ''' HandPortsToCI whatever the result code was.
    ''' </summary>
    Private Function GetMasterConfig(ByRef Project As clsProject, ByRef DCtg_BL As DeviceCatalogBLInterface, MKey As String, ByRef DeviceItem As ClsTPF.clsDeviceItem, ByVal EngTool As ClsTPF.eEngineeringTool, ByVal Merge As Boolean) As Byte
        Dim IGMC As New clsGetMasterConfig
        GetMasterConfig = IGMC.GetMasterConfig(Project, DCtg_BL, MKey, DeviceItem, EngTool, Merge)
        Project.HandPortsToCI(Project.GetMaster(MKey))
    End Function

    ''' <summary>
    ''' Runs the helper executable from the application folder on the command file in the user data
    ''' Temp folder and blocks until it exits. It returns the exit code, or 20 when the process
    ''' could not be started.
    ''' </summary>
    Private Function CallRCFEXE() As Integer
        Dim P As New Process
        Dim ExitCode As Integer

        P.StartInfo.FileName = Path.Combine(My.Application.Info.DirectoryPath, "IO-Link Device Tool - Reg.exe")
        ' The path is quoted because the file name contains spaces.
        P.StartInfo.Arguments = """" & PathUserData & "\Temp\" & "IO-Link Device Tool - RCF.xml" & """"
        P.StartInfo.UseShellExecute = True
        P.StartInfo.CreateNoWindow = True

        Try
            P.Start()
        Catch ex As Exception
            P.Close()
            MsgBox(msg("CallRCFEXECancel", "The Windows registry has not been updated. Please update manually from options menu."), MsgBoxStyle.Exclamation)
            Return 20
        End Try

        P.WaitForExit()
        ExitCode = P.ExitCode 'must be set before close because then exitcode goes lost
        P.Close()

        Return ExitCode
    End Function

    ''' <summary>
    ''' Writes the command file that the helper reads: a Tool element with GUID, PID path, EXE path
    ''' and the uninstall flag as True or False, followed by optional lists of PROFINET and PROFIBUS
    ''' ids. It returns False only when the file can't be opened for writing.
    ''' </summary>
    Private Function WriteRegistryCommandFile(ByVal GUID As String, ByVal PID As String, ByVal EXE As String, ByVal PN_Devices() As String, ByVal DP_Devices() As String, ByVal uninstall As Boolean) As Boolean
        Dim File As String
        Dim Encoding As UTF8Encoding
        Dim xmlWriter As XmlTextWriter
        Dim ret As Boolean
        Dim PN_Res As String
        Dim DP_Res As String

        File = PathUserData & "\Temp\" & "IO-Link Device Tool - RCF.xml"
        ' Removes a leftover file from an earlier run so the helper never reads stale content.
        If My.Computer.FileSystem.FileExists(File) Then My.Computer.FileSystem.DeleteFile(File)

        Encoding = New UTF8Encoding()
        Try
            xmlWriter = New XmlTextWriter(File, Encoding)
        Catch ex As Exception
            Return False
        End Try

        ret = True
        With xmlWriter
            .Formatting = Formatting.Indented
            .Indentation = 4
            .WriteStartDocument()
            .WriteStartElement("RegistryCommandFile")
            .WriteAttributeString("xmlns", "http://www.calvedex.com/RCF/2016/08")
            .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            .WriteAttributeString("xsi:schemaLocation", "http://www.calvedex.com/RCF/2016/08/TCI_REG_Commands.xsd")

            .WriteStartElement("DocumentInfo")
            .WriteAttributeString("Version", "1.0")
            .WriteAttributeString("Copyright", "Copyright 2018 by CALVEDEX GmbH")
            .WriteEndElement()

            .WriteStartElement("Tool")
            .WriteAttributeString("GUID", GUID)
            .WriteAttributeString("PID", PID)
            .WriteAttributeString("EXE", EXE)
            .WriteAttributeString("uninstall", uninstall.ToString)
            .WriteEndElement()

            ' A Nothing list leaves out its element; an empty array still writes an empty list
            ' element.
            If Not IsNothing(PN_Devices) Then
                .WriteStartElement("PN_Devices")
                For Each PN_Res In PN_Devices
                    .WriteStartElement("PN_Device")
                    .WriteAttributeString("id", PN_Res)
                    .WriteEndElement()
                Next
                .WriteEndElement()
            End If

            If Not IsNothing(DP_Devices) Then
                .WriteStartElement("DP_Devices")
                For Each DP_Res In DP_Devices
                    .WriteStartElement("DP_Device")
                    .WriteAttributeString("id", DP_Res)
                    .WriteEndElement()
                Next
                .WriteEndElement()
            End If

            .WriteEndElement()

            ' Closing flushes the writer and releases the file before CallRCFEXE starts the helper
            ' on it.
            .Close()
        End With
        xmlWriter = Nothing

        Return True
    End Function

#End Region

End Class
