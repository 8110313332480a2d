Imports System.IO
Imports System.Xml
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Keeps the tool's settings in one structure, saves them as an indented XML file beside the
''' executable, and does first-run installation and uninstall work. Init chooses the path. When no
''' settings file exists, it builds defaults from the running program, the catalog and the main
''' form, and writes them. Depending on tool and OEM, it then installs drivers and DLLs and
''' registers the tool and its supported device IDs under HKLM. Otherwise it just reads the file.
''' Write_Ini and Read_Ini must agree on every element and attribute name, and Uninstall reverses
''' the registry work using the stored values.
''' </summary>
Public Class ClsIni

    ''' <summary>
    ''' Values are stored in the INI as their integers (SE 0, DE 1, TS 2, DV 3), so reordering the
    ''' members changes what existing files mean; DV skips driver installation in Init and registry
    ''' cleanup in Uninstall.
    ''' </summary>
    Enum e_ToolID
        SE
        DE
        TS
        DV
    End Enum

    ''' <summary>
    ''' Holds everything the INI file contains; Write_Ini writes each field and Read_Ini reads each
    ''' back, except Language, which Read_Ini passes to Texts.SwitchApplicationLanguage instead of
    ''' assigning here.
    ''' </summary>
    Public Structure t_DTini
        Dim Version As String
        Dim Build As String
        Dim UpdateID As String
        Dim TPFsave As String
        ''' <summary>
        ''' OEM and ToolID are saved as integers and parsed back with Val, so a non-numeric
        ''' attribute becomes member 0.
        ''' </summary>
        Dim OEM As clsCustom.e_OEM
        Dim ToolID As e_ToolID
        Dim TCI_Invocation_Mode As Integer

        ''' <summary>
        ''' Most recent project first, with at most five entries when changed through AddLastOpen;
        ''' Nothing means the list is empty, and Write_Ini then leaves out the whole
        ''' ProjectsLastOpen element.
        ''' </summary>
        Dim ProjectsLastOpen() As String
        Dim Projects_TCI() As String
        Dim Projects_SA() As String

        Dim LastPathImportIODD As String
        Dim IgnoreRO As Boolean

        Dim PW_ObserverRole As String
        Dim PW_MaintenanceRole As String
        Dim PW_SpecialistRole As String
        Dim PW_Time As Long
        ''' <summary>
        ''' Overwritten with the current time each time Write_Ini runs, so after loading it holds
        ''' the time of the last save.
        ''' </summary>
        Dim ExitTime As Date
        Dim User As clsDevice.e_UserRole

        Dim Language As clsText.e_Language

        ''' <summary>
        ''' IniInit fills these from Custom.GUID and paths beside the executable; SetRegistry and
        ''' WriteDevicesRegistry use REG_Tool_GUID as a key name under the tools and device
        ''' branches.
        ''' </summary>
        Dim REG_Tool_GUID As String
        Dim REG_Tool_PID As String
        Dim REG_Tool_EXE As String

        ''' <summary>
        ''' Device IDs the catalog reports for DP, PN and IOL; SetRegistry writes only the DP and PN
        ''' lists to the registry.
        ''' </summary>
        Dim REG_DP_Devices() As String
        Dim REG_PN_Devices() As String
        Dim REG_IOL_Devices() As String

        ''' <summary>
        ''' Sizes for the normal window state; the _max values below hold the screen working area
        ''' and the splitter widths for the maximized state.
        ''' </summary>
        Dim SplitContainer1_Panel1_normal As Integer
        Dim SplitContainer2_Panel1_normal As Integer

        Dim MainWidth_normal As Integer
        Dim MainHeight_normal As Integer

        Dim SplitContainer1_Panel1_max As Integer
        Dim SplitContainer2_Panel1_max As Integer

        Dim MainWidth_max As Integer
        Dim MainHeight_max As Integer

        ''' <summary>
        ''' FormWindowState of the main form, stored as its integer.
        ''' </summary>
        Dim WindowState As Integer
    End Structure

    ''' <summary>
    ''' The single settings instance that every method here reads and writes.
    ''' </summary>
    Public DTini As t_DTini

    ''' <summary>
    ''' Returns False after a first run that created the INI, and True when an existing INI was
    ''' loaded; the TreeView goes to the catalog in both paths.
    ''' </summary>
    Public Function Init(ByVal Language As String, ByVal OEM As clsCustom.e_OEM, ByRef TreeViewKatalog As System.Windows.Forms.TreeView, ByVal IsInstallation As Boolean) As Boolean
        'Füllen des TPF-Verzeichnis
        If Not Dir(My.Application.Info.DirectoryPath & "\TPF", FileAttribute.Directory) = "" Then
        Else
            ' Dir returns an empty string when the folder is missing, so the TPF folder is created
            ' only then; this check runs on every start, not just the first.
            MkDir(My.Application.Info.DirectoryPath & "\TPF")
        End If

        ' At installation the old INI is deleted, so the code below always takes the first-run
        ' path and rebuilds the defaults; if the file is missing, Kill throws and the empty Catch
        ' ignores it.
        If IsInstallation Then
            'Delete existing INI file at installation if necessary
            Try
                Kill(My.Application.Info.DirectoryPath & "\IO-Link Device Tool INI.xml")

            Catch ex As Exception
            Finally
            End Try
        End If

        'Wenn kein INI-File da
        If Dir(My.Application.Info.DirectoryPath & "\IO-Link Device Tool INI.xml", FileAttribute.Normal) = "" Then
            ' First run: IniInit builds and writes the defaults, receiving the ToolID currently
            ' held by INI.DTini rather than one from the arguments.
            Init = False
            IniInit(Language, OEM, TreeViewKatalog, INI.DTini.ToolID)
            ' Except for the DV tool, the USB driver step runs for three OEM values; the other
            ' four listed values fall into an empty case and install nothing.
            If INI.DTini.ToolID <> ClsIni.e_ToolID.DV Then
                Select Case INI.DTini.OEM
                    Case clsCustom.e_OEM.ELNERO, clsCustom.e_OEM.Elnovex, clsCustom.e_OEM.Minomex
                        InstallFTDI()
                    Case clsCustom.e_OEM.DalbeRio, clsCustom.e_OEM.Microchip, clsCustom.e_OEM.Pelrebex, clsCustom.e_OEM.Pelvitia
                End Select
            End If

            ' DV and three OEM values skip the DLL copies and the HKLM registration. All others
            ' install both DLLs and then call SetRegistry, which needs the device lists IniInit
            ' has just filled.
            If INI.DTini.ToolID = ClsIni.e_ToolID.DV Or INI.DTini.OEM = clsCustom.e_OEM.DalbeRio Or INI.DTini.OEM = clsCustom.e_OEM.Pelrebex Or INI.DTini.OEM = clsCustom.e_OEM.Pelvitia Then
            Else
                InstallTMGnet()
                InstallFDT100()
                SetRegistry()
            End If

            'Erstellung aller erforderlichen Verzeichnisse und Dateien:
            If Not Dir(My.Application.Info.DirectoryPath & "\Projects", FileAttribute.Directory) = "" Then
            Else
                ' The Projects folder is created here, on the first-run path only.
                MkDir(My.Application.Info.DirectoryPath & "\Projects")
            End If

            ' clsPID.Write_Ini is called only on the first-run path, after the INI itself has been
            ' written.
            Dim oPID As New clsPID
            oPID.Write_Ini()
        Else
            ' Existing INI: fields are loaded into DTini, and for the DV tool the global TCI and
            ' DEBUG_TCI flags are forced off after loading.
            Read_Ini()
            If INI.DTini.ToolID = ClsIni.e_ToolID.DV Then
                TCI = False
                DEBUG_TCI = False
            End If
            ' The catalog is initialised here; on a first run IniInit does the same and also calls
            ' ActuateCatalog.
            Ctg.Init(TreeViewKatalog)
            Init = True
        End If
    End Function

    ''' <summary>
    ''' Resets DTini and fills every field with defaults taken from the executable, the catalog and
    ''' the current main form, then writes the INI at the end. The catalog must be initialised
    ''' before the device lists are enumerated.
    ''' </summary>
    Private Sub IniInit(ByVal Language As String, ByVal OEM As clsCustom.e_OEM, ByRef TreeViewKatalog As System.Windows.Forms.TreeView, ByVal ToolID As e_ToolID)
        Dim fi As System.IO.FileInfo
        Dim ListIndex As Integer
        Dim tmpDevID As String

        ' Assigning Nothing clears every field, so the arrays start as Nothing and stay that way
        ' if the catalog reports no IDs.
        DTini = Nothing
        With DTini
            ' Example: Major 1, Minor 4 and Build 7 give "1.4.7"; the revision part is dropped.
            .Version = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build
            fi = My.Computer.FileSystem.GetFileInfo(System.Windows.Forms.Application.ExecutablePath)
            ' The executable's last-write timestamp is implicitly converted to text, so its format
            ' follows the current culture.
            DTini.Build = fi.LastWriteTime
            DTini.UpdateID = ""
            DTini.TPFsave = "yes"
            DTini.OEM = OEM
            DTini.ToolID = ToolID
            DTini.TCI_Invocation_Mode = 0
            ' The default for LastPathImportIODD is the user's Documents folder.
            DTini.LastPathImportIODD = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            DTini.IgnoreRO = False

            DTini.PW_ObserverRole = ""
            DTini.PW_MaintenanceRole = "maintain"
            DTini.PW_SpecialistRole = "special"
            DTini.PW_Time = 0
            DTini.User = clsDevice.e_UserRole.ObserverRole
            DTini.ExitTime = Now

            ' Any language code other than de or en, compared in lower case, falls back to
            ' English.
            Select Case LCase(Language)
                Case "de"
                    Texts.SwitchApplicationLanguage(clsText.e_Language.de)
                Case "en"
                    Texts.SwitchApplicationLanguage(clsText.e_Language.en)
                Case Else
                    Texts.SwitchApplicationLanguage(clsText.e_Language.en)
            End Select

            ' Ctg.Init must run before Get_TCI_Supported_Dev is called below.
            Ctg.Init(TreeViewKatalog)
            Ctg.ActuateCatalog(TreeViewKatalog)

            .REG_Tool_GUID = Custom.GUID
            .REG_Tool_PID = My.Application.Info.DirectoryPath & "\IO-Link Device Tool PID.xml"
            .REG_Tool_EXE = My.Application.Info.DirectoryPath & "\IO-Link Device Tool.exe"

            'Es wird aus der CTG-Datei ermittelt, welche Devices derzeit tatsächlich von dieser Tool unterstützt werden
            'Alle von diesem Tool unterstützten DP-Devices einlesen
            Ctg.Get_TCI_Supported_Dev(True, "DP")
            ' Get_TCI_Supported_Dev works as a cursor. The call with True, whose result is
            ' ignored, comes before the loop, and calls with False yield IDs until one returns an
            ' empty string. Example: IDs A and B give REG_DP_Devices of length 2; no IDs leave the
            ' array as Nothing.
            ListIndex = 0
            Do
                tmpDevID = Ctg.Get_TCI_Supported_Dev(False, "DP")
                If tmpDevID = "" Then
                    Exit Do
                Else
                    'ReDim Preserve Device Liste DP
                    ReDim Preserve .REG_DP_Devices(ListIndex)
                    ' ReDim Preserve grows the array by one each pass, so ListIndex always equals
                    ' the number of IDs stored so far.
                    .REG_DP_Devices(ListIndex) = tmpDevID
                    'Zähler der Listeneinträge erhöhen
                    ListIndex = ListIndex + 1
                End If
            Loop

            'Alle von diesem Tool unterstützten PN-Devices einlesen
            Ctg.Get_TCI_Supported_Dev(True, "PN")
            ' Same enumeration for the PN device IDs, with ListIndex restarting at 0.
            ListIndex = 0
            Do
                tmpDevID = Ctg.Get_TCI_Supported_Dev(False, "PN")
                If tmpDevID = "" Then
                    Exit Do
                Else
                    'ReDim Preserve Device Liste PN
                    ReDim Preserve .REG_PN_Devices(ListIndex)
                    .REG_PN_Devices(ListIndex) = tmpDevID
                    'Zähler der Listeneinträge erhöhen
                    ListIndex = ListIndex + 1
                End If
            Loop

            'Alle von diesem Tool unterstützten IOL-Devices einlesen
            Ctg.Get_TCI_Supported_Dev(True, "IOL")
            ' Same enumeration for IOL IDs; this list is kept in the INI but SetRegistry does not
            ' write it to the registry.
            ListIndex = 0
            Do
                tmpDevID = Ctg.Get_TCI_Supported_Dev(False, "IOL")
                If tmpDevID = "" Then
                    Exit Do
                Else
                    'ReDim Preserve Device Liste IOL
                    ReDim Preserve .REG_IOL_Devices(ListIndex)
                    .REG_IOL_Devices(ListIndex) = tmpDevID
                    'Zähler der Listeneinträge erhöhen
                    ListIndex = ListIndex + 1
                End If
            Loop

            'Pre-configuration of window sizes:
            .SplitContainer1_Panel1_normal = frmMain.SplitContainer1.Panel1.Width
            .SplitContainer2_Panel1_normal = frmMain.SplitContainer2.Panel1.Width

            ' The current size of frmMain becomes the normal-state size; the maximized size is
            ' taken from the working area of the screen showing the form.
            .MainWidth_normal = frmMain.Width
            .MainHeight_normal = frmMain.Height

            ' Assigning Nothing to an Integer stores 0, so the maximized splitter widths start at
            ' 0.
            .SplitContainer1_Panel1_max = Nothing
            .SplitContainer2_Panel1_max = Nothing

            .MainWidth_max = Screen.FromControl(frmMain).WorkingArea.Width
            .MainHeight_max = Screen.FromControl(frmMain).WorkingArea.Height

            .WindowState = CInt(frmMain.WindowState)

            ' Saving inside IniInit makes sure the file exists when Init continues, so the next
            ' start takes the read path.
            Write_Ini()
        End With
    End Sub

    ''' <summary>
    ''' Reads the INI before deleting it, so DTini holds the stored GUID that ResetRegistry needs.
    ''' The INI.DTini check applies the same exclusions Init uses during installation.
    ''' </summary>
    Public Sub Uninstall()
        Dim AppP As String

        AppP = My.Application.Info.DirectoryPath & "\IO-Link Device Tool INI.xml"
        Read_Ini()
        Try
            ' If the file is missing, Kill throws; the error is ignored so the registry cleanup
            ' still runs.
            Kill(AppP)
        Catch ex As Exception
        Finally
        End Try

        If INI.DTini.ToolID <> ClsIni.e_ToolID.DV Then
            If Not (INI.DTini.OEM = clsCustom.e_OEM.DalbeRio Or INI.DTini.OEM = clsCustom.e_OEM.Pelrebex Or INI.DTini.OEM = clsCustom.e_OEM.Pelvitia) Then
                ResetRegistry()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the whole INI from DTini in a fixed layout. The root Device_Tool_Ini holds
    ''' PROGRAM_INFO, the three project lists and UserInfo, plus Registry, which contains TOOLS, the
    ''' three device lists and WindowSettings. These names must match the Select Case labels in
    ''' Read_Ini.
    ''' </summary>
    Public Sub Write_Ini()
        Dim AppP As String
        Dim i As Integer
        Dim myUnicodeEncoding As New UnicodeEncoding()

        AppP = My.Application.Info.DirectoryPath & "\IO-Link Device Tool INI.xml"

        Dim w As XmlTextWriter

        Try
            ' XmlTextWriter with UnicodeEncoding writes UTF-16 and replaces any existing file; if
            ' the file cannot be created, the message is shown and End terminates the whole
            ' application.
            w = New XmlTextWriter(AppP, myUnicodeEncoding)

        Catch ex As System.Exception
            MsgBox("Error Write Ini: Not enough rights. You have to be Main User or Administrator", MsgBoxStyle.Critical)
            End
        End Try

        With w
            .Formatting = Formatting.Indented
            .Indentation = 4

            'XML-Deklaration schreiben
            .WriteStartDocument()

            '<Device_Tool_Ini>
            .WriteStartElement("Device_Tool_Ini")

            '<PROGRAM_INFO>
            .WriteStartElement("PROGRAM_INFO")
            .WriteAttributeString("VERSION", DTini.Version)
            .WriteAttributeString("Build", DTini.Build)
            .WriteAttributeString("UpdateID", DTini.UpdateID)
            .WriteAttributeString("TPFsave", DTini.TPFsave)
            ' Enums are stored as integers and Booleans, via CStr, as "True" or "False"; Read_Ini
            ' parses them back with Val and xLib.StrToBool.
            .WriteAttributeString("OEM", CStr(CInt(DTini.OEM)))
            .WriteAttributeString("ToolID", CStr(CInt(DTini.ToolID)))
            .WriteAttributeString("TCI_Invocation_Mode", CStr(DTini.TCI_Invocation_Mode))
            .WriteAttributeString("IgnoreRO", CStr(DTini.IgnoreRO))
            .WriteEndElement()

            '<ProjectLastOpen>
            If IsNothing(DTini.ProjectsLastOpen) Then
            Else
                ' Unlike the other lists, ProjectsLastOpen is written only when it holds entries;
                ' the Projects_TCI and Projects_SA wrappers below are always written, even when
                ' empty.
                .WriteStartElement("ProjectsLastOpen")

                For i = 0 To DTini.ProjectsLastOpen.Length - 1
                    .WriteStartElement("ProjectLastOpen")
                    .WriteAttributeString("Path", DTini.ProjectsLastOpen(i))
                    .WriteEndElement()
                Next

                .WriteEndElement()
            End If

            '<Projects_TCI>
            .WriteStartElement("Projects_TCI")

            If IsNothing(DTini.Projects_TCI) Then
            Else
                For i = 0 To DTini.Projects_TCI.Length - 1
                    .WriteStartElement("Project_TCI")
                    .WriteAttributeString("Path", DTini.Projects_TCI(i))
                    .WriteEndElement()
                Next
            End If
            .WriteEndElement()

            '<Projects_SA>
            .WriteStartElement("Projects_SA")

            If IsNothing(DTini.Projects_SA) Then
            Else
                For i = 0 To DTini.Projects_SA.Length - 1
                    .WriteStartElement("Project_SA")
                    .WriteAttributeString("Path", DTini.Projects_SA(i))
                    .WriteEndElement()
                Next
            End If

            .WriteEndElement()

            '<UserInfo>
            .WriteStartElement("UserInfo")

            '<ObserverRole>
            .WriteStartElement("ObserverRole")
            .WriteAttributeString("Password", DTini.PW_ObserverRole)
            .WriteEndElement()

            '<MaintenanceRole>
            .WriteStartElement("MaintenanceRole")
            .WriteAttributeString("Password", DTini.PW_MaintenanceRole)
            .WriteEndElement()

            '<SpecialistRole>
            .WriteStartElement("SpecialistRole")
            .WriteAttributeString("Password", DTini.PW_SpecialistRole)
            .WriteEndElement()

            '<Time>
            .WriteStartElement("Time")
            ' These values are written as element text rather than attributes, and Read_Ini reads
            ' them by stepping onto the text node.
            .WriteValue(DTini.PW_Time)
            .WriteEndElement()

            '<ExitTime>
            .WriteStartElement("ExitTime")
            ' ExitTime is stamped with the current time here, so every save records when it
            ' happened.
            DTini.ExitTime = Now()
            .WriteValue(DTini.ExitTime)
            .WriteEndElement()

            '<User>
            .WriteStartElement("User")
            .WriteValue(CInt(DTini.User))
            .WriteEndElement()

            '<Language>
            .WriteStartElement("Language")
            .WriteValue(CInt(DTini.Language))
            .WriteEndElement()

            '</UserInfo>
            .WriteEndElement()

            '<Registry>
            .WriteStartElement("Registry")

            '<TOOLS>
            .WriteStartElement("TOOLS")

            .WriteAttributeString("GUID", DTini.REG_Tool_GUID)
            .WriteAttributeString("PID", DTini.REG_Tool_PID)
            .WriteAttributeString("EXE", DTini.REG_Tool_EXE)
            .WriteEndElement()

            '<DP_Devices>
            .WriteStartElement("DP_Devices")

            If IsNothing(DTini.REG_DP_Devices) Then
            Else
                For i = 0 To DTini.REG_DP_Devices.Length - 1
                    .WriteStartElement("DP_Device")
                    .WriteAttributeString("DeviceID", DTini.REG_DP_Devices(i))
                    .WriteEndElement()
                Next
            End If

            .WriteEndElement()

            '<PN_Devices>
            .WriteStartElement("PN_Devices")

            If IsNothing(DTini.REG_PN_Devices) Then
            Else
                For i = 0 To DTini.REG_PN_Devices.Length - 1
                    .WriteStartElement("PN_Device")
                    .WriteAttributeString("DeviceID", DTini.REG_PN_Devices(i))
                    .WriteEndElement()
                Next
            End If
            .WriteEndElement()


            '<IOL_Devices>
            .WriteStartElement("IOL_Devices")

            If IsNothing(DTini.REG_IOL_Devices) Then
            Else
                For i = 0 To DTini.REG_IOL_Devices.Length - 1
                    .WriteStartElement("IOL_Device")
                    .WriteAttributeString("DeviceID", DTini.REG_IOL_Devices(i))
                    .WriteEndElement()
                Next
            End If
            .WriteEndElement()

            '<WindowSettings>
            .WriteStartElement("WindowSettings")
            .WriteAttributeString("SplitContainer1_Panel1_normal", CStr(DTini.SplitContainer1_Panel1_normal))
            .WriteAttributeString("SplitContainer2_Panel1_normal", CStr(DTini.SplitContainer2_Panel1_normal))

            .WriteAttributeString("MainWidth_normal", CStr(DTini.MainWidth_normal))
            .WriteAttributeString("MainHeight_normal", CStr(DTini.MainHeight_normal))

            .WriteAttributeString("SplitContainer1_Panel1_max", CStr(DTini.SplitContainer1_Panel1_max))
            .WriteAttributeString("SplitContainer2_Panel1_max", CStr(DTini.SplitContainer2_Panel1_max))

            .WriteAttributeString("MainWidth_max", CStr(DTini.MainWidth_max))
            .WriteAttributeString("MainHeight_max", CStr(DTini.MainHeight_max))

            .WriteAttributeString("WindowState", CStr(DTini.WindowState))

            ' LastPathImportIODD is written among the window attributes, and Read_Ini reads it
            ' from WindowSettings.
            .WriteAttributeString("LastPathImportIODD", DTini.LastPathImportIODD)

            .WriteEndElement()

            .WriteEndElement()

            '</Device_Tool_Ini>
            .WriteEndElement()

            'Den XmlTextWriter schließen
            .Close()
        End With
        w = Nothing
    End Sub

    ''' <summary>
    ''' Streams through the INI and assigns DTini fields by element name. Returns True only when no
    ''' file exists; otherwise the result stays at its default False. List entries are appended with
    ''' AddIndex to whatever the arrays already hold, because the lists are not cleared first.
    ''' </summary>
    Public Function Read_Ini() As Boolean
        Dim sElementNode As String

        Dim AppP As String
        AppP = My.Application.Info.DirectoryPath & "\IO-Link Device Tool INI.xml"

        If Dir(AppP, FileAttribute.Normal) = "" Then
            Read_Ini = True
        Else
            ' With XmlResolver set to Nothing, the reader does not resolve external resources
            ' named in the document.
            Dim r As XmlReader = New XmlTextReader(AppP) With {.XmlResolver = Nothing}

            ' The Try has no Catch, so a conversion error propagates to the caller after Finally
            ' closes the reader.
            Try
            With r
                While r.Read
                    Select Case r.NodeType
                        ' Container elements such as ProjectsLastOpen, UserInfo and Registry match
                        ' no case below and are passed over; only their children are handled.
                        Case XmlNodeType.Element
                            sElementNode = r.Name

                            Select Case sElementNode
                                Case "PROGRAM_INFO"
                                    ' Every attribute of PROGRAM_INFO is visited; an unknown name
                                    ' shows an error and stops there when a debugger is attached.
                                    If .AttributeCount > 0 Then
                                        While .MoveToNextAttribute

                                            Select Case .Name
                                                Case "VERSION"
                                                    DTini.Version = .Value

                                                Case "Build"
                                                    DTini.Build = .Value

                                                Case "UpdateID"
                                                    DTini.UpdateID = .Value

                                                Case "TPFsave"
                                                    DTini.TPFsave = .Value

                                                Case "OEM"
                                                    DTini.OEM = CType(CInt(Val(.Value)), clsCustom.e_OEM)

                                                Case "ToolID"
                                                    DTini.ToolID = CType(CInt(Val(.Value)), ClsIni.e_ToolID)

                                                Case "TCI_Invocation_Mode"
                                                    DTini.TCI_Invocation_Mode = CInt(Val(.Value))

                                                Case "IgnoreRO"
                                                    DTini.IgnoreRO = xLib.StrToBool(.Value, False)

                                                Case Else
                                                    MsgBox("Error Read_Ini - Attribute: " & .Name, MsgBoxStyle.Critical)
                                                    If System.Diagnostics.Debugger.IsAttached Then Stop
                                            End Select

                                        End While
                                    End If
                                Case "ProjectLastOpen"
                                    ' Only the first attribute is read, so these list elements are
                                    ' expected to carry just Path, or DeviceID for the device
                                    ' lists.
                                    .MoveToNextAttribute()
                                    AddIndex(DTini.ProjectsLastOpen, .Value)

                                Case "Project_TCI"
                                    .MoveToNextAttribute()
                                    AddIndex(DTini.Projects_TCI, .Value)

                                Case "Project_SA"
                                    .MoveToNextAttribute()
                                    AddIndex(DTini.Projects_SA, .Value)

                                Case "ObserverRole"
                                    .MoveToNextAttribute()
                                    DTini.PW_ObserverRole = .Value

                                Case "MaintenanceRole"
                                    .MoveToNextAttribute()
                                    DTini.PW_MaintenanceRole = .Value

                                Case "SpecialistRole"
                                    .MoveToNextAttribute()
                                    DTini.PW_SpecialistRole = .Value

                                Case "Time"
                                    ' Read moves from the element onto its text node before Value
                                    ' is taken; CLng and CInt throw if that text is not numeric.
                                    Call .Read()
                                    DTini.PW_Time = CLng(.Value)

                                Case "ExitTime"
                                    Call .Read()
                                    DTini.ExitTime = GetDateAndTimeFromString(.Value)

                                Case "User"
                                    Call .Read()
                                    DTini.User = CType(CInt(.Value), clsDevice.e_UserRole)

                                Case "Language"
                                    Call .Read()
                                    ' The stored language is applied at once through Texts rather
                                    ' than assigned to DTini.Language.
                                    Texts.SwitchApplicationLanguage(CType(CInt(Val(.Value)), clsText.e_Language))

                                Case "TOOLS"
                                    If .AttributeCount > 0 Then
                                        While .MoveToNextAttribute
                                            Select Case .Name
                                                Case "GUID"
                                                    DTini.REG_Tool_GUID = .Value

                                                Case "PID"
                                                    DTini.REG_Tool_PID = .Value

                                                Case "EXE"
                                                    DTini.REG_Tool_EXE = .Value

                                                Case Else
                                                    MsgBox("Error Read_Ini - Attribute: " & .Name, MsgBoxStyle.Critical)
                                                    If System.Diagnostics.Debugger.IsAttached Then Stop
                                            End Select
                                        End While
                                    End If

                                Case "DP_Device"
                                    .MoveToNextAttribute()
                                    AddIndex(DTini.REG_DP_Devices, .Value)

                                Case "PN_Device"
                                    .MoveToNextAttribute()
                                    AddIndex(DTini.REG_PN_Devices, .Value)

                                Case "IOL_Device"
                                    .MoveToNextAttribute()
                                    AddIndex(DTini.REG_IOL_Devices, .Value)

                                Case "WindowSettings"
                                    If .AttributeCount > 0 Then
                                        While .MoveToNextAttribute
                                            Select Case .Name
                                                Case "SplitContainer1_Panel1_normal"
                                                    ' The WindowSettings sizes use CInt, which throws on
                                                    ' non-numeric text, except MainWidth_max, which uses
                                                    ' Val and yields 0 instead.
                                                    DTini.SplitContainer1_Panel1_normal = CInt(.Value)

                                                Case "SplitContainer2_Panel1_normal"
                                                    DTini.SplitContainer2_Panel1_normal = CInt(.Value)

                                                Case "MainWidth_normal"
                                                    DTini.MainWidth_normal = CInt(.Value)

                                                Case "MainHeight_normal"
                                                    DTini.MainHeight_normal = CInt(.Value)

                                                Case "SplitContainer1_Panel1_max"
                                                    DTini.SplitContainer1_Panel1_max = CInt(.Value)

                                                Case "SplitContainer2_Panel1_max"
                                                    DTini.SplitContainer2_Panel1_max = CInt(.Value)

                                                Case "MainWidth_max"
                                                    DTini.MainWidth_max = CInt(Val(.Value))

                                                Case "MainHeight_max"
                                                    DTini.MainHeight_max = CInt(.Value)

                                                Case "WindowState"
                                                    DTini.WindowState = CInt(.Value)

                                                Case "LastPathImportIODD"
                                                    DTini.LastPathImportIODD = .Value
                                                Case Else
                                                    MsgBox("Error Read_Ini - Attribute: " & .Name, MsgBoxStyle.Critical)
                                                    If System.Diagnostics.Debugger.IsAttached Then Stop
                                            End Select
                                        End While
                                    End If
                            End Select
                    End Select
                End While

            End With
            Finally
                r.Close()
            End Try
            r = Nothing
        End If
    End Function

    ''' <summary>
    ''' Appends Wert to A and returns its index; A is ByRef so the grown array reaches the caller.
    ''' Example: Nothing becomes a one-element array and returns 0; a two-element array grows to
    ''' three and the value goes to index 2.
    ''' </summary>
    Private Function AddIndex(ByRef A() As String, ByVal Wert As String) As Integer
        If IsNothing(A) Then
            ReDim Preserve A(0)

            AddIndex = 0
        Else
            AddIndex = A.Length

            ReDim Preserve A(AddIndex)
        End If

        A(AddIndex) = Wert
    End Function

    ''' <summary>
    ''' Builds the key chain under HKLM\Software one level at a time, opening each parent with write
    ''' access to create a missing child. It then records the PID file and executable path under
    ''' Tools\&lt;REG_Tool_GUID&gt; and adds the DP and PN device keys. Needs write access to HKLM;
    ''' OpenSubKey returns Nothing for a missing key.
    ''' </summary>
    Private Sub SetRegistry()
        Dim REG_ACT As RegistryKey
        Dim REG_GUID As RegistryKey

        'Test, ob "Software\PROFIBUS International" existiert
        REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International", True)
        ' When the key is missing, REG_ACT is reassigned to the parent, so the Close below closes
        ' the parent instead.
        If IsNothing(REG_ACT) Then
            REG_ACT = Registry.LocalMachine.OpenSubKey("Software", True)
            REG_ACT.CreateSubKey("PROFIBUS International").Close()
        End If
        REG_ACT.Close()

        'Test, ob "Software\PROFIBUS International\TCI" existiert
        REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI", True)
        If IsNothing(REG_ACT) Then
            REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International", True)
            REG_ACT.CreateSubKey("TCI").Close()
        End If
        REG_ACT.Close()

        'Test, ob "Software\PROFIBUS International\TCI\Tools" existiert
        REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\Tools", True)
        If IsNothing(REG_ACT) Then
            REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI", True)
            REG_ACT.CreateSubKey("Tools").Close()
        End If
        REG_ACT.Close()

        'Test, ob "Software\PROFIBUS International\TCI\Tools\GUID" existiert
        REG_GUID = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\Tools\" & DTini.REG_Tool_GUID, True)
        If IsNothing(REG_GUID) Then
            REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\Tools", True)
            REG_ACT.CreateSubKey(DTini.REG_Tool_GUID).Close()
            REG_ACT.Close()

            ' The new GUID key is reopened with write access because the key returned by
            ' CreateSubKey was closed at once.
            REG_GUID = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\Tools\" & DTini.REG_Tool_GUID, True)
        End If
        REG_GUID.SetValue("PID-File", DTini.REG_Tool_PID)
        REG_GUID.SetValue("AppPath", DTini.REG_Tool_EXE)
        REG_GUID.Close()


        'Setzen der DEVICE-Einträge:
        WriteDevicesRegistry("DP-Devices", DTini.REG_DP_Devices)
        WriteDevicesRegistry("PN-Devices", DTini.REG_PN_Devices)
    End Sub

    ''' <summary>
    ''' Makes sure TCI\&lt;DevType&gt;\&lt;ID&gt;\&lt;REG_Tool_GUID&gt; exists for each ID in
    ''' DevList. Example: DevType DP-Devices with IDs X and Y gives DP-Devices\X\&lt;GUID&gt; and
    ''' DP-Devices\Y\&lt;GUID&gt;. Existing keys are left as they are, and a Nothing list only
    ''' creates the DevType key.
    ''' </summary>
    Private Sub WriteDevicesRegistry(ByVal DevType As String, ByRef DevList() As String)
        Dim REG_ACT As RegistryKey
        Dim k As Integer

        'Test, ob "Software\PROFIBUS International\TCI\Type" existiert
        REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\" & DevType, True)
        If IsNothing(REG_ACT) Then
            REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI", True)
            REG_ACT.CreateSubKey(DevType).Close()
        End If
        REG_ACT.Close()

        'Test, ob "Software\PROFIBUS International\TCI\GSD\ID_" für jede ID existiert
        If IsNothing(DevList) Then
        Else
            For k = 0 To DevList.Length - 1
                REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\" & DevType & "\" & DevList(k), True)
                If IsNothing(REG_ACT) Then
                    REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\" & DevType, True)

                    REG_ACT.CreateSubKey(DevList(k)).Close()
                End If

                REG_ACT.Close()

                'Test, ob "Software\PROFIBUS International\TCI\GSD\ID_\GUID" für jede ID existiert
                REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\" & DevType & "\" & DevList(k) & "\" & DTini.REG_Tool_GUID, True)
                If IsNothing(REG_ACT) Then
                    REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\" & DevType & "\" & DevList(k), True)

                    REG_ACT.CreateSubKey(DTini.REG_Tool_GUID).Close()
                End If

                REG_ACT.Close()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Walks down level by level and does nothing once a level is missing. The presence check uses
    ''' DTini.REG_Tool_GUID, while the deletion uses Custom.GUID; IniInit sets the former from the
    ''' latter. Device cleanup runs only when the tool key was found.
    ''' </summary>
    Private Sub ResetRegistry()
        Dim REG_ACT As RegistryKey
        Dim REG_GUID As RegistryKey

        'Test, ob "Software\PROFIBUS International" existiert
        REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International", True)
        If IsNothing(REG_ACT) Then
        Else
            REG_ACT.Close()

            'Test, ob "Software\PROFIBUS International\TCI" existiert
            REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI", True)
            If IsNothing(REG_ACT) Then
            Else
                REG_ACT.Close()

                'Test, ob "Software\PROFIBUS International\TCI\Tools" existiert
                REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\Tools", True)
                If IsNothing(REG_ACT) Then
                Else
                    REG_ACT.Close()

                    'Test, ob "Software\PROFIBUS International\TCI\Tools\GUID" existiert
                    REG_GUID = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\Tools\" & DTini.REG_Tool_GUID, True)
                    If IsNothing(REG_GUID) Then
                    Else
                        'Löschen, TCI-Tools-GUID-Eintrag vom Registry Editor:
                        REG_GUID.Close()
                        REG_ACT = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\Tools", True)
                        ' The tool key is removed before the device entries are cleaned up.
                        REG_ACT.DeleteSubKey(Custom.GUID)
                        REG_ACT.Close()

                        DeleteDevicesRegistry("DP-Devices")
                        DeleteDevicesRegistry("PN-Devices")
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes this tool's GUID subkey from every device ID under TCI\&lt;DevType&gt;, and deletes
    ''' the ID key too when that GUID was its only subkey. Example: an ID with subkeys {G} loses G
    ''' and is itself deleted, while {G, H} loses only G. Exits at once if the DevType key is
    ''' missing.
    ''' </summary>
    Private Sub DeleteDevicesRegistry(ByVal DevType As String)
        Dim REG_DP As RegistryKey
        Dim REG_GSD As RegistryKey
        Dim GSD_list() As String
        Dim ID_list() As String
        Dim i As Integer
        Dim k As Integer
        Dim Delete As Boolean

        'Test, ob "Software\PROFIBUS International\TCI\DevType" existiert
        REG_DP = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\" & DevType, True)
        If IsNothing(REG_DP) Then
            Exit Sub
        End If

        'Test, welche GSDs angelegt wurden
        GSD_list = REG_DP.GetSubKeyNames

        'Test, welche ID angelegt wurden
        If IsNothing(GSD_list) Then
        Else
            For i = 0 To GSD_list.Length - 1
                Delete = False

                'Test, ob "Software\PROFIBUS International\TCI\DevType\ID_" existiert
                REG_GSD = Registry.LocalMachine.OpenSubKey("Software\PROFIBUS International\TCI\" & DevType & "\" & GSD_list(i), True)

                ' ID_list is taken before any deletion, so Length 1 means the GUID was the only
                ' subkey.
                ID_list = REG_GSD.GetSubKeyNames
                If IsNothing(ID_list) Then
                    Delete = True
                Else
                    For k = 0 To ID_list.Length - 1
                        If ID_list(k) = Custom.GUID Then
                            REG_GSD.DeleteSubKey(ID_list(k))

                            If ID_list.Length = 1 Then
                                Delete = True
                            End If
                        End If
                    Next
                End If

                ' The ID key is closed before its parent deletes it.
                REG_GSD.Close()

                'Löschung des GSD-Eintrags (ID_), da kein aktiver Eintrag für ein GUID mehr vorhanden
                If Delete Then REG_DP.DeleteSubKey(GSD_list(i))
            Next
        End If

        REG_DP.Close()
    End Sub

    ''' <summary>
    ''' Keeps the list most-recent-first. An existing path moves to the front, and a new path is
    ''' inserted at the front, growing the list up to five entries before the last one is dropped.
    ''' Example: [A,B,C] plus B gives [B,A,C]; [A,B,C,D,E] plus X gives [X,A,B,C,D].
    ''' </summary>
    Public Sub AddLastOpen(ByVal NewPath As String)
        Dim i, k As Integer

        If IsNothing(DTini.ProjectsLastOpen) Then
            ReDim DTini.ProjectsLastOpen(0)
            DTini.ProjectsLastOpen(0) = NewPath
        Else
            For i = 0 To DTini.ProjectsLastOpen.Length - 1
                If DTini.ProjectsLastOpen(i) = NewPath Then
                    ' If the match is already first, nothing moves; otherwise the entries before
                    ' it shift one slot back, overwriting the match, and the path goes to index 0.
                    If i > 0 Then
                        For k = i To 1 Step -1
                            DTini.ProjectsLastOpen(k) = DTini.ProjectsLastOpen(k - 1)
                        Next

                        DTini.ProjectsLastOpen(0) = NewPath
                    End If

                    Exit Sub
                End If
            Next

            ' Below five entries the array grows by one; at five or more it keeps its length, and
            ' the shift pushes the last entry out.
            If DTini.ProjectsLastOpen.Length < 5 Then
                ReDim Preserve DTini.ProjectsLastOpen(DTini.ProjectsLastOpen.Length)
            End If

            For k = DTini.ProjectsLastOpen.Length - 1 To 1 Step -1
                DTini.ProjectsLastOpen(k) = DTini.ProjectsLastOpen(k - 1)
            Next

            DTini.ProjectsLastOpen(0) = NewPath
        End If
    End Sub

    ''' <summary>
    ''' Removes the entry at Index by shifting later entries forward and shrinking the array by one;
    ''' removing the last remaining entry sets the list to Nothing. Example: [A,B,C] with Index 0
    ''' gives [B,C]. An Index at or past the length is ignored.
    ''' </summary>
    Public Sub DeleteLastOpen(ByVal Index As Integer)
        Dim i As Integer

        If IsNothing(DTini.ProjectsLastOpen) Then
        Else
            If Index < DTini.ProjectsLastOpen.Length Then
                For i = Index To DTini.ProjectsLastOpen.Length - 2
                    DTini.ProjectsLastOpen(i) = DTini.ProjectsLastOpen(i + 1)
                Next

                If DTini.ProjectsLastOpen.Length > 1 Then
                    ' The upper bound Length - 2 keeps Length - 1 elements, dropping the tail copy
                    ' left by the shift.
                    ReDim Preserve DTini.ProjectsLastOpen(DTini.ProjectsLastOpen.Length - 2)
                Else
                    DTini.ProjectsLastOpen = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans the subfolders of %windir%\system32\DRVSTORE. If a port-driver folder's inf already
    ''' has the marker version string, nothing else happens. Otherwise each bus or port driver
    ''' folder whose inf mentions the master device string is uninstalled with dpinst /d /u and then
    ''' deleted. Finally, dpinst from Driver\USB is started to install the bundled package.
    ''' </summary>
    Private Sub InstallFTDI()
        Dim fold As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim fileC As String
        Dim pos As Integer
        Dim Folder As String

        Dim TMGgerät As Boolean = False

        Folder = Environment.ExpandEnvironmentVariables("%windir%\system32\DRVSTORE")

        If My.Computer.FileSystem.DirectoryExists(Folder) = False Then
            My.Computer.FileSystem.CreateDirectory(Folder)
        End If

        fold = My.Computer.FileSystem.GetDirectories(Folder)
        For Each Folder In fold
            ' InStr equal to 1 means the name returned by GetFile begins with the prefix; read
            ' errors for one folder are ignored and the scan continues.
            If InStr(UCase(GetFile(Folder)), "FTDIPORT", CompareMethod.Binary) = 1 Then
                Try
                    fileC = My.Computer.FileSystem.ReadAllText(Folder & "\ftdiport.inf")
                    pos = InStr(fileC, "ELNEROVersion=""1""", CompareMethod.Binary)
                    If pos > 0 Then
                        TMGgerät = True
                    End If
                Catch ex As Exception
                End Try
            End If
        Next Folder

        If Not TMGgerät Then
            For Each Folder In fold
                If InStr(UCase(GetFile(Folder)), "FTDIBUS", CompareMethod.Binary) = 1 Then
                    Try
                        fileC = My.Computer.FileSystem.ReadAllText(Folder & "\ftdibus.inf")
                        pos = InStr(fileC, "USB IO-Link Master", CompareMethod.Binary)
                        If pos > 0 Then
                            ' The disconnect message appears only before the first match, since
                            ' the flag is set right after it.
                            If Not TMGgerät Then MsgBox(msg("PleaseDisconnect"), MsgBoxStyle.Exclamation)
                            TMGgerät = True
                            ' Shell waits for dpinst to finish, because its last argument is True,
                            ' before the folder is deleted.
                            Shell(Application.StartupPath & "\Driver\USB\dpinst.exe" & " /d /u " & Chr(34) & Folder & "\ftdibus.inf" & Chr(34), AppWinStyle.MinimizedFocus, True)
                            My.Computer.FileSystem.DeleteDirectory(Folder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        End If
                    Catch ex As Exception
                    End Try
                End If
                If InStr(UCase(GetFile(Folder)), "FTDIPORT", CompareMethod.Binary) = 1 Then
                    Try
                        fileC = My.Computer.FileSystem.ReadAllText(Folder & "\ftdiport.inf")
                        pos = InStr(fileC, "USB IO-Link Master", CompareMethod.Binary)
                        If pos > 0 Then
                            If Not TMGgerät Then MsgBox(msg("PleaseDisconnect"), MsgBoxStyle.Exclamation)
                            TMGgerät = True
                            Shell(Application.StartupPath & "\Driver\USB\dpinst.exe" & " /d /u " & Chr(34) & Folder & "\ftdiport.inf" & Chr(34), AppWinStyle.MinimizedFocus, True)
                            My.Computer.FileSystem.DeleteDirectory(Folder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next Folder

            ' Started without waiting, so Init carries on while the installer runs.
            Shell(Application.StartupPath & "\Driver\USB\dpinst.exe", AppWinStyle.MinimizedFocus, False)
        End If
    End Sub

    ''' <summary>
    ''' Copies the DLL from the DRIVER folder into the system folder only when it is absent, so an
    ''' existing copy is not replaced. Then it ensures the Devices key chain exists, which
    ''' FNL_Create and FNL_Destroy need.
    ''' </summary>
    Public Sub InstallTMGnet()
        Dim RegKey As RegistryKey
        Dim Folder As Object

        Folder = Environment.GetFolderPath(Environment.SpecialFolder.System)
        If Folder = "" Then Folder = Environment.ExpandEnvironmentVariables("%windir%\system32")

        If Dir(CType(Folder & "\TMGnet.dll", String), FileAttribute.Normal) = "" Then
            My.Computer.FileSystem.CopyFile(Application.StartupPath & "\DRIVER" & "\TMGnet.dll", CType(Folder & "\TMGnet.dll", String))
        End If

        RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series", True)
        If IsNothing(RegKey) Then
            RegKey = Registry.LocalMachine.OpenSubKey("Software", True)
            RegKey.CreateSubKey("ELNERO Net Series").Close()
        End If
        RegKey.Close()

        RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series\Devices", True)
        If IsNothing(RegKey) Then
            RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series", True)
            RegKey.CreateSubKey("Devices").Close()
        End If
        RegKey.Close()
    End Sub

    ''' <summary>
    ''' Registers a network device under the Devices key, with a name built from the IP, bus address
    ''' and baud rate. If a key already has that name, its values are rewritten; otherwise the
    ''' lowest free DeviceN slot is used. Returns False only when the Devices key is missing.
    ''' </summary>
    Public Function FNL_Create(ByVal IP As String, ByVal BusAddress As Integer, ByVal Baudrate As ClsDPFNL.e_FNL_Baudrate) As Boolean
        Dim k As Integer
        Dim RegKey As RegistryKey
        Dim DevName As String
        Dim DevList() As String

        ' Example: IP text A, bus address 3 and a baud rate whose enum value is 2 give
        ' "IOLDTA_3_2".
        DevName = "IOLDT" & IP & "_" & CStr(BusAddress) & "_" & CStr(CInt(Baudrate))

        RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series\Devices", False)
        If IsNothing(RegKey) Then
            Return False
        End If
        DevList = RegKey.GetSubKeyNames
        RegKey.Close()

        For k = 0 To DevList.Length - 1
            RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series\Devices\" & DevList(k), True)
            ' The first existing key whose stored name equals DevName is updated in place and
            ' reused, so no duplicate is created.
            If RegKey.GetValue("ELNERODeviceName") = DevName Then
                RegKey.SetValue("BoardInstalled", 3)
                RegKey.SetValue("HostAddress", IP)
                RegKey.SetValue("SendTimeout_ms", 20000)
                RegKey.SetValue("ELNERODeviceName", DevName)
                RegKey.SetValue("ELNERODeviceType", 5)
                RegKey.Close()

                Return True
            End If
            RegKey.Close()
        Next

        'now search for next number
        k = 0
        ' Finds the lowest N for which no key named DeviceN exists, ignoring case. Example:
        ' Device0 and Device2 give N 1. Device0 and Device1 give N 2, because a completed For loop
        ' leaves k at DevList.Length. No keys give N 0.
        For k = 0 To DevList.Length - 1
            If Not Array.Exists(DevList, Function(s) UCase(s) = "DEVICE" & CStr(k)) Then
                Exit For
            End If
        Next k

        ' The DeviceN key is opened with write access and created from the Devices key if absent.
        RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series\Devices\Device" & CStr(k), True)
        If IsNothing(RegKey) Then
            RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series\Devices", True)
            RegKey.CreateSubKey("Device" & CStr(k)).Close()
            RegKey.Close()

            RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series\Devices\Device" & CStr(k), True)
        End If

        ' These are the same values the update path writes: BoardInstalled 3, a 20000 ms send
        ' timeout and device type 5.
        RegKey.SetValue("BoardInstalled", 3)
        RegKey.SetValue("HostAddress", IP)
        RegKey.SetValue("SendTimeout_ms", 20000)
        RegKey.SetValue("ELNERODeviceName", DevName)
        RegKey.SetValue("ELNERODeviceType", 5)
        RegKey.Close()

        Return True
    End Function

    ''' <summary>
    ''' Deletes the first device key whose stored name contains "IOLDT" &amp; IP &amp; "_", compared
    ''' case-insensitively, and returns True. It returns False when the Devices key is missing or
    ''' nothing matches. Only one key is removed per call, even when several bus addresses exist for
    ''' the same IP; the trailing underscore keeps the IP from matching a longer IP that starts with
    ''' it.
    ''' </summary>
    Public Function FNL_Destroy(ByVal IP As String) As Boolean
        Dim RegKey As RegistryKey
        Dim SearchName As String
        Dim DevList() As String
        Dim k As Integer

        SearchName = "IOLDT" & IP & "_"

        RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series\Devices", False)
        If IsNothing(RegKey) Then
            Return False
        End If
        DevList = RegKey.GetSubKeyNames
        RegKey.Close()

        For k = 0 To DevList.Length - 1
            RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series\Devices\" & DevList(k), True)
            ' CStr of a missing value gives an empty string, which never contains the search text.
            If InStr(CStr(RegKey.GetValue("ELNERODeviceName")), SearchName, CompareMethod.Text) > 0 Then
                RegKey.Close()

                RegKey = Registry.LocalMachine.OpenSubKey("Software\ELNERO Net Series\Devices", True)
                RegKey.DeleteSubKey(DevList(k))
                RegKey.Close()

                Return True
            End If
            RegKey.Close()
        Next

        Return False
    End Function

    ''' <summary>
    ''' Copies the DLL into the system folder if it is not there yet and registers it silently with
    ''' regsvr32 /S; Shell does not wait for the registration to finish.
    ''' </summary>
    Private Sub InstallFDT100()
        Dim Folder As Object
        Folder = Environment.GetFolderPath(Environment.SpecialFolder.System)
        If Folder = "" Then Folder = Environment.ExpandEnvironmentVariables("%windir%\system32")

        If Dir(CType(Folder & "\FDT100.dll", String), FileAttribute.Normal) = "" Then
            My.Computer.FileSystem.CopyFile(Application.StartupPath & "\DRIVER" & "\FDT100.dll", CType(Folder & "\FDT100.dll", String))
        End If
        Shell("regsvr32 " & Chr(34) & Folder & "\FDT100.dll" & Chr(34) & " /S")
    End Sub

    ''' <summary>
    ''' Creates a shortcut at sLinkFile pointing to sTargetFile. It first writes an empty file
    ''' there, opens it through Shell32 as a link object, sets the target and any non-empty optional
    ''' fields, and saves. Returns False and removes the file on any failure.
    ''' </summary>
    Private Function CreateShortcut(ByVal sLinkFile As String, _
                                ByVal sTargetFile As String, _
                                Optional ByVal sArguments As String = "", _
                                Optional ByVal sDescription As String = "", _
                                Optional ByVal sWorkingDir As String = "") As Boolean
        Try
            Dim oShell As Shell32.Shell = New Shell32.Shell
            ' Example: C:\Links\App.lnk splits into folder C:\Links and name App.lnk; a path
            ' without a backslash makes LastIndexOf return -1, Substring throws, and the function
            ' returns False.
            Dim sDirName As String = sLinkFile.Substring(0, sLinkFile.LastIndexOf("\"))
            Dim sShortcutName As String = sLinkFile.Substring(sLinkFile.LastIndexOf("\") + 1)

            'Create an empty file for the link.
            Dim nFF As Short = CShort(FreeFile())
            ' The empty file must exist before NameSpace and Items.Item can find it by name.
            FileOpen(nFF, sLinkFile, OpenMode.Output, OpenAccess.Default)
            FileClose(nFF)

            Dim oFolder As Shell32.Folder = oShell.NameSpace(sDirName)
            Dim oSrcLink As Shell32.ShellLinkObject = CType(oFolder.Items.Item(sShortcutName).GetLink, Shell32.ShellLinkObject)

            With oSrcLink
                If sArguments.Length > 0 Then .Arguments = sArguments
                If sDescription.Length > 0 Then .Description = sDescription
                If sWorkingDir.Length > 0 Then .WorkingDirectory = sWorkingDir
                .Path = sTargetFile
                .Save()
            End With

            Return True 'Done!
        Catch ex As System.Exception
            'Something went wrong. If the shortcut file exists, remove it.
            If System.IO.File.Exists(sLinkFile) Then Kill(sLinkFile)
            Return False
        End Try
    End Function

End Class
