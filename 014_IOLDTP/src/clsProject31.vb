' Holds an in-memory model of a device tool project and fills it from a project XML file.
' LoadProjectFile reads the whole file as text and checks the document's tool version. It then
' overwrites Info, Changes, SelectedPathAtTCII and Devices in that order, and hands each device's
' catalog element to s_CatalogInfo.LoadAsElement. All lookups go through xLib.XmlGetValue and
' xLib.XmlGetNumberOfElements with backslash-separated element paths; repeated elements are
' counted first and then addressed one by one with a zero-based "(i)" suffix. Numbers are
' converted with Val, enum fields with [Enum].Parse, and nothing already loaded is cleared when a
' load stops early.
Imports IOLDT_C.modCommon

Public Class clsProject31
    ''' <summary>
    ''' When the version check in LoadProjectFile rejects a file, this field is replaced by a fresh
    ''' instance, so it then holds only empty strings.
    ''' </summary>
    Public DocumentInfo As New s_DocumentInfo
    Public Info As New s_Info
    ''' <summary>
    ''' Stays Nothing until a load passes the version check; after that it is a zero-length array if
    ''' the file has no Change elements.
    ''' </summary>
    Public Changes() As s_Change
    Public SelectedPathAtTCII As New s_LastPath
    ''' <summary>
    ''' The validation constants share one byte: the mode values use the low nibble and the length
    ''' values the high nibble, so they are ORed together. For example, VALIDATION_LENGTH_STRICT Or
    ''' VALIDATION_MODE_COMPATIBLE = &amp;H10 Or &amp;H1 = &amp;H11 (17), and masking with &amp;HF
    ''' or &amp;HF0 splits it again.
    ''' </summary>
    Public Const VALIDATION_MODE_NONE As Byte = &H0
    Public Const VALIDATION_MODE_COMPATIBLE As Byte = &H1
    Public Const VALIDATION_MODE_IDENTICAL As Byte = &H2
    Public Const VALIDATION_LENGTH_NOCHECK As Byte = &H0
    Public Const VALIDATION_LENGTH_STRICT As Byte = &H10
    Public Const VALIDATION_LENGTH_LOOSE As Byte = &H20
    ''' <summary>
    ''' Rebuilt from scratch on every successful load, one entry per Device element in file order.
    ''' </summary>
    Public Devices() As s_Device

#Region "Model data types"
    ''' <summary>
    ''' Values are None = 0, CS = 1 and FNL = 2; LoadProjectFile parses the file text by name, so
    ''' the text must match a member name exactly in case, or be a number.
    ''' </summary>
    Public Enum e_Gateway
        None
        CS
        FNL
    End Enum
#End Region

    ''' <summary>
    ''' Version parts are kept as text; LoadProjectFile turns them into numbers with Val only for
    ''' the comparison.
    ''' </summary>
    Public Class s_DocumentInfo
        Public ToolVersionMajor As String = ""
        Public ToolVersionMinor As String = ""
        Public ToolVersionBuild As String = ""
        Public Created As String = "" '27.01.2011 15:21:33",	"27.01.2011 15:21:03
    End Class
    Public Class s_Info
        Public ProjectName As String = ""
        Public Author As String = ""
        Public Company As String = ""
        Public Organization As String = ""
        Public Version As String = ""
        Public Created As String = "" '27.01.2011 15:21:33",	"27.01.2011 15:21:03
        Public Description As String = ""
    End Class
    Public Class s_Change
        Public Author As String = ""
        Public Company As String = ""
        Public Organization As String = ""
        Public Version As String = ""
        Public Changed As String = "" '27.01.2011 15:21:33",	"27.01.2011 15:21:03
        Public Description As String = ""
    End Class
    Public Class s_LastPath
        Public CPU As String = ""
        Public SubSystem As String = ""
        Public Device As String = ""
        Public LocalBS As String = ""
        Public LBSModule As String = ""
        Public IOLink As String = ""
    End Class
    ''' <summary>
    ''' Filled from one element of the project text by LoadAsElement; every string field is
    ''' overwritten on each call, including with whatever XmlGetValue returns for a missing child.
    ''' </summary>
    Public Class s_CatalogInfo 'Response struct from CMW.dll in CMS
        Public VendorId As String = ""
        Public VendorName As String = ""
        Public VendorLogo As String = ""
        Public DeviceId As String = ""
        Public ProductId As String = ""
        Public CommNetworkProfileType As String = ""
        Public ModulIdMask As String = ""
        Public deviceIcon As String = ""
        Public deviceSymbol As String = ""
        Public GSD As String = ""
        Public Bitmap As String = ""
        ''' <summary>
        ''' Now is only the initial value; LoadAsElement always replaces it, using 1.1.2000 when the
        ''' file has no date.
        ''' </summary>
        Public DateOfGSD As Date = Now
        Public IODD_Files() As s_IODD_File
        Public SupportsPN As Integer
        Public SupportsDP As Integer
        Public SupportsIOL As Integer
        Public SupportsLBS As Integer
        Public SupportsWSAN As Integer
        Public DeviceFamilyTid As String
        Public ProductNameTid As String
        Public ProductTextTid As String
        Public VendorTextTid As String
        Public Icon_sel As String = ""
        Public Icon_nsel As String = ""
        Public Class s_IODD_File
            Public IODD As String = ""
            ''' <summary>
            ''' Same fixed date that LoadAsElement uses for an empty DateOfGSD.
            ''' </summary>
            Public DateOfIODD As Date = GetDateAndTimeFromString("1.1.2000")
        End Class
        'Interface
        Public Function LoadAsElement(ByRef sCTG As String, ByVal Path As String) As Boolean
            ' Reads every field from the element at Path inside the XML text sCTG, which is passed
            ' ByRef but only read here. The IODD_Files array is rebuilt from the
            ' IODD_Files\IODD_File children of the same element.
            VendorId = xLib.XmlGetValue(sCTG, Path, "VendorId")
            VendorName = xLib.XmlGetValue(sCTG, Path, "VendorName")
            DeviceId = xLib.XmlGetValue(sCTG, Path, "DeviceId")
            ProductId = xLib.XmlGetValue(sCTG, Path, "ProductId")
            CommNetworkProfileType = xLib.XmlGetValue(sCTG, Path, "CommNetworkProfileType")
            ' The fallback applies only when XmlGetValue gives Nothing; an empty string is kept as
            ' it is.
            If IsNothing(CommNetworkProfileType) Then CommNetworkProfileType = "IOLinkCommNetworkProfileT"
            ModulIdMask = xLib.XmlGetValue(sCTG, Path, "ModulIdMask")
            VendorLogo = xLib.XmlGetValue(sCTG, Path, "VendorLogo")
            deviceIcon = xLib.XmlGetValue(sCTG, Path, "deviceIcon")
            deviceSymbol = xLib.XmlGetValue(sCTG, Path, "deviceSymbol")
            GSD = xLib.XmlGetValue(sCTG, Path, "GSD")
            Bitmap = xLib.XmlGetValue(sCTG, Path, "Bitmap")
            ' Typed by inference from XmlGetValue and reused below as scratch text for each IODD
            ' date.
            Dim sDate = xLib.XmlGetValue(sCTG, Path, "DateOfGSD")
            If sDate = "" Then
                DateOfGSD = GetDateAndTimeFromString("1.1.2000")
            Else
                DateOfGSD = GetDateAndTimeFromString(sDate)
            End If
            DeviceFamilyTid = xLib.XmlGetValue(sCTG, Path, "DeviceFamilyTid")
            ProductNameTid = xLib.XmlGetValue(sCTG, Path, "ProductNameTid")
            ProductTextTid = xLib.XmlGetValue(sCTG, Path, "ProductTextTid")
            VendorTextTid = xLib.XmlGetValue(sCTG, Path, "VendorTextTid")
            Icon_sel = xLib.XmlGetValue(sCTG, Path, "Icon_sel")
            Icon_nsel = xLib.XmlGetValue(sCTG, Path, "Icon_nsel")

            ' Val takes the leading number of the text and gives 0 for empty or non-numeric text,
            ' so "1" gives 1, "" gives 0 and "2x" gives 2.
            SupportsDP = Val(xLib.XmlGetValue(sCTG, Path, "SupportsDP"))
            SupportsIOL = Val(xLib.XmlGetValue(sCTG, Path, "SupportsIOL"))
            SupportsLBS = Val(xLib.XmlGetValue(sCTG, Path, "SupportsLBS"))
            SupportsPN = Val(xLib.XmlGetValue(sCTG, Path, "SupportsPN"))
            SupportsWSAN = Val(xLib.XmlGetValue(sCTG, Path, "SupportsWSAN"))

            Dim Anz As Integer, iIODD As String
            'Sub Snippets
            iIODD = Path & "\IODD_Files\IODD_File"
            ' The count is taken from the unindexed path; iIODD is then reused for the indexed
            ' path of each entry.
            Anz = xLib.XmlGetNumberOfElements(sCTG, iIODD)
            ' ReDim to -1 leaves an empty array rather than Nothing, so callers can rely on Length
            ' 0 when there are no IODD files. ReDim Preserve then grows it by one element per
            ' pass.
            ReDim IODD_Files(-1)
            For i = 0 To Anz - 1
                ReDim Preserve IODD_Files(i)
                IODD_Files(i) = New s_IODD_File
                With IODD_Files(i)
                    ' Indexes are zero-based, matching the loop from 0 to Anz - 1; with Anz = 2
                    ' the paths end in "IODD_File(0)" and "IODD_File(1)".
                    iIODD = Path & "\IODD_Files\IODD_File(" & i & ")"
                    .IODD = xLib.XmlGetValue(sCTG, iIODD, "IODD")
                    sDate = xLib.XmlGetValue(sCTG, iIODD, "DateOfIODD")
                    ' Unlike DateOfGSD, there is no empty-text check here; the raw string goes
                    ' straight to GetDateAndTimeFromString.
                    .DateOfIODD = GetDateAndTimeFromString(sDate)
                End With
            Next i
        End Function
    End Class

    ''' <summary>
    ''' One configured device: its catalog data, its position in the topology, its bus
    ''' configuration, its IO-Link master ports and its scope settings, all read per device by
    ''' LoadProjectFile except Scope.
    ''' </summary>
    Public Class s_Device
        Public CatalogInfo As New s_CatalogInfo 'Siehe oben, alle Infos im Characterist wie Name Version Hersteller 
        Public Path As New s_TopoTreeview
        Public Config As New s_Config 'Bus Config
        Public IOL_Master_Ports() As s_IOL_Master_Ports
        Public Scope As New s_Scope
        ''' <summary>
        ''' PathInway
        ''' </summary>
        ''' <remarks></remarks>
        Public Class s_TopoTreeview
            Public Name As String = ""
            Public IsSelected As Boolean = False
            ''' <summary>
            ''' The same six path parts as s_LastPath, plus a display name and a selection flag.
            ''' </summary>
            Public CPU As String = "", SubSystem As String = "", Device As String = "", LocalBS As String = "", LBSModule As String = "", IOLink As String = ""
        End Class
        ''' <summary>
        ''' Whole Config of Device(with modules and submodules) from BMS
        ''' </summary>
        ''' <remarks></remarks>
        Public Class s_Config 'Response struct from NBS.dll in CMS
            Public UniqueDeviceIdentifier As String = ""
            ''' <summary>
            ''' Loaded through Val into a Byte, so the stored number must lie between 0 and 255; a
            ''' value outside that range makes the implicit conversion throw.
            ''' </summary>
            Public MasterConfigStatus As Byte = 0
            Public DeviceCommReference As String = ""
            Public NameOfStation As String = ""
            Public DeviceNumber As Integer = 0
            Public BusCategory As String = "" 'IOLink, PB
            Public BusAddress As Integer = 0
            Public PrmTelegram As String = ""
            Public ConfigTelegram As String = ""
            Public SerialNumber As String = ""
            Public IPAddress As String = ""
            Public MacAddress As String = ""
            Public SubNetMask As String = ""
            Public Port As UInt16 = 0
            ''' <summary>
            ''' CS is only the initial value; a load always replaces it with the parsed Gateway
            ''' text.
            ''' </summary>
            Public Gateway As e_Gateway = e_Gateway.CS
            ''' <summary>
            ''' An array of structures, so LoadProjectFile sets fields directly on each array
            ''' element without creating objects.
            ''' </summary>
            Public Modules() As t_ModuleItem
            Public Slot As Integer = 0
            Public InterfaceVersion As String = ""
        End Class
        Public Class s_IOL_Master_Ports 'Read from TOPO(s88/88) and Modified from IOLSA in CMS
            Public IOLname As String = "" 'IOLx
            Public IOLtext As String = ""
            Public PortDef As String = ""
            Public SlotNumber As UInt16 = 0
            Public ModuleName As String = "" 'IOLxCM
            Public PortName As String = "" 'IOLxCM1P
            Public PinName As String = "" 'PinIOLxCM1
            ''' <summary>
            ''' Parsed from the same e_communicationType names as PortCommunicationType, but stored
            ''' and loaded as a separate value.
            ''' </summary>
            Public physics As e_communicationType = e_communicationType.NONE
            Public id As Integer = 0
            Public PortMode As Byte = 0 '0 - disabled, 1 - digital in, 2 - digital out 1, 3 - digital out 2, 4 - IO-Link, 5 - IO-Link with IOL_DI
            Public PortModeDetails As Byte = 0
            Public PortCommunicationType As e_communicationType = e_communicationType.NONE
            ''' <summary>
            ''' Starts as disabled (0); see e_dsConfigure for the numeric values that the file may
            ''' hold.
            ''' </summary>
            Public DSconfigure As e_dsConfigure = e_dsConfigure.disabled
            ''' <summary>
            ''' Holds one mode constant ORed with one length constant, as built from the VALIDATION_
            ''' constants of the outer class.
            ''' </summary>
            Public Validation As Byte = 0 'VALIDATION_LENGTH_NOCHECK Or VALIDATION_MODE_NONE
            Public NbOfInputData As Integer = 0 'Read from UROM of connected device
            Public NbOfOutputData As Integer = 0 'Read from UROM of connected device
            Public ConfiguredVendorID As String = "" 'Read from UROM, must be stored in project (used for mismatch detection)
            Public ConfiguredDeviceID As String = "" 'Read from UROM, must be stored in project (used for mismatch detection)
            Public ConfiguredSerialNumber As String = "" 'Read from UROM, must be stored in project (used for mismatch detection)
            ''' <summary>
            ''' LoadProjectFile does not read this field, so loaded ports keep the initial &amp;H11.
            ''' </summary>
            Public ConfiguredRevisionID As Byte = &H11
            Public VendorID As String = ""
            Public DeviceID As String = ""
            Public MinCycleTime As String = ""
            Public NbOfInputDataIOLD As Integer = 0 'Subset of NbOfInputData, used for IOL data analysis
            Public NbOfOutputDataIOLD As Integer = 0 'Subset of NbOfOutputData, used for IOL data analysis
            ''' <summary>
            ''' The bit counts are read from their own XML children and are not computed from the
            ''' byte counts.
            ''' </summary>
            Public NbOfInputDataIOLD_bits As Integer = 0
            Public NbOfOutputDataIOLD_bits As Integer = 0
            Public SioSupported As Boolean = False
            Public IsduSupported As Boolean = False
            Public mSequenceCapability As Byte = 0
            Public ProductID As String = ""
            Public IOLVersion As String = ""
            Public SerialNumber As String = ""
            Public WSANID As String = ""
            Public DSdata As String = "" 'base64 encoded
        End Class
        Public Class s_Scope
            ''' <summary>
            ''' LoadProjectFile does not touch s_Scope, so each loaded device starts with initial =
            ''' True and -1 in the channel fields.
            ''' </summary>
            Public initial As Boolean = True
            Public Analog1 As Integer = -1
            Public Analog1min As Double = 0
            Public Analog1max As Double = 0
            Public Analog2 As Integer = -1
            Public Analog2min As Double = 0
            Public Analog2max As Double = 0
            Public Digital1 As Integer = -1
            Public Digital2 As Integer = -1
        End Class
    End Class

    Public Enum e_communicationType
        NONE
        SIO
        IOLINK
        WSAN
    End Enum
    Public Enum e_dsConfigure
        disabled
        ''' <summary>
        ''' After upload = &amp;H81 the next members count up, so disabled = 0, upload = 129,
        ''' download = 130 and auto = 131. Parsing accepts either the name or the number, for
        ''' example "download" or "130".
        ''' </summary>
        upload = &H81
        download
        auto
    End Enum
    ''' <summary>
    ''' These two enums carry the same numbers as the VALIDATION_ constants, so a Validation byte
    ''' can be split with And &amp;HF0 and And &amp;HF and then cast to them.
    ''' </summary>
    Public Enum e_validationLength
        nocheck = &H0 'VALIDATION_LENGTH_NOCHECK
        strict = &H10 'VALIDATION_LENGTH_STRICT
        loose = &H20 'VALIDATION_LENGTH_LOOSE
    End Enum
    Public Enum e_validationMode
        none = &H0 'VALIDATION_MODE_NONE
        compatible = &H1 'VALIDATION_MODE_COMPATIBLE
        identical = &H2   'VALIDATION_MODE_IDENTICAL
    End Enum
    ''' <summary>
    ''' A value type, so assigning it copies Name, Reference and the counts; only the Config array
    ''' reference is shared by the copies.
    ''' </summary>
    Structure s_Module
        Public Name As String
        Public Config As Byte()
        Public Reference As ULong
        Public NbOfInputData As UInt16
        Public NbOfOutputData As UInt16
    End Structure
    ''' <summary>
    ''' Used for Modules and SubModules of Topotreeview
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure t_ModuleItem
        ''' <summary>
        ''' IsSelected is stored as text here, unlike the Boolean in s_TopoTreeview; LoadProjectFile
        ''' reads IdentNumber and IsSelected but leaves Name and ModuleReference at their defaults.
        ''' </summary>
        Public Name, ModuleReference, IsSelected, IdentNumber As String
        Public Slot As Integer  '20-20
        Public API As Integer   '10-32
        Public RecordDataObject As String
        Public UserComment As String
        Public GSDinfo As s_Module
        ''' <summary>
        ''' LoadProjectFile does not fill SubmoduleItem, so after a load it stays Nothing for each
        ''' module.
        ''' </summary>
        Public Structure t_SubmoduleItem
            Public Name, SubmoduleReference, IsSelected, IdentNumber As String
            Public Subslot As Integer '1-4
            Public API As Integer
            Public UserComment As String
            Public GSDinfo As s_Module
        End Structure
        Public SubmoduleItem() As t_SubmoduleItem

    End Structure

    ''' <summary>
    ''' Returns 0 when the project is loaded, 1 when the file does not exist and 2 when
    ''' ToolVersionMajor is empty, below 3, or 3 with ToolVersionMinor below 1. Exceptions from parsing
    ''' an element are not caught here and reach the caller.
    ''' </summary>
    Public Function LoadProjectFile(ByVal PrjFile As String) As Integer
        ' Dir gives an empty string when no file matches, so the method returns before any field
        ' is touched.
        If Dir(PrjFile) = "" Then Return 1
        Dim Anz As Integer
        ' The whole file is read once into Ctg; every later lookup searches this text by element
        ' path.
        Dim Ctg As String = My.Computer.FileSystem.ReadAllText(PrjFile)
        Dim iPrj As String = "Device_Tool_Project"
        'DocumentInfo
        iPrj = "Device_Tool_Project\DocumentInfo"
        With DocumentInfo
            .ToolVersionMajor = xLib.XmlGetValue(Ctg, iPrj, "ToolVersionMajor")
            .ToolVersionMinor = xLib.XmlGetValue(Ctg, iPrj, "ToolVersionMinor")
            .ToolVersionBuild = xLib.XmlGetValue(Ctg, iPrj, "ToolVersionBuild")
            .Created = xLib.XmlGetValue(Ctg, iPrj, "Created")
            ' The checks run in order on the text just read. For example, major "3" with minor "0"
            ' is rejected, while "3"/"1" or "4"/"0" go on. Each rejection replaces DocumentInfo
            ' with a fresh instance, but Info, Changes and Devices keep whatever an earlier load
            ' left in them.
            If .ToolVersionMajor = "" Then DocumentInfo = New s_DocumentInfo : Return 2
            If Val(.ToolVersionMajor) < 3 Then DocumentInfo = New s_DocumentInfo : Return 2
            If Val(.ToolVersionMajor) = 3 AndAlso Val(.ToolVersionMinor) < 1 Then DocumentInfo = New s_DocumentInfo : Return 2
        End With
        'Project
        iPrj = "Device_Tool_Project\Project"
        ' The existing Info object is updated field by field, not replaced.
        With Info
            .ProjectName = xLib.XmlGetValue(Ctg, iPrj, "ProjectName")
            .Author = xLib.XmlGetValue(Ctg, iPrj, "Author")
            .Company = xLib.XmlGetValue(Ctg, iPrj, "Company")
            .Organization = xLib.XmlGetValue(Ctg, iPrj, "Organization")
            .Version = xLib.XmlGetValue(Ctg, iPrj, "Version")
            .Created = xLib.XmlGetValue(Ctg, iPrj, "Created")
            .Description = xLib.XmlGetValue(Ctg, iPrj, "Description")
        End With
        'Changes
        iPrj = "Device_Tool_Project\Changes\Change"
        Anz = xLib.XmlGetNumberOfElements(Ctg, iPrj)
        ' Reset to an empty array before the loop, so change entries from an earlier load never
        ' remain.
        ReDim Changes(-1)
        For i = 0 To Anz - 1
            ReDim Preserve Changes(i)
            Changes(i) = New s_Change
            With Changes(i)
                iPrj = "Device_Tool_Project\Changes\Change(" & i & ")"
                .Author = xLib.XmlGetValue(Ctg, iPrj, "Author")
                .Company = xLib.XmlGetValue(Ctg, iPrj, "Company")
                .Organization = xLib.XmlGetValue(Ctg, iPrj, "Organization")
                .Version = xLib.XmlGetValue(Ctg, iPrj, "Version")
                .Changed = xLib.XmlGetValue(Ctg, iPrj, "Changed")
                .Description = xLib.XmlGetValue(Ctg, iPrj, "Description")
            End With
        Next
        'SelectedPath
        iPrj = "Device_Tool_Project\SelectedPathAtTCII"
        ' Each child is read by name, so the order of these reads does not matter.
        With SelectedPathAtTCII
            .CPU = xLib.XmlGetValue(Ctg, iPrj, "CPU")
            .Device = xLib.XmlGetValue(Ctg, iPrj, "Device")
            .IOLink = xLib.XmlGetValue(Ctg, iPrj, "IOLink")
            .LBSModule = xLib.XmlGetValue(Ctg, iPrj, "LBSModule")
            .LocalBS = xLib.XmlGetValue(Ctg, iPrj, "LocalBS")
            .SubSystem = xLib.XmlGetValue(Ctg, iPrj, "SubSystem")
        End With
        'Devices
        iPrj = "Device_Tool_Project\Devices\Device"
        Anz = xLib.XmlGetNumberOfElements(Ctg, iPrj)
        ReDim Devices(-1)
        ' A VB For loop evaluates its bound once, so reusing Anz below for the module and port
        ' counts does not change how many devices are read.
        For b = 0 To Anz - 1
            ReDim Preserve Devices(b)
            Devices(b) = New s_Device
            With Devices(b)
                'Path
                iPrj = "Device_Tool_Project\Devices\Device(" & b & ")"
                .Path.CPU = xLib.XmlGetValue(Ctg, iPrj, "CPU")
                .Path.SubSystem = xLib.XmlGetValue(Ctg, iPrj, "SubSystem")
                .Path.Device = xLib.XmlGetValue(Ctg, iPrj, "Device")
                .Path.LocalBS = xLib.XmlGetValue(Ctg, iPrj, "LocalBS")
                .Path.LBSModule = xLib.XmlGetValue(Ctg, iPrj, "LBSModule")
                .Path.IOLink = xLib.XmlGetValue(Ctg, iPrj, "IOLink")
                .Path.Name = xLib.XmlGetValue(Ctg, iPrj, "Name")
                ' The text is converted to Boolean by VB's implicit rules: "True", "False" or a
                ' number work, and other text such as an empty string throws.
                .Path.IsSelected = xLib.XmlGetValue(Ctg, iPrj, "IsSelected")
                'BusConfig
                .Config.UniqueDeviceIdentifier = xLib.XmlGetValue(Ctg, iPrj, "UniqueDeviceIdentifier")
                ' Val gives a Double that is narrowed to Byte implicitly; the value must fit 0 to
                ' 255 or the conversion throws.
                .Config.MasterConfigStatus = Val(xLib.XmlGetValue(Ctg, iPrj, "MasterConfigStatus"))
                .Config.BusAddress = Val(xLib.XmlGetValue(Ctg, iPrj, "BusAddress"))
                .Config.BusCategory = xLib.XmlGetValue(Ctg, iPrj, "BusCategory")
                .Config.ConfigTelegram = xLib.XmlGetValue(Ctg, iPrj, "ConfigTelegram")
                .Config.PrmTelegram = xLib.XmlGetValue(Ctg, iPrj, "PrmTelegram")
                .Config.SerialNumber = xLib.XmlGetValue(Ctg, iPrj, "SerialNumber")
                .Config.IPAddress = xLib.XmlGetValue(Ctg, iPrj, "IPAddress")
                .Config.MacAddress = xLib.XmlGetValue(Ctg, iPrj, "MacAddress")
                .Config.SubNetMask = xLib.XmlGetValue(Ctg, iPrj, "SubNetMask")
                .Config.DeviceNumber = Val(xLib.XmlGetValue(Ctg, iPrj, "DeviceNumber"))
                ' Port is UInt16, so the file value must lie between 0 and 65535.
                .Config.Port = Val(xLib.XmlGetValue(Ctg, iPrj, "Port"))
                ' [Enum].Parse is case-sensitive and throws on empty or unknown text, so every
                ' Device element needs a valid Gateway child.
                .Config.Gateway = [Enum].Parse(GetType(e_Gateway), xLib.XmlGetValue(Ctg, iPrj, "Gateway"))
                .Config.Slot = Val(xLib.XmlGetValue(Ctg, iPrj, "Slot"))
                .Config.InterfaceVersion = xLib.XmlGetValue(Ctg, iPrj, "InterfaceVersion")
                .Config.NameOfStation = xLib.XmlGetValue(Ctg, iPrj, "NameOfStation")
                .Config.DeviceCommReference = xLib.XmlGetValue(Ctg, iPrj, "DeviceCommReference")
                ' The catalog data sits in a CatalogInfo child of the device element; the Boolean
                ' result of LoadAsElement is not used.
                .CatalogInfo.LoadAsElement(Ctg, iPrj & "\CatalogInfo")
                Dim iMod$
                iMod = iPrj & "\Modules\Module"
                Anz = xLib.XmlGetNumberOfElements(Ctg, iMod)
                ' The module array is reset per device, and then each module is read from its
                ' indexed Module child.
                ReDim .Config.Modules(-1)
                For m = 0 To Anz - 1
                    ' ReDim Preserve gives the new structure element default values, which the
                    ' assignments below fill in place.
                    ReDim Preserve .Config.Modules(m)
                    Dim modulePath As String
                    modulePath = iMod & "(" & m & ")"
                    .Config.Modules(m).IdentNumber = xLib.XmlGetValue(Ctg, modulePath, "IdentNumber")
                    .Config.Modules(m).Slot = Val(xLib.XmlGetValue(Ctg, modulePath, "Slot"))
                    .Config.Modules(m).IsSelected = xLib.XmlGetValue(Ctg, modulePath, "IsSelected")
                    .Config.Modules(m).UserComment = xLib.XmlGetValue(Ctg, modulePath, "UserComment")
                    ' An empty count is stored as 0; any other text goes through Val, so "8" gives
                    ' 8.
                    Dim sNb As String = xLib.XmlGetValue(Ctg, modulePath, "GSDNrOfOutputBytes")
                    If sNb = "" Then
                        .Config.Modules(m).GSDinfo.NbOfOutputData = 0
                    Else
                        .Config.Modules(m).GSDinfo.NbOfOutputData = Val(sNb)
                    End If
                    sNb = xLib.XmlGetValue(Ctg, modulePath, "GSDNrOfInputBytes")
                    If sNb = "" Then
                        .Config.Modules(m).GSDinfo.NbOfInputData = 0
                    Else
                        .Config.Modules(m).GSDinfo.NbOfInputData = Val(sNb)
                    End If
                    .Config.Modules(m).GSDinfo.Name = xLib.XmlGetValue(Ctg, modulePath, "GSDName")
                    sNb = xLib.XmlGetValue(Ctg, modulePath, "GSDRef")
                    If sNb = "" Then
                        .Config.Modules(m).GSDinfo.Reference = 0
                    Else
                        ' Reference is a ULong filled from Val's Double result; an empty GSDRef
                        ' gives 0.
                        .Config.Modules(m).GSDinfo.Reference = Val(sNb)
                    End If
                Next
                'IOL_Master Ports
                iMod = iPrj & "\IOL_Master_Ports\IOL_Master_Port"
                Anz = xLib.XmlGetNumberOfElements(Ctg, iMod)
                ReDim .IOL_Master_Ports(-1)
                For m = 0 To Anz - 1
                    ReDim Preserve .IOL_Master_Ports(m)
                    ' Port entries are class instances, so unlike the module structures each one
                    ' must be created before its fields are set.
                    .IOL_Master_Ports(m) = New s_Device.s_IOL_Master_Ports
                    Dim i$ = iMod & "(" & m & ")"
                    .IOL_Master_Ports(m).IOLname = xLib.XmlGetValue(Ctg, i, "IOLname")
                    .IOL_Master_Ports(m).IOLtext = xLib.XmlGetValue(Ctg, i, "IOLtext")
                    .IOL_Master_Ports(m).PortDef = xLib.XmlGetValue(Ctg, i, "PortDef")
                    .IOL_Master_Ports(m).SlotNumber = Val(xLib.XmlGetValue(Ctg, i, "SlotNumber"))
                    .IOL_Master_Ports(m).ModuleName = xLib.XmlGetValue(Ctg, i, "ModuleName")
                    .IOL_Master_Ports(m).PortName = xLib.XmlGetValue(Ctg, i, "PortName")
                    .IOL_Master_Ports(m).PinName = xLib.XmlGetValue(Ctg, i, "PinName")
                    ' Both physics and PortCommunicationType must hold an e_communicationType name
                    ' such as "IOLINK" or a number; empty text throws.
                    .IOL_Master_Ports(m).physics = [Enum].Parse(GetType(e_communicationType), xLib.XmlGetValue(Ctg, i, "physics"))
                    .IOL_Master_Ports(m).id = Val(xLib.XmlGetValue(Ctg, i, "id"))
                    .IOL_Master_Ports(m).PortMode = Val(xLib.XmlGetValue(Ctg, i, "PortMode"))
                    .IOL_Master_Ports(m).PortModeDetails = Val(xLib.XmlGetValue(Ctg, i, "PortModeDetails"))
                    .IOL_Master_Ports(m).PortCommunicationType = [Enum].Parse(GetType(e_communicationType), xLib.XmlGetValue(Ctg, i, "PortCommunicationType"))
                    ' Accepts the e_dsConfigure names or their numbers, for example "upload" or
                    ' "129".
                    .IOL_Master_Ports(m).DSconfigure = [Enum].Parse(GetType(e_dsConfigure), xLib.XmlGetValue(Ctg, i, "DSconfigure"))
                    .IOL_Master_Ports(m).DSdata = xLib.XmlGetValue(Ctg, i, "DSdata")
                    ' Val also reads VB hex notation, so both "17" and "&H11" give &H11, which is
                    ' length strict combined with mode compatible.
                    .IOL_Master_Ports(m).Validation = Val(xLib.XmlGetValue(Ctg, i, "Validation"))
                    .IOL_Master_Ports(m).NbOfOutputData = Val(xLib.XmlGetValue(Ctg, i, "NbOfOutputData"))
                    .IOL_Master_Ports(m).NbOfInputData = Val(xLib.XmlGetValue(Ctg, i, "NbOfInputData"))
                    .IOL_Master_Ports(m).VendorID = xLib.XmlGetValue(Ctg, i, "VendorID")
                    .IOL_Master_Ports(m).DeviceID = xLib.XmlGetValue(Ctg, i, "DeviceID")
                    .IOL_Master_Ports(m).MinCycleTime = xLib.XmlGetValue(Ctg, i, "MinCycleTime")
                    .IOL_Master_Ports(m).NbOfInputDataIOLD = Val(xLib.XmlGetValue(Ctg, i, "NbOfInputDataIOLD"))
                    .IOL_Master_Ports(m).NbOfOutputDataIOLD = Val(xLib.XmlGetValue(Ctg, i, "NbOfOutputDataIOLD"))
                    .IOL_Master_Ports(m).NbOfInputDataIOLD_bits = Val(xLib.XmlGetValue(Ctg, i, "NbOfInputDataIOLD_bits"))
                    .IOL_Master_Ports(m).NbOfOutputDataIOLD_bits = Val(xLib.XmlGetValue(Ctg, i, "NbOfOutputDataIOLD_bits"))
                    ' Only the text "true", in any letter case, gives True; "1", an empty string
                    ' or a missing child give False.
                    .IOL_Master_Ports(m).SioSupported = LCase(xLib.XmlGetValue(Ctg, i, "SioSupported")) = "true"
                    .IOL_Master_Ports(m).IsduSupported = LCase(xLib.XmlGetValue(Ctg, i, "IsduSupported")) = "true"
                    .IOL_Master_Ports(m).mSequenceCapability = Val(xLib.XmlGetValue(Ctg, i, "mSequenceCapability"))
                    .IOL_Master_Ports(m).ProductID = xLib.XmlGetValue(Ctg, i, "ProductID")
                    .IOL_Master_Ports(m).IOLVersion = xLib.XmlGetValue(Ctg, i, "IOLVersion")
                    .IOL_Master_Ports(m).SerialNumber = xLib.XmlGetValue(Ctg, i, "SerialNumber")
                    .IOL_Master_Ports(m).WSANID = xLib.XmlGetValue(Ctg, i, "WSANID")

                    ' The three Configured identifiers are restored from the file;
                    ' ConfiguredRevisionID is not.
                    .IOL_Master_Ports(m).ConfiguredVendorID = xLib.XmlGetValue(Ctg, i, "ConfiguredVendorID")
                    .IOL_Master_Ports(m).ConfiguredDeviceID = xLib.XmlGetValue(Ctg, i, "ConfiguredDeviceID")
                    .IOL_Master_Ports(m).ConfiguredSerialNumber = xLib.XmlGetValue(Ctg, i, "ConfiguredSerialNumber")
                Next
            End With
        Next

        ' 0 is reached only after every section has been read; an exception in any device or port
        ' leaves the earlier sections already overwritten.
        Return 0
    End Function

End Class
