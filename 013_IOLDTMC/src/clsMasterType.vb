' Holds everything read from one IO master description document and turns it into lookup data,
' identity, fieldbus settings, module types and per-port channels. LoadMasterDD is the entry
' point: it checks the document's namespace and profile header, then fills the public fields from
' XML paths via clsXML. Any runtime error during loading is turned into DD_error. When every
' module definition has a fixed count, it calls GetIOModules to expand the module types into a
' flat list of concrete modules. GetModuleChannelIndex, GetKey and CheckConnectivity then answer
' questions from that loaded state, so they rely on a successful load first.
Imports System.IO
Imports IOLDT_C
Imports IOLDT_C.modCommNetProfile
Imports System.Drawing
Imports IOLDT_C.clsXML
Imports IOLDT_C.clsText

''' <summary>
''' enthält alle Daten eines XMLMasterFiles
''' </summary>
''' <remarks></remarks>
Public Class clsMasterType

    ''' <summary>
    ''' Shared lookup instances for IO-Link port mode codes and mode detail codes, used to translate
    ''' between byte codes, XML names and display texts.
    ''' </summary>
    Public e_iolink_modes As New cls_iolink_modes
    Public e_iolink_modeDetails As New cls_iolink_modeDetails

    ''' <summary>
    ''' Exposes mode codes as functions rather than constants. Each function returns a fixed byte,
    ''' so Select Case in name and text compares against the same values that value() hands out.
    ''' </summary>
    Public Class cls_iolink_modes
        Public Function NC() As Byte
            Return 0
        End Function

        Public Function IOLINK_PO() As Byte
            Return 1
        End Function

        Public Function IOLINK_OP() As Byte
            Return 12
        End Function

        Public Function SIO_INPUT() As Byte
            Return 3
        End Function

        Public Function SIO_OUTPUT() As Byte
            Return 4
        End Function

        Public Function SIO_INOUT() As Byte
            Return 5
        End Function

        Public Function IOLINK_PO_FALLBACK() As Byte
            Return 10
        End Function

        Public Function IOLINK_OP_FALLBACK() As Byte
            Return 11
        End Function
        Public Function IOLINK_FALLBACK() As Byte
            Return 13
        End Function

        Public Function INVALID() As Byte
            Return 15
        End Function

        ''' <summary>
        ''' Maps a mode byte to its XML name. Besides the codes from the functions above, 129 is
        ''' also accepted as IOLINK_OP, 138 as IOLINK_FALLBACK and 7 as INVALID.
        ''' </summary>
        Public Function name(ByVal value As Byte) As String

            Select Case value
                Case NC()
                    Return "NC"
                Case IOLINK_PO()
                    Return "IOLINK_PO"
                Case IOLINK_OP(), 129
                    Return "IOLINK_OP"
                Case SIO_INPUT()
                    Return "SIO_INPUT"
                Case SIO_OUTPUT()
                    Return "SIO_OUTPUT"
                Case SIO_INOUT()
                    Return "SIO_INOUT"
                Case IOLINK_PO_FALLBACK()
                    Return "IOLINK_PO_FALLBACK"
                Case IOLINK_OP_FALLBACK()
                    Return "IOLINK_OP_FALLBACK"
                Case IOLINK_FALLBACK(), 138
                    Return "IOLINK_FALLBACK"
                Case INVALID(), 7
                    Return "INVALID"

            End Select
            ' Any byte not matched above, for example 2 or 255, falls through to "INVALID" instead
            ' of raising an error.
            Return "INVALID"
        End Function
        ''' <summary>
        ''' Same cases as name, including the extra codes 129, 138 and 7, but it returns the short
        ''' display text shown to the user. For example, 3 gives "DI" and 12 or 129 give "IO-LINK".
        ''' </summary>
        Public Function text(ByVal value As Byte) As String
            Select Case value
                Case NC()
                    Return "nc"
                Case IOLINK_PO()
                    Return "IO-LINK preop"
                Case IOLINK_OP(), 129
                    Return "IO-LINK"
                Case SIO_INPUT()
                    Return "DI"
                Case SIO_OUTPUT()
                    Return "DO"
                Case SIO_INOUT()
                    Return "DIO"
                Case IOLINK_PO_FALLBACK()
                    Return "SIO preop"
                Case IOLINK_OP_FALLBACK()
                    Return "IO-Link FB"
                Case IOLINK_FALLBACK(), 138
                    Return "SIO"
                Case INVALID(), 7
                    Return "invalid"
            End Select
            Return "invalid"
        End Function
        ''' <summary>
        ''' Converts an XML mode name straight to display text without going through the byte code.
        ''' The match is case sensitive, so "sio_input" is unknown and gives "invalid".
        ''' </summary>
        Public Function text(ByVal XMLname As String) As String
            Select Case XMLname
                Case "NC"
                    Return "nc"
                Case "IOLINK_PO"
                    Return "IO-LINK preop"
                Case "IOLINK_OP"
                    Return "IO-LINK"
                Case "SIO_INPUT"
                    Return "DI"
                Case "SIO_OUTPUT"
                    Return "DO"
                Case "SIO_INOUT"
                    Return "DIO"
                Case "IOLINK_PO_FALLBACK"
                    Return "SIO preop"
                Case "IOLINK_OP_FALLBACK"
                    Return "IO-Link FB"
                Case "IOLINK_FALLBACK"
                    Return "SIO"
                Case "INVALID"
                    Return "invalid"
            End Select
            Return "invalid"
        End Function

        ''' <summary>
        ''' Reverse of name for XML mode strings. "INVALID" has no case of its own and, like any
        ''' unknown or empty string, reaches the final return and yields 15.
        ''' </summary>
        Public Function value(ByVal XMLname As String) As Byte
            Select Case XMLname
                Case "NC"
                    Return NC()
                Case "IOLINK_PO"
                    Return IOLINK_PO()
                Case "IOLINK_OP"
                    Return IOLINK_OP()
                Case "SIO_INPUT"
                    Return SIO_INPUT()
                Case "SIO_OUTPUT"
                    Return SIO_OUTPUT()
                Case "SIO_INOUT"
                    Return SIO_INOUT()
                Case "IOLINK_PO_FALLBACK"
                    Return IOLINK_PO_FALLBACK()
                Case "IOLINK_OP_FALLBACK"
                    Return IOLINK_OP_FALLBACK()
                Case "IOLINK_FALLBACK"
                    Return IOLINK_FALLBACK()
            End Select
            Return INVALID()
        End Function
    End Class

    ''' <summary>
    ''' Mode detail codes are public fields, not constants. Select Case compares against their
    ''' current values, so changing a field at run time changes how bytes are decoded. P and N are
    ''' 128 and 64, but only exact single values are matched. A combined byte such as 129 matches no
    ''' case and decodes as NORMAL.
    ''' </summary>
    Public Class cls_iolink_modeDetails
        Public NORMAL As Byte = 0

        Public DIAG As Byte = 1

        Public INVERT As Byte = 2

        Public P As Byte = 128

        Public N As Byte = 64

        ''' <summary>
        ''' Returns the detail name for an exact code. Unmatched values default to "NORMAL" rather
        ''' than failing.
        ''' </summary>
        Public Function name(ByVal Value As Byte) As String

            Select Case Value
                Case NORMAL
                    Return "NORMAL"
                Case DIAG
                    Return "DIAG"
                Case INVERT
                    Return "INVERT"
                Case P
                    Return "P"
                Case N
                    Return "N"
            End Select
            Return "NORMAL"
        End Function
        ''' <summary>
        ''' Display form of a detail code: 0 gives "NORM" and 2 gives "INV". Unmatched bytes give
        ''' "NORM".
        ''' </summary>
        Public Function text(ByVal Value As Byte) As String
            Select Case Value
                Case NORMAL
                    Return "NORM"
                Case DIAG
                    Return "DIAG"
                Case INVERT
                    Return "INV"
                Case P
                    Return "P"
                Case N
                    Return "N"
            End Select
            Return "NORM"
        End Function
        Public Function text(ByVal XMLname As String) As String
            Select Case XMLname
                Case "NORMAL"
                    Return "NORM"
                Case "DIAG"
                    Return "DIAG"
                Case "INV"
                    Return "INV"
                Case "P"
                    Return "P"
                Case "N"
                    Return "N"
            End Select
            Return "NORM"
        End Function

        ''' <summary>
        ''' Translates the XML detail string to its code. Unknown or empty strings return NORMAL
        ''' (0), so a missing attribute is indistinguishable from an explicit "NORMAL".
        ''' </summary>
        Public Function value(ByVal XMLname As String) As Byte
            Select Case XMLname
                Case "NORMAL"
                    Return NORMAL
                Case "DIAG"
                    Return DIAG
                Case "INV"
                    Return INVERT
                Case "P"
                    Return P
                Case "N"
                    Return N
            End Select
            Return NORMAL
        End Function

    End Class

    ''' <summary>
    ''' Document metadata. LoadMasterDD stores only file names, not full paths, in the fileName
    ''' fields.
    ''' </summary>
    Public DocumentInfo As New clsDocumentInfo

    Public Class clsDocumentInfo
        Public version As String = ""
        Public releaseDate As String = ""
        Public copyright As String = ""
        Public fileName As String = ""
        Public fileNameLogo As String = ""
        Public fileNamePicture As String = ""

    End Class


    Public DeviceIdentity As New clsDeviceIdentity

    ''' <summary>
    ''' Identity of the master device. The two images are loaded from files next to the description
    ''' document, and a load succeeds only if both are present.
    ''' </summary>
    Public Class clsDeviceIdentity
        Public vendorId As String = ""
        Public vendorName As String = ""
        Public vendorLogo As Image = Nothing

        Public deviceId As String = ""
        Public deviceNameId As String = ""
        Public devicePicture As Image = Nothing

        Public deviceTextId As String = ""

    End Class

    ''' <summary>
    ''' Raw value of the masterControl attribute of the EngineeringTool element, stored as read.
    ''' </summary>
    Public masterControl As String = ""

    Public Class clsMasterToolCommunication
        Public type As eMasterToolCommunicationType = eMasterToolCommunicationType.none
        Public revision As String = ""
        Public blinkNotSupported As Boolean = False
        Public IPSettingsNotSupported As Boolean = False
    End Class
    Public Class clsTCIInterface
        Public TCI_Variant As String = ""
        Public GSD As String = ""
        Public vendorId As String = "" 'hex
        Public deviceId As String = "" 'hex
        Public additionalId As String = "" 'hex
    End Class
    ''' <summary>
    ''' Fieldbus side of the master. type selects the logo image, and baudrate defaults to 921600
    ''' when the document gives none or zero.
    ''' </summary>
    Public Class clsFieldbusInterface
        Public type As eFBCommNetProfile
        Public id As String = ""
        Public baudrate As UInteger = 0
        Public logo As Image = Nothing
        Public MasterToolCommunication As New clsMasterToolCommunication
        Public TCIInterface As New clsTCIInterface
    End Class
    Public FieldbusInterface As New clsFieldbusInterface

    Public IOLINK_Revision As String = ""
    Public moduleNameHeader As String = ""
    Public portNameHeader As String = ""
    Public pinNameHeader As String = ""

    ''' <summary>
    ''' A template for one kind of IO module as read from an IOModuleType element. GetIOModules
    ''' turns templates into concrete modules by copying them.
    ''' </summary>
    Public Class clsIOModuleType
        Public moduleId As String = ""
        Public connector As String = ""
        Public portClass As String = ""
        Public minMasterCycleTime As UInt64 = 0

        ''' <summary>
        ''' One port or pin of a module. moduleName is left empty in templates and is set only when
        ''' a template is copied into a concrete module.
        ''' </summary>
        Public Class clsIOChannel
            Public id As Integer = 0
            Public moduleName As String = ""
            Public portName As String = ""
            Public pinName As String = ""
            Public physics As clsIOLCommNetProfile = Nothing

            ''' <summary>
            ''' One allowed function of a channel. A new instance starts with mode set to the
            ''' display text of NC ("nc"), while LoadMasterDD overwrites it with the raw XML mode
            ''' attribute.
            ''' </summary>
            Public Class clsIOFunction
                Dim e_iolink_modes As New cls_iolink_modes
                Public mode As String = e_iolink_modes.text(e_iolink_modes.NC)
                Public modeDetails As String = ""
            End Class
            Public IOFunction() As clsIOFunction = {}

        End Class
        Public IOChannels() As clsIOChannel

        ''' <summary>
        ''' Copies this template into Dest and stamps every copied channel with ModuleName. Channel
        ''' and function objects are created anew, so editing a copied channel's fields or function
        ''' array does not touch the template. IOChannels and each IOFunction array of the source
        ''' must not be Nothing, or the Length calls fail.
        ''' </summary>
        Public Sub Copy(ByRef Dest As clsIOModuleType, ByVal ModuleName As String)
            Dest.moduleId = moduleId
            Dest.connector = connector
            Dest.portClass = portClass
            Dest.minMasterCycleTime = minMasterCycleTime
            ' ReDim to Length - 1 gives Dest exactly as many slots as the source. An empty source
            ' gives ReDim (-1), which is an empty array.
            ReDim Dest.IOChannels(IOChannels.Length - 1)

            For i = 0 To IOChannels.Length - 1 Step 1
                Dest.IOChannels(i) = New clsIOChannel
                Dest.IOChannels(i).moduleName = ModuleName
                Dest.IOChannels(i).id = Me.IOChannels(i).id
                Dest.IOChannels(i).portName = Me.IOChannels(i).portName
                Dest.IOChannels(i).pinName = Me.IOChannels(i).pinName
                Dest.IOChannels(i).physics = Me.IOChannels(i).physics
                ReDim Dest.IOChannels(i).IOFunction(Me.IOChannels(i).IOFunction.Length - 1)
                For j = 0 To Me.IOChannels(i).IOFunction.Length - 1 Step 1
                    Dest.IOChannels(i).IOFunction(j) = New clsIOChannel.clsIOFunction
                    Dest.IOChannels(i).IOFunction(j).mode = Me.IOChannels(i).IOFunction(j).mode
                    Dest.IOChannels(i).IOFunction(j).modeDetails = Me.IOChannels(i).IOFunction(j).modeDetails
                Next j
            Next i
        End Sub
    End Class
    ''' <summary>
    ''' All module templates in document order. This is filled by LoadMasterDD and matched by
    ''' moduleId in GetIOModules.
    ''' </summary>
    Public IOModuleTypes() As clsIOModuleType = {}


    ''' <summary>
    ''' Says how many modules of one template may be placed and how they are named. countMin and
    ''' countMax are bytes, so each lies between 0 and 255.
    ''' </summary>
    Public Class clsIOModuleDef
        Public moduleId As String = ""
        Public moduleNameMode As e_moduleNameMode = e_moduleNameMode.IncFrom0
        Enum e_moduleNameMode
            IncFrom0
            IncFrom1
        End Enum
        Public shownInTopology As Boolean = False
        Public countMin As Byte = 0, countMax As Byte = 0
    End Class
    Public IOModuleDefs() As clsIOModuleDef = {}

    ''' <summary>
    ''' True when any module definition allows a variable count (countMin differs from countMax). It
    ''' also changes how GetIOModules names modules.
    ''' </summary>
    Public ConfigureableIOModules As Boolean = False
    ''' <summary>
    ''' Concrete modules built by GetIOModules. Their channels, taken in order, form the rows that
    ''' GetModuleChannelIndex maps back to modules.
    ''' </summary>
    Public IOModules() As clsIOModule = {}

    Public Class clsIOModule
        Public moduleName As String = ""
        Public IOModuleType As New clsIOModuleType

    End Class

    ''' <summary>
    ''' Result of GetModuleChannelIndex: a module position in IOModules and a channel position
    ''' inside that module.
    ''' </summary>
    Public Class clsModuleChannelIndex
        Public ModuleIndex As Integer = 0
        Public ChannelIndex As Integer = 0
    End Class


    ''' <summary>
    ''' Texts referenced by id, such as deviceNameId. Language(0) always holds the primary language
    ''' and further entries follow the document's Language elements.
    ''' </summary>
    Public ExternalTextCollection As s_ExternalTextCollection

    '''<summary>
    '''integer (maybe limited to 4 Bytes)
    '''</summary>
    '''<remarks></remarks>  
    Public Checker_CRC As UInt64 = 0

    ''' <summary>
    ''' Version attribute of the Stamp\Checker element, stored as read.
    ''' </summary>
    Public Checker_Version As String = ""

    Private xlib As New clsXML

    Public tempDelete As Boolean = False

    ''' <summary>
    ''' Only ok, DD_error and PicturesNotFound are returned by LoadMasterDD.
    ''' </summary>
    Public Enum eLoadMasterDD_result
        ok
        FileNotFound
        StampNotOk
        DD_error
        PicturesNotFound
        MasterNotAllowed
    End Enum


    Public Enum eMasterToolCommunicationType
        none
        ELNERO_USB
        ELNERO_UDP
        CS
        ' A master addressed by its IP address that gives no master info (go-online skips it).
        ethernet
    End Enum
    ''' <summary>
    ''' Parses the document text sIOLM. file is used only to get the document's name and the folder
    ''' that picture paths are resolved against. Fields are assigned as parsing goes, so an early
    ''' return leaves the object partly updated with values from this document. Returns ok only
    ''' after every section has been read.
    ''' </summary>
    Public Function LoadMasterDD(ByVal sIOLM As String, ByVal file As String) As eLoadMasterDD_result

        '*****Load Master* **
        On Error GoTo err
        ' Set before any validation, so even a rejected document leaves its file name here.
        DocumentInfo.fileName = GetFile(file)

        Dim mySI, myLangIndex, myNo, myF As Integer
        Dim myhref, myFullPath, myFuncPath As String

        With xlib

            Dim path_ = "IOMaster"
            ' The root element's schema instance namespace, default namespace and schema location
            ' must each equal a fixed string exactly. Any difference, including an extra space,
            ' rejects the document.
            If .XmlGetValue(sIOLM, path_, "xmlns:xsi") <> "http://www.w3.org/2001/XMLSchema-instance" Then
                Return eLoadMasterDD_result.DD_error
            End If
            If .XmlGetValue(sIOLM, path_, "xmlns") <> "http://www.calvedex.com/IOLM/2015/11" Then
                Return eLoadMasterDD_result.DD_error
            End If
            If .XmlGetValue(sIOLM, path_, "xsi:schemaLocation") <> "http://www.calvedex.com/IOLM/2015/11 elnero_iolm_v13.xsd" Then
                Return eLoadMasterDD_result.DD_error
            End If


            path_ = "IOMaster\DocumentInfo"
            DocumentInfo.version = .XmlGetValue(sIOLM, path_, "version")
            DocumentInfo.releaseDate = .XmlGetValue(sIOLM, path_, "releaseDate")
            DocumentInfo.copyright = .XmlGetValue(sIOLM, path_, "copyright")

            ''''***PROFILE HEADER***
            If .XmlGetValue(sIOLM, "IOMaster\ProfileHeader\ProfileIdentification", "") <> "IO Master Profile" Then
                Return eLoadMasterDD_result.DD_error
            End If
            ' The profile identification must match exactly, the revision must be exactly "1.3"
            ' (so "1.30" fails), and the profile source must match exactly.
            If .XmlGetValue(sIOLM, "IOMaster\ProfileHeader\ProfileRevision", "") <> "1.3" Then
                Return eLoadMasterDD_result.DD_error
            End If


            If .XmlGetValue(sIOLM, "IOMaster\ProfileHeader\ProfileSource", "") <> "ELNERO TE GmbH" Then
                Return eLoadMasterDD_result.DD_error
            End If

            path_ = "IOMaster\ProfileBody\DeviceIdentity"
            ''''*****Evaluate vendorstuff ******************************************
            DeviceIdentity.vendorId = .XmlGetValue(sIOLM, path_, "vendorId")
            DeviceIdentity.vendorName = .XmlGetValue(sIOLM, path_, "vendorName")

            ' An empty or missing logo attribute is reported as a missing picture before any file
            ' access is tried.
            Dim vendorLogo = .XmlGetValue(sIOLM, path_, "vendorLogo")
            If vendorLogo = "" Then
                Return eLoadMasterDD_result.PicturesNotFound
            End If
            ' The logo path in the document is relative to the folder of file. A load that yields
            ' Nothing is reported as PicturesNotFound, and fileNameLogo has already been set at
            ' that point.
            DeviceIdentity.vendorLogo = LoadImage(GetPath(file) & "\" & vendorLogo)
            DocumentInfo.fileNameLogo = GetFile(vendorLogo)
            If IsNothing(DeviceIdentity.vendorLogo) Then
                Return eLoadMasterDD_result.PicturesNotFound
            End If

            ''''*****Evaluate devicestuff ******************************************
            DeviceIdentity.deviceId = .XmlGetValue(sIOLM, path_, "deviceId")
            DeviceIdentity.deviceNameId = .XmlGetValue(sIOLM, path_, "deviceNameId")
            DeviceIdentity.deviceTextId = .XmlGetValue(sIOLM, path_, "deviceTextId")

            ' The device picture follows the same rules as the logo, but fileNamePicture is stored
            ' only after the image has loaded.
            Dim devicePicture = .XmlGetValue(sIOLM, path_, "devicePicture")
            If (devicePicture = "") Then
                Return eLoadMasterDD_result.PicturesNotFound
            End If
            DeviceIdentity.devicePicture = LoadImage(GetPath(file) & "\" & devicePicture)
            If IsNothing(DeviceIdentity.devicePicture) Then
                Return eLoadMasterDD_result.PicturesNotFound
            End If

            DocumentInfo.fileNamePicture = GetFile(devicePicture)

            path_ = "IOMaster\ProfileBody\EngineeringTool"

            ' Two EngineeringTool elements make loading show a modal message box, which blocks
            ' until the user confirms. Loading then continues normally.
            If .XmlGetNumberOfElements(sIOLM, path_) = 2 Then
                MessageBox.Show("MasterDD is written for IODD reading tool. This tool overwrites the vendor critical attributes. These overwritten attributes apply as the correct ones from now on. Parameter changes inside a device or function block dialog are validated against the correct parameter values. Please check remaining editable values carefully.")
            End If
            ''''*****Evaluate tool stuff ******************************************
            masterControl = .XmlGetValue(sIOLM, path_, "masterControl")

            ''''*****Evaluate communication profile ******************************************
            path_ = "IOMaster\CommNetworkProfile\FieldbusInterface"
            ' Enum.Parse raises an exception for an empty or unknown type name. On Error routes
            ' that to DD_error, so the type attribute is effectively mandatory. The logo is looked
            ' up by the image name of that profile.
            FieldbusInterface.type = System.Enum.Parse(GetType(eFBCommNetProfile), .XmlGetValue(sIOLM, path_, "type"))
            FieldbusInterface.logo = ImageListPIC.Images(New clsFBCommNetProfile(FieldbusInterface.type).ImageName)

            FieldbusInterface.id = .XmlGetValue(sIOLM, path_, "id")
            ' Val returns 0 for a missing or non-numeric attribute, and that 0 is replaced by
            ' 921600.
            FieldbusInterface.baudrate = Val(.XmlGetValue(sIOLM, path_, "baudrate"))
            If FieldbusInterface.baudrate = 0 Then
                FieldbusInterface.baudrate = 921600
            End If

            path_ = "IOMaster\CommNetworkProfile\FieldbusInterface\MasterToolCommunication"
            FieldbusInterface.MasterToolCommunication.revision = .XmlGetValue(sIOLM, path_, "revision")
            FieldbusInterface.MasterToolCommunication.type = System.Enum.Parse(GetType(eMasterToolCommunicationType), .XmlGetValue(sIOLM, path_, "type"))
            ' Only the exact lowercase string "true" sets these flags. "True", "1" or a missing
            ' attribute leave them False.
            FieldbusInterface.MasterToolCommunication.blinkNotSupported = .XmlGetValue(sIOLM, path_, "blinkNotSupported") = "true"
            FieldbusInterface.MasterToolCommunication.IPSettingsNotSupported = .XmlGetValue(sIOLM, path_, "IPSettingsNotSupported") = "true"

            path_ = "IOMaster\CommNetworkProfile\FieldbusInterface\TCI"
            FieldbusInterface.TCIInterface.TCI_Variant = .XmlGetValue(sIOLM, path_, "variant")
            FieldbusInterface.TCIInterface.GSD = .XmlGetValue(sIOLM, path_, "GSD")
            FieldbusInterface.TCIInterface.deviceId = .XmlGetValue(sIOLM, path_, "deviceId")
            FieldbusInterface.TCIInterface.vendorId = .XmlGetValue(sIOLM, path_, "vendorId")
            FieldbusInterface.TCIInterface.additionalId = .XmlGetValue(sIOLM, path_, "additionalId")

            path_ = "IOMaster\CommNetworkProfile\IOCommunication\IOLINK"
            IOLINK_Revision = .XmlGetValue(sIOLM, path_, "revision")

            path_ = "IOMaster\CommNetworkProfile\IOModules"
            moduleNameHeader = .XmlGetValue(sIOLM, path_, "moduleNameHeader")
            portNameHeader = .XmlGetValue(sIOLM, path_, "portNameHeader")
            pinNameHeader = .XmlGetValue(sIOLM, path_, "pinNameHeader")

            path_ = "IOMaster\CommNetworkProfile\IOModules"
            ' myNo is reused as the bound of all three nested loops. A VB For loop evaluates its
            ' end value once at entry, so reassigning myNo inside does not change how often an
            ' outer loop runs.
            myNo = .XmlGetNumberOfElements(sIOLM, path_ & "\IOModuleType")
            ' Starting from an empty array and growing it with ReDim Preserve discards templates
            ' from any earlier load.
            ReDim IOModuleTypes(-1)
            For mySI = 0 To myNo - 1 Step 1
                ReDim Preserve IOModuleTypes(mySI)
                IOModuleTypes(mySI) = New clsIOModuleType
                myhref = path_ & "\IOModuleType(" & CStr(mySI) & ")"
                IOModuleTypes(mySI).moduleId = .XmlGetValue(sIOLM, myhref, "moduleId")
                IOModuleTypes(mySI).connector = .XmlGetValue(sIOLM, myhref, "connector")
                IOModuleTypes(mySI).portClass = .XmlGetValue(sIOLM, myhref, "portClass")
                IOModuleTypes(mySI).minMasterCycleTime = Val(.XmlGetValue(sIOLM, myhref, "minMasterCycleTime"))
                myNo = .XmlGetNumberOfElements(sIOLM, myhref & "\IOChannels\IOChannel")
                ReDim IOModuleTypes(mySI).IOChannels(-1)
                For myLangIndex = 0 To myNo - 1 Step 1
                    ReDim Preserve IOModuleTypes(mySI).IOChannels(myLangIndex)
                    IOModuleTypes(mySI).IOChannels(myLangIndex) = New clsIOModuleType.clsIOChannel
                    myFullPath = myhref & "\IOChannels\IOChannel" & "(" & CStr(myLangIndex) & ")"
                    IOModuleTypes(mySI).IOChannels(myLangIndex).id = Val(.XmlGetValue(sIOLM, myFullPath, "id"))
                    IOModuleTypes(mySI).IOChannels(myLangIndex).portName = .XmlGetValue(sIOLM, myFullPath, "portName")
                    IOModuleTypes(mySI).IOChannels(myLangIndex).pinName = .XmlGetValue(sIOLM, myFullPath, "pinName")
                    ' The physics attribute must name an eIOLCommNetProfile member, or parsing
                    ' fails and the load returns DD_error. technology is kept as a string beside
                    ' it.
                    Dim myPhysics As eIOLCommNetProfile = System.Enum.Parse(GetType(eIOLCommNetProfile), .XmlGetValue(sIOLM, myFullPath, "physics"))
                    Dim myTechnology As String = .XmlGetValue(sIOLM, myFullPath, "technology")
                    IOModuleTypes(mySI).IOChannels(myLangIndex).physics = New clsIOLCommNetProfile(myPhysics, myTechnology)
                    myNo = .XmlGetNumberOfElements(sIOLM, myFullPath & "\IOFunction")
                    ReDim IOModuleTypes(mySI).IOChannels(myLangIndex).IOFunction(-1)
                    For myF = 0 To myNo - 1 Step 1
                        ReDim Preserve IOModuleTypes(mySI).IOChannels(myLangIndex).IOFunction(myF)
                        IOModuleTypes(mySI).IOChannels(myLangIndex).IOFunction(myF) = New clsIOModuleType.clsIOChannel.clsIOFunction
                        myFuncPath = myFullPath & "\IOFunction" & "(" & CStr(myF) & ")"
                        IOModuleTypes(mySI).IOChannels(myLangIndex).IOFunction(myF).mode = .XmlGetValue(sIOLM, myFuncPath, "mode")
                        ' The attribute name here is "ModeDetails" with a capital M, unlike the
                        ' lowercase names used elsewhere in this element.
                        IOModuleTypes(mySI).IOChannels(myLangIndex).IOFunction(myF).modeDetails = .XmlGetValue(sIOLM, myFuncPath, "ModeDetails")
                    Next
                Next
            Next

            ' path_ still points at the IOModules element, so definitions are read from the same
            ' parent as the templates.
            myNo = .XmlGetNumberOfElements(sIOLM, path_ & "\IOModuleDef")

            ReDim IOModuleDefs(-1)
            For mySI = 0 To myNo - 1 Step 1
                ReDim Preserve IOModuleDefs(mySI)
                IOModuleDefs(mySI) = New clsIOModuleDef
                myhref = path_ & "\IOModuleDef(" & CStr(mySI) & ")"
                IOModuleDefs(mySI).moduleId = .XmlGetValue(sIOLM, myhref, "moduleId")
                ' moduleNameMode must be "IncFrom0" or "IncFrom1". Any other text, including
                ' empty, raises an exception and gives DD_error. shownInTopology defaults to False
                ' when it cannot be read as a boolean.
                IOModuleDefs(mySI).moduleNameMode = System.Enum.Parse(GetType(clsIOModuleDef.e_moduleNameMode), .XmlGetValue(sIOLM, myhref, "moduleNameMode"))
                IOModuleDefs(mySI).shownInTopology = .StrToBool(.XmlGetValue(sIOLM, myhref, "shownInTopology"), False)
                ' Val yields a Double that is stored into a Byte. A value above 255 raises an
                ' overflow, which On Error turns into DD_error. A missing value becomes 0.
                IOModuleDefs(mySI).countMin = Val(.XmlGetValue(sIOLM, myhref, "countMin"))
                IOModuleDefs(mySI).countMax = Val(.XmlGetValue(sIOLM, myhref, "countMax"))
            Next

            path_ = "IOMaster\ExternalTextCollection\PrimaryLanguage\Text"
            ' Index 0 is reserved for the primary language and tagged with language 0. Any
            ' languages from an earlier load are dropped here.
            ReDim ExternalTextCollection.Language(0)
            ExternalTextCollection.Language(0).xmllang = 0
            myNo = .XmlGetNumberOfElements(sIOLM, path_)
            ReDim Preserve ExternalTextCollection.Language(0).Text(-1)
            For myF = 0 To myNo - 1 Step 1
                ReDim Preserve ExternalTextCollection.Language(0).Text(myF)
                myhref = path_ & "(" & CStr(myF) & ")"
                ExternalTextCollection.Language(0).Text(myF).id = .XmlGetValue(sIOLM, myhref, "id")
                ExternalTextCollection.Language(0).Text(myF).value = .XmlGetValue(sIOLM, myhref, "value")
            Next

            path_ = "IOMaster\ExternalTextCollection\Language"
            myNo = .XmlGetNumberOfElements(sIOLM, path_)
            ' Runs from 1 to the number of Language elements, so array slot n holds XML element n
            ' - 1. For example, with two Language elements, slots 1 and 2 hold elements 0 and 1.
            ' Each xml:lang value must parse as an e_Language member.
            For myLangIndex = 1 To myNo
                ReDim Preserve ExternalTextCollection.Language(myLangIndex)
                myhref = path_ & "(" & CStr(myLangIndex - 1) & ")"
                ExternalTextCollection.Language(myLangIndex).xmllang = System.Enum.Parse(GetType(e_Language), .XmlGetValue(sIOLM, myhref, "xml:lang"))

                Dim myhref2 As String = myhref & "\Text"
                Dim NumberOfTextElements As Integer = .XmlGetNumberOfElements(sIOLM, myhref2)
                For myF = 0 To NumberOfTextElements - 1 Step 1
                    ReDim Preserve ExternalTextCollection.Language(myLangIndex).Text(myF)
                    Dim myhref3 As String = myhref2 & "(" & CStr(myF) & ")"
                    ExternalTextCollection.Language(myLangIndex).Text(myF).id = .XmlGetValue(sIOLM, myhref3, "id")
                    ExternalTextCollection.Language(myLangIndex).Text(myF).value = .XmlGetValue(sIOLM, myhref3, "value")
                Next

            Next
            ' The crc attribute is converted with Val, so a value that is not a plain decimal
            ' number is read only up to its first non-digit character, or becomes 0 if it starts
            ' with one.
            path_ = "IOMaster\Stamp"
            '+++ attribute "crc"
            Checker_CRC = Val(.XmlGetValue(sIOLM, path_, "crc"))
            Checker_Version = .XmlGetValue(sIOLM, path_ & "\Checker", "version")
        End With

        ' Any one definition with countMin different from countMax makes the whole master
        ' configurable. For example, countMin 0 and countMax 4 qualifies, while 2 and 2 does not.
        ConfigureableIOModules = False
        For i = 0 To IOModuleDefs.Length - 1
            If IOModuleDefs(i).countMin <> IOModuleDefs(i).countMax Then
                ConfigureableIOModules = True
            End If
        Next
        ' For a master with fixed counts, the module list is built right away using each
        ' definition's countMax. For a configurable master, IOModules is not rebuilt here.
        If Not ConfigureableIOModules Then
            GetIOModules()
        End If

        Return eLoadMasterDD_result.ok

' Reached for any runtime error after On Error was set, such as an enum parse failure or a byte
' overflow. Fields already assigned keep their new values.
err:
        Return eLoadMasterDD_result.DD_error
    End Function


    ''' <summary>
    ''' Resolves the device name id in the current language through the loaded text collection, so
    ''' LoadMasterDD must have run first.
    ''' </summary>
    Public Function GetDeviceName() As String
        GetDeviceName = xlib.GetInternationalText(DeviceIdentity.deviceNameId, vLanguage, ExternalTextCollection)
    End Function

    Public Function GetDeviceText() As String
        GetDeviceText = xlib.GetInternationalText(DeviceIdentity.deviceTextId, vLanguage, ExternalTextCollection)
    End Function

    ''' <summary>
    ''' Rebuilds IOModules from the definitions. Each definition produces N instances, where N is
    ''' NbOfModules if given and otherwise its countMax. The same N applies to every definition when
    ''' a count is passed. Instances of a definition that is not shown in the topology are not added
    ''' as separate modules. Their channels are appended to the last module instead, and that module
    ''' is renamed each time.
    ''' </summary>
    Public Sub GetIOModules(Optional ByVal NbOfModules As Integer = -1)
        ReDim IOModules(-1)
        For i = 0 To IOModuleDefs.Length - 1
            Dim N = NbOfModules
            If NbOfModules = -1 Then
                N = IOModuleDefs(i).countMax
            End If
            For j = 0 To N - 1
                ' A new module entry is created only for shown definitions or the very first
                ' instance overall. This makes sure there is a last module to append channels to.
                If IOModuleDefs(i).shownInTopology Or (i = 0 And j = 0) Then
                    ReDim Preserve IOModules(IOModules.Length)
                    IOModules(IOModules.Length - 1) = New clsIOModule
                End If
                ' Every template whose moduleId equals the definition's id is applied to the
                ' current instance. A definition without a matching template adds an empty module
                ' when shown.
                For k = 0 To IOModuleTypes.Length - 1
                    If IOModuleTypes(k).moduleId = IOModuleDefs(i).moduleId Then
                        ' Naming example: template "AB" with j = 2 gives "AB-2" for IncFrom0 and
                        ' "AB3" for IncFrom1. A lone definition on a non-configurable master drops
                        ' the id, giving "2" or "3".
                        Select Case IOModuleDefs(i).moduleNameMode
                            Case clsIOModuleDef.e_moduleNameMode.IncFrom0
                                If IOModuleDefs.Length = 1 And Not ConfigureableIOModules Then
                                    IOModules(IOModules.Length - 1).moduleName = j.ToString
                                Else
                                    IOModules(IOModules.Length - 1).moduleName = IOModuleTypes(k).moduleId & "-" & j.ToString
                                End If

                            Case clsIOModuleDef.e_moduleNameMode.IncFrom1
                                If IOModuleDefs.Length = 1 And Not ConfigureableIOModules Then
                                    IOModules(IOModules.Length - 1).moduleName = (j + 1).ToString
                                Else
                                    IOModules(IOModules.Length - 1).moduleName = IOModuleTypes(k).moduleId & (j + 1).ToString
                                End If
                            Case Else
                                IOModules(IOModules.Length - 1).moduleName = "###"
                        End Select
                        ' A newly created module gets a full copy of the template. Otherwise the
                        ' template's channels are appended to the module created earlier, with its
                        ' name just overwritten by this instance's name.
                        If IOModuleDefs(i).shownInTopology Or (i = 0 And j = 0) Then
                            IOModuleTypes(k).Copy(IOModules(IOModules.Length - 1).IOModuleType, IOModules(IOModules.Length - 1).moduleName)
                        Else
                            For m = 0 To IOModuleTypes(k).IOChannels.Length - 1
                                With IOModules(IOModules.Length - 1).IOModuleType
                                    'copy all channels
                                    ReDim Preserve .IOChannels(.IOChannels.Length)
                                    .IOChannels(.IOChannels.Length - 1) = New clsIOModuleType.clsIOChannel
                                    .IOChannels(.IOChannels.Length - 1).moduleName = IOModules(IOModules.Length - 1).moduleName
                                    ' Appended channel ids continue from the previous channel's id
                                    ' plus one, not from the template's id. For example, after ids
                                    ' 0 to 3 the next appended channels get 4, 5 and so on.
                                    .IOChannels(.IOChannels.Length - 1).id = .IOChannels(.IOChannels.Length - 2).id + 1
                                    .IOChannels(.IOChannels.Length - 1).physics = IOModuleTypes(k).IOChannels(m).physics
                                    .IOChannels(.IOChannels.Length - 1).pinName = IOModuleTypes(k).IOChannels(m).pinName
                                    .IOChannels(.IOChannels.Length - 1).portName = IOModuleTypes(k).IOChannels(m).portName
                                    ReDim .IOChannels(.IOChannels.Length - 1).IOFunction(IOModuleTypes(k).IOChannels(m).IOFunction.Length - 1)
                                    'copy all functions
                                    For f = 0 To IOModuleTypes(k).IOChannels(m).IOFunction.Length - 1
                                        .IOChannels(.IOChannels.Length - 1).IOFunction(f) = New clsIOModuleType.clsIOChannel.clsIOFunction
                                        .IOChannels(.IOChannels.Length - 1).IOFunction(f).mode = IOModuleTypes(k).IOChannels(m).IOFunction(f).mode
                                        .IOChannels(.IOChannels.Length - 1).IOFunction(f).modeDetails = IOModuleTypes(k).IOChannels(m).IOFunction(f).modeDetails
                                    Next
                                End With
                            Next
                        End If

                    End If
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Treats all modules' channels as one flat row list and maps a row number back to a module and
    ''' channel. With channel counts 4 and 8, row 6 skips the 4 rows of module 0 and gives module 1,
    ''' channel 2.
    ''' </summary>
    Public Function GetModuleChannelIndex(ByVal RowIndex As Integer) As clsModuleChannelIndex
        Dim i, x As Integer
        Dim CI As New clsModuleChannelIndex
        x = 0
        For i = 0 To IOModules.Length - 1
            If RowIndex < x + IOModules(i).IOModuleType.IOChannels.Length Then
                CI.ModuleIndex = i
                CI.ChannelIndex = RowIndex - x
                Return CI
            Else
                x = x + IOModules(i).IOModuleType.IOChannels.Length
            End If
        Next
        ' A row past the last channel, or any row when there are no modules, returns Nothing, so
        ' callers must check for it.
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds a key from fieldbus type name, vendor id and device id joined by underscores. For
    ''' example, type name T, vendor "26" and device "5" give "T_26_5".
    ''' </summary>
    Friend Function GetKey() As String
        GetKey = FieldbusInterface.type.ToString & "_" & _
                 DeviceIdentity.vendorId & "_" & _
                 DeviceIdentity.deviceId
    End Function

    ''' <summary>
    ''' Decides whether a device's profile can run on a master port's profile. Profile 1 and 2 ports
    ''' accept devices with profile 1 or 2, a profile 3 port accepts 3 or 1, profile 4 pairs only
    ''' with 4, and profile 5 pairs only with 5 when the technology strings are equal. Every other
    ''' pairing reaches the end of the function and returns the Boolean default, False.
    ''' </summary>
    Public Function CheckConnectivity(ByVal MPPhysics As clsIOLCommNetProfile, ByVal DevCNP As clsIOLCommNetProfile) As Boolean
        If MPPhysics.CommNetProfile = 1 And DevCNP.CommNetProfile = 1 Then Return True '"M1/R1"
        If MPPhysics.CommNetProfile = 1 And DevCNP.CommNetProfile = 2 Then Return True '"M2/R1"
        If MPPhysics.CommNetProfile = 3 And DevCNP.CommNetProfile = 3 Then Return True '"M3/R3"
        If MPPhysics.CommNetProfile = 3 And DevCNP.CommNetProfile = 1 Then Return True '"M3/R1"
        If MPPhysics.CommNetProfile = 2 And DevCNP.CommNetProfile = 2 Then Return True '"M2/R2"
        If MPPhysics.CommNetProfile = 2 And DevCNP.CommNetProfile = 1 Then Return True '"M2/R1"

        'ethernet
        If MPPhysics.CommNetProfile = 4 And DevCNP.CommNetProfile = 4 Then Return True
        'wireless
        If MPPhysics.CommNetProfile = 5 And DevCNP.CommNetProfile = 5 And
        MPPhysics.Technology = DevCNP.Technology Then Return True
    End Function

End Class
