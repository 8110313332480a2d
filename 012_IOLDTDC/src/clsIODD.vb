' Loads an IODD device description from an XML file into this class's public structure fields, and
' can later append languages from separate text documents. ReadIODD runs Checker.CheckCRC over the
' raw bytes, drops a UTF-8 byte order mark and takes the revision from the root namespace. It then
' walks the document section by section, passing backslash paths to xLib and growing arrays with
' ReDim Preserve. The Get… functions map attribute text to enums, and the ReadIODD… helpers fill
' nested datatypes, references, conditions and menu entries through ByRef arguments. Variables are
' read before process data and menus, because condition and safeItem marking look them up.
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports IOLDT_IODI
Imports IOLDT_C
Imports IOLDT_C.modCommNetProfile
Imports IOLDT_C.clsXML
Imports IOLDT_C.clsText
Imports IOLDT_C.modCommon
Imports System.Xml

''' <summary>
''' One instance holds the result of the last ReadIODD call. Most fields are overwritten as the new
''' file is parsed rather than cleared first. The exceptions are AssociatedFiles, the language array
''' and the direct parameter overlay. Values that the new file or the chosen branches do not reach
''' can therefore remain from an earlier read.
''' </summary>
Public Class clsIODD
    ''' <summary>
    ''' Starts with one empty slot. ReadIODD resets it to a single entry naming the description
    ''' file, and AddToAssociatedFiles appends one entry for each non-empty image name it is given.
    ''' </summary>
    Public AssociatedFiles(0) As s_AssociatedFiles
    ''' <summary>
    ''' Starts as IOLINK. ReadIODD may replace it with IOLINK_safety, IOLINK_wireless, IOLINK_FB or
    ''' Technology, each only when its bit is set in Custom.AddIn.C8.
    ''' </summary>
    Public IOLCommNetProfile As New clsIOLCommNetProfile(eIOLCommNetProfile.IOLINK, "")
    Public encoding As String
    Public xmlNameSpaces As String()
    ''' <summary>
    ''' Set only when ReadIODD runs with all = True; xsischemaLocation follows the same rule.
    ''' </summary>
    Public xmlnsxsi As String
    ''' <summary>
    ''' Read on every call. Its lower-cased value selects the revision, and any namespace other than
    ''' the two recognised ones ends ReadIODD with NoTyp.
    ''' </summary>
    Public xmlns As String
    Public xsischemaLocation As String
    Public DocumentInfo As s_DocumentInfo
    Public ProfileHeader As s_ProfileHeader
    Public ProfileBody As s_ProfileBody
    Public CommNetworkProfile As s_CommNetworkProfile
    ''' <summary>
    ''' Language slot 0 holds the primary language and slots 1 onward hold the further languages of
    ''' the description. ReadExternalTextDocument appends after whatever is already stored.
    ''' </summary>
    Public ExternalTextCollection As s_ExternalTextCollection
    ''' <summary>
    ''' crc is read on every call; the Checker name and version are read only when all is True.
    ''' </summary>
    Public Stamp As s_Stamp

#Region "Enumerations"

    ''' <summary>
    ''' Members mirror the xsi:type text of a connection. The hyphen of the M12 names is written as
    ''' an underscore because an identifier cannot contain one. GetConnectionTypeT does this mapping
    ''' and returns none for unmatched text.
    ''' </summary>
    Public Enum eConnectionTypeT
        none
        M5ConnectionT
        M8ConnectionT
        M12_4ConnectionT
        M12_5ConnectionT
        OtherConnectionT
        CableConnectionT
    End Enum

    ''' <summary>
    ''' GetDataTypeT converts xsi:type text with Enum.Parse, so member names must equal the
    ''' attribute text exactly, including case. Renaming a member breaks parsing of that type. none
    ''' is used when the attribute is missing or empty.
    ''' </summary>
    Public Enum eDataTypeT
        none
        RecordT
        ArrayT
        BooleanT
        UIntegerT
        IntegerT
        Float32T
        TimeSpanT
        TimeT
        StringT
        OctetStringT
        ProcessDataInUnionT
        ProcessDataOutUnionT
        ProcessDataUnionT
    End Enum

    ''' <summary>
    ''' Filled by GetEncoding from the exact text of the encoding attribute; none stands for a
    ''' missing or unrecognised value.
    ''' </summary>
    Public Enum eEncoding
        none
        UTF8
        USASCII
    End Enum

    ''' <summary>
    ''' Names equal the attribute text (rw, ro, wo) because GetAccessRights parses them with
    ''' Enum.Parse; none marks a missing attribute.
    ''' </summary>
    Public Enum eAccessRights
        none
        rw
        ro
        wo
    End Enum

    ''' <summary>
    ''' Tags each entry of a merged s_UIRef array with the element kind it came from, so readers
    ''' know which of its fields were filled.
    ''' </summary>
    Public Enum eUIRef
        UIVariableRef
        UIRecordItemRef
        MenuRef
    End Enum

    ''' <summary>
    ''' Member names are the colour codes as they appear in the color attribute, parsed by
    ''' Enum.Parse in GetWireColor; none marks a wire without a color attribute.
    ''' </summary>
    Public Enum eWireColor
        none
        BK
        BN
        RD
        OG
        YE
        GN
        BU
        VT
        GY
        WH
        PK
        GD
        TQ
        SR
    End Enum

    ''' <summary>
    ''' Numbered from 1, so the default value 0 of an unfilled field has no member name.
    ''' GetWireFunction assigns one of these for each wire it reads, using notDefined for missing or
    ''' unknown text.
    ''' </summary>
    Public Enum eWireFunction
        NC = 1
        Lplus = 2
        Lminus = 3
        P24 = 4
        N24 = 5
        Other = 6
        CQ = 7
        notDefined = 8
    End Enum
#End Region

#Region "Structures"

    ''' <summary>
    ''' Holds any datatype kind. ReadIODDDatatype fills only the members that belong to the kind
    ''' named in xsitype, so count and SimpleDatatype, for example, are set only when xsitype is
    ''' ArrayT.
    ''' </summary>
    Public Structure s_Datatype
        Public xsitype As eDataTypeT
        Public id As String
        Public Name As s_TextRef
        Public subindexAccessSupported As Boolean
        ''' <summary>
        ''' Element count of an ArrayT datatype; not set for other kinds.
        ''' </summary>
        Public count As Integer
        Public SimpleDatatype As s_SimpleDatatype
        Public DatatypeRef As s_DatatypeRef
        Public SingleValue() As s_SingleValue
        Public ValueRange() As s_ValueRange
        ''' <summary>
        ''' Filled for UIntegerT, IntegerT and RecordT. For a record it is the total width that
        ''' ReadIODDProcessDataIO uses to find the trailing bytes whose items get safeItem.
        ''' </summary>
        Public bitLength As Integer
        ''' <summary>
        ''' Filled for StringT and OctetStringT only.
        ''' </summary>
        Public fixedLength As Integer
        Public RecordItem() As s_RecordItem
        Public encoding As eEncoding

        ''' <summary>
        ''' Linear search by subindex that returns the array position of the first match, or -1 when
        ''' no item has that subindex. RecordItem must be allocated, which happens only for record
        ''' datatypes with RecordItem children. Example: items with subindexes 1, 2 and 5 and a
        ''' request for 5 give 2.
        ''' </summary>
        Public Function findRecordItem(ByVal subindex As UInt16) As Integer
            For i = 0 To RecordItem.Length - 1
                If RecordItem(i).subindex = subindex Then Return i
            Next
            Return -1
        End Function
    End Structure

    ''' <summary>
    ''' LastWriteTime is set only when AddToAssociatedFiles finds the file. For entries marked
    ''' NoFile, and for slot 0 written by ReadIODD, it stays at its default.
    ''' </summary>
    Public Structure s_AssociatedFiles
        Public Name As String
        Public LastWriteTime As DateTime
        Public errorcode As clsErr.Code
    End Structure

    Public Structure s_Checker
        Public Name As String
        Public version As String
    End Structure

    ''' <summary>
    ''' iolinkRevision comes from the iolinkRevision attribute of the profile element. It is
    ''' separate from IOLCommNetProfile.IOLRevision, which ReadIODD takes from the root namespace.
    ''' </summary>
    Public Structure s_CommNetworkProfile
        Public xsitype As String
        Public iolinkRevision As iIODI.eIOLRevision
        Public TransportLayers As s_TransportLayers
        Public Test As s_Test
    End Structure

    ''' <summary>
    ''' ReadIODDCondition treats subindex 0 as a condition on the whole variable and records any
    ''' nonzero subindex in the target variable's _ConditionSubindex list.
    ''' </summary>
    Public Structure s_Condition
        Public variableId As String
        Public subindex As Byte
        Public value As String
    End Structure

    ''' <summary>
    ''' Always nine wire slots; a wire absent from the file is filled with color none and function
    ''' notDefined. ProductRef holds the productId attributes of the ProductRef children and stays
    ''' unallocated when there are none.
    ''' </summary>
    Public Structure s_Connection
        Public ConnectionTypeT As eConnectionTypeT
        Public ProductRef() As String
        Public ConnectionSymbol As String
        ''' <summary>
        ''' Loaded only when ConnectionSymbol is not empty.
        ''' </summary>
        Public ConnectionSymbolImg As Image
        Public Description As s_TextRef
        Public Wire1 As s_Wire
        Public Wire2 As s_Wire
        Public Wire3 As s_Wire
        Public Wire4 As s_Wire
        Public Wire5 As s_Wire
        Public Wire6 As s_Wire
        Public Wire7 As s_Wire
        Public Wire8 As s_Wire
        Public Wire9 As s_Wire
    End Structure

    Public Structure s_DatatypeRef
        Public datatypeId As String
    End Structure

    ''' <summary>
    ''' Arrays here are grown element by element during reading. They stay unallocated when the file
    ''' has no such elements and no earlier read filled them.
    ''' </summary>
    Public Structure s_DeviceFunction
        Public Features As s_Features
        Public DatatypeCollection() As s_Datatype
        Public VariableCollection As s_VariableCollection
        Public ProcessDataCollection() As s_ProcessData
        Public ErrorTypeCollection As s_ErrorTypeCollection
        Public EventCollection As s_EventCollection
        Public UserInterface As s_UserInterface
    End Structure

    Public Structure s_DeviceIdentity
        Public vendorId As Integer
        Public vendorName As String
        Public deviceId As Integer
        Public VendorText As s_TextRef
        Public VendorUrl As s_TextRef
        Public VendorLogo As String
        ''' <summary>
        ''' Loaded only when ReadIODD runs with all = True.
        ''' </summary>
        Public VendorLogoImg As Image
        Public DeviceFamily As s_TextRef
        Public DeviceName As s_TextRef
        Public DeviceVariantCollection() As s_DeviceVariant
    End Structure

    ''' <summary>
    ''' deviceSymbolImg and deviceIconImg are loaded on every call, even when all is False.
    ''' productId and the two revisions are read only with all.
    ''' </summary>
    Public Structure s_DeviceVariant
        Public productId As String
        Public hardwareRevision As String
        Public firmwareRevision As String
        Public deviceSymbol As String
        Public deviceSymbolImg As Image
        Public deviceIcon As String
        Public deviceIconImg As Image
        Public Name As s_TextRef
        Public Description As s_TextRef
    End Structure

    Public Structure s_DocumentInfo
        Public version As String
        Public releaseDate As String
        Public copyright As String
    End Structure

    Public Structure s_ErrorType
        Public additionalCode As UInt32
        Public Name As s_TextRef
        Public Description As s_TextRef
    End Structure

    Public Structure s_ErrorTypeCollection
        Public ErrorType() As s_ErrorType
        Public StdErrorTypeRef() As s_StdErrorTypeRef
    End Structure

    Public Structure s_Event
        Public code As UInt32
        Public type As String
        Public mode As String
        Public Name As s_TextRef
        Public Description As s_TextRef
        Public UIRef() As s_UIRef
        Public VariableRef() As s_UIVariableRef
    End Structure

    Public Structure s_EventCollection
        Public _Event() As s_Event
        Public StdEventRef() As s_StdEventRef
    End Structure

    Public Structure s_EventTrigger
        Public appearValue As Byte
        Public disappearValue As Byte
    End Structure

    Public Structure s_Features
        Public blockParameter As Boolean
        Public dataStorage As Boolean
        Public SupportedAccessLocks As s_SupportedAccessLocks
        Public profileCharacteristic As String
    End Structure

    Public Structure s_ISO15745Reference
        Public ISO15745Part As Integer
        Public ISO15745Edition As Integer
        Public ProfileTechnology As String
    End Structure

    ''' <summary>
    ''' Each ref kind is stored twice. VariableRef, MenuRef and RecordItemRef keep them by kind in
    ''' document order. UIRef holds all three kinds merged, sorted together by Zeile and Spalte in
    ''' ReadIODDUIRefs.
    ''' </summary>
    Public Structure s_Menu
        Public id As String
        Public Name As s_TextRef
        Public UIRef() As s_UIRef
        Public VariableRef() As s_UIVariableRef
        Public MenuRef() As s_MenuRef
        Public RecordItemRef() As s_UIRecordItemRef
    End Structure

    Public Structure s_MenuRef
        Public menuId As String
        Public Condition As s_Condition
    End Structure

    Public Structure s_MenuSet
        Public identificationMenuId As String
        Public parameterMenuId As String
        Public observationMenuId As String
        Public diagnosisMenuId As String
    End Structure

    ''' <summary>
    ''' baudrate holds the baudrate attribute for a V10 description and the bitrate attribute
    ''' otherwise.
    ''' </summary>
    Public Structure s_PhysicalLayer
        Public physics As String
        Public baudrate As String
        Public minCycleTime As String
        Public sioSupported As Boolean
        Public Connection() As s_Connection
        ''' <summary>
        ''' Filled through Val; a value above 255 cannot be stored in a Byte and makes the
        ''' assignment throw.
        ''' </summary>
        Public mSequenceCapability As Byte
    End Structure

    Public Structure s_ProcessData
        Public id As String
        Public Condition As s_Condition
        Public ProcessDataIn As s_ProcessDataIO
        Public ProcessDataOut As s_ProcessDataIO
    End Structure

    ''' <summary>
    ''' Datatype and DatatypeRef come from child elements. bitLength is the attribute of the
    ''' ProcessDataIn or ProcessDataOut element itself and can differ from Datatype.bitLength.
    ''' </summary>
    Public Structure s_ProcessDataIO
        Public id As String
        Public Datatype As s_Datatype
        Public DatatypeRef As s_DatatypeRef
        Public bitLength As Integer
        Public Name As s_TextRef
    End Structure

    Public Structure s_ProcessDataInfo
        Public gradient As String
        Public offset As String
        Public unitCode As String
        Public displayFormat As String
    End Structure

    Public Structure s_ProcessDataRecordItemInfo
        Public gradient As String
        Public offset As String
        Public unitCode As String
        Public displayFormat As String
        ''' <summary>
        ''' Kept as the attribute text, unlike the Byte subindex of s_RecordItem.
        ''' </summary>
        Public subindex As String
    End Structure

    Public Structure s_ProcessDataRef
        Public processDataId As String
        Public ProcessDataInfo As s_ProcessDataInfo
        Public ProcessDataRecordItemInfo() As s_ProcessDataRecordItemInfo
    End Structure

    Public Structure s_ProfileBody
        Public DeviceIdentity As s_DeviceIdentity
        Public DeviceFunction As s_DeviceFunction
    End Structure

    Public Structure s_ProfileHeader
        Public ProfileIdentification As String
        Public ProfileRevision As String
        Public ProfileName As String
        Public ProfileSource As String
        Public ProfileClassID As String
        Public ISO15745Reference As s_ISO15745Reference
    End Structure

    ''' <summary>
    ''' bitOffset is kept as text and converted with Val when compared. safeItem is not read from
    ''' the file; ReadIODDProcessDataIO sets it.
    ''' </summary>
    Public Structure s_RecordItem
        Public subindex As Byte
        Public bitOffset As String
        Public accessRightRestriction As eAccessRights
        Public SimpleDatatype As s_SimpleDatatype
        Public DatatypeRef As s_DatatypeRef
        Public Name As s_TextRef
        Public Description As s_TextRef
        Public safeItem As Boolean
    End Structure

    Public Structure s_RecordItemInfo
        Public subindex As Byte
        Public defaultValue As String
        Public modifiesOtherVariables As Boolean
        Public excludedFromDataStorage As Boolean
    End Structure

    ''' <summary>
    ''' Same fields as s_Datatype without the record and array members. Used for the element type of
    ''' arrays and record items.
    ''' </summary>
    Public Structure s_SimpleDatatype
        Public xsitype As eDataTypeT
        Public id As String
        Public Name As s_TextRef
        Public SingleValue() As s_SingleValue
        Public ValueRange() As s_ValueRange
        Public bitLength As Integer
        Public fixedLength As Integer
        Public encoding As eEncoding
    End Structure

    Public Structure s_SingleValue
        Public Name As s_TextRef
        Public value As String
    End Structure

    Public Structure s_Stamp
        Public crc As UInt32
        Public Checker As s_Checker
    End Structure

    Public Structure s_StdErrorTypeRef
        Public additionalCode As UInt32
    End Structure

    Public Structure s_StdEventRef
        Public code As UInt32
    End Structure

    Public Structure s_StdRecordItemRef
        Public subindex As Byte
        Public defaultValue As String
        Public StdSingleValueRef() As s_StdSingleValueRef
        Public StdValueRangeRef() As s_StdValueRangeRef
        Public SingleValue() As s_SingleValue
        Public ValueRange() As s_ValueRange
    End Structure

    Public Structure s_StdSingleValueRef
        Public value As String
    End Structure

    Public Structure s_StdValueRangeRef
        Public lowerValue As String
        Public upperValue As String
    End Structure

    ''' <summary>
    ''' The two underscore fields are not read from the file; ReadIODDCondition sets them when a
    ''' condition names this id.
    ''' </summary>
    Public Structure s_StdVariableRef
        Public id As String
        Public defaultValue As String
        Public fixedLengthRestriction As String
        Public excludedFromDataStorage As Boolean
        Public StdSingleValueRef() As s_StdSingleValueRef
        Public StdValueRangeRef() As s_StdValueRangeRef
        Public SingleValue() As s_SingleValue
        Public ValueRange() As s_ValueRange
        Public StdRecordItemRef() As s_StdRecordItemRef
        Public _IsCondition As Boolean
        Public _ConditionSubindex() As Integer
    End Structure

    Public Structure s_SupportedAccessLocks
        Public localUserInterface As Boolean
        Public dataStorage As Boolean
        Public parameter As Boolean
        Public localParameterization As Boolean
    End Structure

    Public Structure s_Test
        Public Config1 As s_Test_Config123
        Public Config2 As s_Test_Config123
        Public Config3 As s_Test_Config123
        Public Config7 As s_Test_Config7
    End Structure

    Public Structure s_Test_Config123
        Public index As UInt16
        Public testValue As String
    End Structure

    Public Structure s_Test_Config7
        Public index As UInt16
        Public EventTrigger() As s_EventTrigger
    End Structure

    Public Structure s_TextRef
        Public textId As String
    End Structure

    Public Structure s_TransportLayers
        Public PhysicalLayer As s_PhysicalLayer
    End Structure

    Public Structure s_UIRecordItemRef
        Public gradient As String
        Public offset As String
        Public unitCode As String
        Public accessRightRestriction As eAccessRights
        Public displayFormat As String
        Public buttonValue As String
        Public variableId As String
        Public subindex As Byte
    End Structure

    ''' <summary>
    ''' One entry type for VariableRef, RecordItemRef and MenuRef elements, where type tells which
    ''' fields were filled. Zeile and Spalte come from xLib.GLC and serve in ReadIODDUIRefs as the
    ''' sort key.
    ''' </summary>
    Public Structure s_UIRef
        Public type As eUIRef
        Public gradient As String
        Public offset As String
        Public unitCode As String
        Public accessRightRestriction As eAccessRights
        Public displayFormat As String
        Public buttonValue As String
        Public variableId As String
        Public subindex As Byte
        Public menuId As String
        Public Condition As s_Condition
        Public Zeile As Integer
        Public Spalte As Integer
    End Structure

    Public Structure s_UIVariableRef
        Public gradient As String
        Public offset As String
        Public unitCode As String
        Public accessRightRestriction As eAccessRights
        Public displayFormat As String
        Public buttonValue As String
        Public variableId As String
    End Structure

    Public Structure s_UserInterface
        Public ProcessDataRefCollection() As s_ProcessDataRef
        Public MenuCollection() As s_Menu
        Public ObserverRoleMenuSet As s_MenuSet
        Public MaintenanceRoleMenuSet As s_MenuSet
        Public SpecialistRoleMenuSet As s_MenuSet
    End Structure

    Public Structure s_ValueRange
        Public Name As s_TextRef
        Public upperValue As String
        Public lowerValue As String
    End Structure

    ''' <summary>
    ''' Used for entries of VariableCollection.Variable and for the single DirectParameterOverlay.
    ''' _IsCondition and _ConditionSubindex are set by ReadIODDCondition, not read from the file.
    ''' </summary>
    Public Structure s_Variable
        Public id As String
        ''' <summary>
        ''' UInt16 filled through Val; a value above 65535 makes the assignment throw.
        ''' </summary>
        Public index As UInt16
        Public accessRights As eAccessRights
        Public defaultValue As String
        Public dynamic As Boolean
        Public modifiesOtherVariables As Boolean
        Public excludedFromDataStorage As Boolean
        Public mandatory As Boolean
        Public Datatype As s_Datatype
        Public DatatypeRef As s_DatatypeRef
        Public RecordItemInfo() As s_RecordItemInfo
        Public Name As s_TextRef
        Public Description As s_TextRef
        Public _IsCondition As Boolean
        Public _ConditionSubindex() As Integer
    End Structure

    ''' <summary>
    ''' DirectParameterOverlay is one structure. It is filled only when the file has exactly one
    ''' matching element and is reset to defaults otherwise.
    ''' </summary>
    Public Structure s_VariableCollection
        Public StdVariableRef() As s_StdVariableRef
        Public DirectParameterOverlay As s_Variable
        Public Variable() As s_Variable
    End Structure

    Public Structure s_Wire
        Public color As eWireColor
        Public wireFunction As eWireFunction
        Public Name As s_TextRef
    End Structure
#End Region

#Region "Property Methods"
    ''' <summary>
    ''' Compares the encoding attribute text exactly. "UTF-8" gives UTF8, while a lower-case "utf-8"
    ''' or a missing attribute gives none.
    ''' </summary>
    Public Function GetEncoding(ByRef sIODD As String, Path As String, Attr As String) As eEncoding
        Dim EncodingValue As String = xLib.XmlGetValue(sIODD, Path, Attr)
        Select Case EncodingValue
            Case "UTF-8"
                Return eEncoding.UTF8
            Case "US-ASCII"
                Return eEncoding.USASCII
            Case Else
                Return eEncoding.none
        End Select
    End Function

    ''' <summary>
    ''' Returns none for a missing or empty attribute. Otherwise the text goes to Enum.Parse, which
    ''' is case-sensitive by default and throws ArgumentException for text that is no eDataTypeT
    ''' name, so an unknown type stops the whole read. Example: "RecordT" gives eDataTypeT.RecordT.
    ''' XmlGetValue is called twice, once for the test and once for the parse.
    ''' </summary>
    Public Function GetDataTypeT(ByRef sIODD As String, Path As String, Attr As String) As eDataTypeT
        Dim A As eDataTypeT = eDataTypeT.none
        If xLib.XmlGetValue(sIODD, Path, Attr) <> "" Then A = [Enum].Parse(GetType(eDataTypeT), xLib.XmlGetValue(sIODD, Path, Attr))
        Return A
    End Function

    ''' <summary>
    ''' Same pattern as GetDataTypeT: empty gives none, "ro" gives eAccessRights.ro, and text
    ''' outside the enum names throws from Enum.Parse.
    ''' </summary>
    Public Function GetAccessRights(ByRef sIODD As String, Path As String, Attr As String) As eAccessRights
        Dim A As eAccessRights = eAccessRights.none
        If xLib.XmlGetValue(sIODD, Path, Attr) <> "" Then A = [Enum].Parse(GetType(eAccessRights), xLib.XmlGetValue(sIODD, Path, Attr))
        Return A
    End Function

    ''' <summary>
    ''' Reads the fixed attribute color of the wire element at Path. Empty gives none, and an
    ''' unknown code throws from Enum.Parse.
    ''' </summary>
    Public Function GetWireColor(ByRef sIODD As String, Path As String) As eWireColor
        Dim A As eWireColor = eWireColor.none
        If xLib.XmlGetValue(sIODD, Path, "color") <> "" Then A = [Enum].Parse(GetType(eWireColor), xLib.XmlGetValue(sIODD, Path, "color"))
        Return A
    End Function

    ''' <summary>
    ''' Maps the function attribute text by exact comparison. The symbolic forms L+, L- and C/Q,
    ''' which cannot be identifiers, become Lplus, Lminus and CQ. A missing attribute or any other
    ''' text gives notDefined.
    ''' </summary>
    Public Function GetWireFunction(ByRef sIODD As String, Path As String) As eWireFunction
        Dim A As String = xLib.XmlGetValue(sIODD, Path, "function")
        Select Case A
            Case "NC"
                Return eWireFunction.NC
            Case "L+"
                Return eWireFunction.Lplus
            Case "L-"
                Return eWireFunction.Lminus
            Case "P24"
                Return eWireFunction.P24
            Case "N24"
                Return eWireFunction.N24
            Case "Other"
                Return eWireFunction.Other
            Case "C/Q"
                Return eWireFunction.CQ
            Case Else
                Return eWireFunction.notDefined
        End Select
    End Function

    ''' <summary>
    ''' Reads xsi:type of the connection element. "M12-4ConnectionT" becomes M12_4ConnectionT, and
    ''' unmatched or missing text gives none.
    ''' </summary>
    Public Function GetConnectionTypeT(ByRef sIODD As String, Path As String) As eConnectionTypeT
        Dim A As String = xLib.XmlGetValue(sIODD, Path, "xsi:type")
        Select Case A
            Case "M5ConnectionT"
                Return eConnectionTypeT.M5ConnectionT
            Case "M8ConnectionT"
                Return eConnectionTypeT.M8ConnectionT
            Case "M12-4ConnectionT"
                Return eConnectionTypeT.M12_4ConnectionT
            Case "M12-5ConnectionT"
                Return eConnectionTypeT.M12_5ConnectionT
            Case "OtherConnectionT"
                Return eConnectionTypeT.OtherConnectionT
            Case "CableConnectionT"
                Return eConnectionTypeT.CableConnectionT
            Case Else
                Return eConnectionTypeT.none
        End Select
    End Function
#End Region

    ''' <summary>
    ''' Switches IOLCommNetProfile based on two variables taken in document order. A variable with
    ''' index &amp;H3E80 and default value "CommNetProfile" arms VSCNP. A later variable with index
    ''' &amp;H3E81 then names the profile in its defaultValue. VSCNP is ByRef, so the armed state
    ''' carries across the caller's loop. If &amp;H3E81 comes before &amp;H3E80, nothing changes.
    ''' Every switch also needs its bit set in Custom.AddIn.C8.
    ''' </summary>
    Private Sub CheckVendorSpecificCommunicationProfile(index As Integer, defaultlevel As String, ByRef VSCNP As Boolean)
        If index = &H3E80 Then
            If defaultlevel = "CommNetProfile" Then
                VSCNP = True
            Else
                ' Any other default value at &H3E80 disarms the flag again, so only the most
                ' recent &H3E80 variable before a &H3E81 variable decides.
                VSCNP = False
            End If
        End If
        ' One variable cannot carry both indexes, so arming and selection always come from two
        ' different calls.
        If (index = &H3E81) And VSCNP Then
            Select Case defaultlevel
                Case "IO-Link wireless"
                    If (Custom.AddIn.C8 And Custom.AddIn.CustomFeatureWireless) > 0 Then IOLCommNetProfile = New clsIOLCommNetProfile(eIOLCommNetProfile.IOLINK_wireless, "")
                Case "IO-Link function block"
                    If (Custom.AddIn.C8 And Custom.AddIn.CustomFunctionBlock) > 0 Then IOLCommNetProfile = New clsIOLCommNetProfile(eIOLCommNetProfile.IOLINK_FB, "")
                Case Else
                    ' Any other text selects Technology and passes the text itself as the second
                    ' argument; an empty default value at &H3E81 also lands here.
                    If (Custom.AddIn.C8 And Custom.AddIn.CustomTechnologyInterfaces) > 0 Then IOLCommNetProfile = New clsIOLCommNetProfile(eIOLCommNetProfile.Technology, defaultlevel)
            End Select
        End If
    End Sub

#Region "IODD-File"
    ''' <summary>
    ''' Reads IODD-file
    ''' </summary>
    ''' <param name="IODDFileName">Path of IODD-File</param>
    ''' <param name="all">if "True" all values will be read, if "False" only important ones</param>
    Public Function ReadIODD(ByVal IODDFileName As String, all As Boolean) As clsErr.Code
        Dim i As Integer
        Dim Path As String

        ' Checked first, so a missing file returns NoFile before any field of the instance
        ' changes.
        If Not My.Computer.FileSystem.FileExists(IODDFileName) Then Return clsErr.Code.NoFile

        ' The raw bytes are kept because the CRC check below works on them before any decoding.
        Dim bLF() As Byte = My.Computer.FileSystem.ReadAllBytes(IODDFileName)

        Dim CRCIODD As UInt32 = 0
        ' CRCIODD starts at zero and goes to Checker.CheckCRC with the bytes. Any result other
        ' than NoError returns WrongCRC, again before any field is touched.
        If Checker.CheckCRC(bLF, CRCIODD) <> clsErr.Code.NoError Then Return clsErr.Code.WrongCRC

        Dim utf8 As New UTF8Encoding()
        ' The whole file becomes one string that every later xLib call receives again with a
        ' different path.
        Dim sIODD As String = utf8.GetString(bLF)

        ' Kontrolle, ob eingelesener Inhalt einen oder mehrere Buchstaben enthält
        If sIODD.Length < 3 Then Return clsErr.Code.NotValide

        ' Kontrolle, ob Datei mit Byte Order Mark beginnt (EF BB BF). Wenn ja, dann erstes Zeichen entfernen
        If bLF(0) = &HEF And bLF(1) = &HBB And bLF(2) = &HBF Then
            ' UTF8Encoding.GetString keeps a byte order mark as the character U+FEFF. Mid is
            ' 1-based, so starting at position 2 drops exactly that character. The length test
            ' above guarantees at least three bytes for the index reads in the condition.
            sIODD = Mid(sIODD, 2)
        End If

        ' ReDim without Preserve discards entries from an earlier read. Slot 0 then names the
        ' description file with NoError and no LastWriteTime.
        ReDim AssociatedFiles(0)
        AssociatedFiles(0).Name = GetFile(IODDFileName)
        AssociatedFiles(0).errorcode = clsErr.Code.NoError

        Path = "IODevice"
        If all Then xmlnsxsi = xLib.XmlGetValue(sIODD, Path, "xmlns:xsi")
        xmlns = xLib.XmlGetValue(sIODD, Path, "xmlns")
        ' Both sides are lower-cased, so the namespace match ignores case. Only the two namespace
        ' values below are accepted. Any other, including a missing xmlns, returns NoTyp after
        ' xmlnsxsi may already have been set.
        Select Case LCase(xmlns)
            Case LCase("http://www.io-link.com/IODD/2009/11")
                ' The V10 revision set here switches later reads to older element and attribute
                ' names. These are ProductName and ProductText, StdDirectParameterRef, baudrate,
                ' and a buttonValue held on VariableRef itself in menus.
                IOLCommNetProfile.IOLRevision = iIODI.eIOLRevision.V10
            Case LCase("http://www.io-link.com/IODD/2010/10")
                IOLCommNetProfile.IOLRevision = iIODI.eIOLRevision.V11
            Case Else
                Return clsErr.Code.NoTyp
        End Select
        If all Then xsischemaLocation = xLib.XmlGetValue(sIODD, Path, "xsi:schemaLocation")

        Path = "IODevice\DocumentInfo"
        ' Document Info
        DocumentInfo.releaseDate = xLib.XmlGetValue(sIODD, Path, "releaseDate")
        If all Then
            DocumentInfo.version = xLib.XmlGetValue(sIODD, Path, "version")
            DocumentInfo.copyright = xLib.XmlGetValue(sIODD, Path, "copyright")
        End If
        If all Then
            ' Profile Header
            Path = "IODevice\ProfileHeader"
            ' These header items are read with an empty attribute name, as they carry their value
            ' as element content.
            ProfileHeader.ProfileIdentification = xLib.XmlGetValue(sIODD, Path & "\ProfileIdentification", "")
            ProfileHeader.ProfileRevision = xLib.XmlGetValue(sIODD, Path & "\ProfileRevision", "")
            ProfileHeader.ProfileName = xLib.XmlGetValue(sIODD, Path & "\ProfileName", "")
            ProfileHeader.ProfileSource = xLib.XmlGetValue(sIODD, Path & "\ProfileSource", "")
            ProfileHeader.ProfileClassID = xLib.XmlGetValue(sIODD, Path & "\ProfileClassID", "")

            Path = "IODevice\ProfileHeader\ISO15745Reference"
            ' Val returns a Double that is converted to Integer. An empty or non-numeric text
            ' gives 0, and a fractional text such as "2.5" is rounded to even, giving 2.
            ProfileHeader.ISO15745Reference.ISO15745Part = Val(xLib.XmlGetValue(sIODD, Path & "\ISO15745Part", ""))
            ProfileHeader.ISO15745Reference.ISO15745Edition = Val(xLib.XmlGetValue(sIODD, Path & "\ISO15745Edition", ""))
            ProfileHeader.ISO15745Reference.ProfileTechnology = xLib.XmlGetValue(sIODD, Path & "\ProfileTechnology", "")
        End If

        ' Profile Body
        ' Device Identity
        Path = "IODevice\ProfileBody\DeviceIdentity"
        ' vendorId, vendorName and deviceId are read on every call, so a minimal read still
        ' identifies the device.
        ProfileBody.DeviceIdentity.vendorId = Val(xLib.XmlGetValue(sIODD, Path, "vendorId"))
        ProfileBody.DeviceIdentity.vendorName = xLib.XmlGetValue(sIODD, Path, "vendorName")
        ProfileBody.DeviceIdentity.deviceId = Val(xLib.XmlGetValue(sIODD, Path, "deviceId"))
        If all Then ProfileBody.DeviceIdentity.VendorText.textId = xLib.XmlGetValue(sIODD, Path & "\VendorText", "textId")
        If all Then ProfileBody.DeviceIdentity.VendorUrl.textId = xLib.XmlGetValue(sIODD, Path & "\VendorUrl", "textId")
        ' The logo name passes through xLib.XMLTrim before it is stored and registered.
        ProfileBody.DeviceIdentity.VendorLogo = xLib.XMLTrim(xLib.XmlGetValue(sIODD, Path & "\VendorLogo", "name"))
        ' AddToAssociatedFiles ignores an empty name, so a description without a logo adds no
        ' entry.
        AddToAssociatedFiles(ProfileBody.DeviceIdentity.VendorLogo, AssociatedFiles, clsErr.Code.NoError)
        ' The image is loaded from the path GetPathWithSlash builds from the description file
        ' name. AddToAssociatedFiles checks existence under vPathToDevices, so the two use
        ' separate bases.
        If all Then ProfileBody.DeviceIdentity.VendorLogoImg = LoadImage(GetPathWithSlash(IODDFileName) & ProfileBody.DeviceIdentity.VendorLogo)
        ProfileBody.DeviceIdentity.DeviceFamily.textId = xLib.XmlGetValue(sIODD, Path & "\DeviceFamily", "textId")
        ProfileBody.DeviceIdentity.DeviceName.textId = xLib.XmlGetValue(sIODD, Path & "\DeviceName", "textId")

        ' Device Variant
        Path = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant"
        ' The count comes first, then each element is addressed by a 0-based index in parentheses,
        ' e.g. DeviceVariant(2) for the third variant.
        Dim iVC As Integer = xLib.XmlGetNumberOfElements(sIODD, Path)
        For i = 0 To iVC - 1
            ' ReDim Preserve grows the array by one per element and keeps entries already filled
            ' in this loop.
            ReDim Preserve ProfileBody.DeviceIdentity.DeviceVariantCollection(i)
            With ProfileBody.DeviceIdentity.DeviceVariantCollection(i)
                Path = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant(" & i & ")"
                If all Then .productId = xLib.XmlGetValue(sIODD, Path, "productId")
                If all Then .hardwareRevision = xLib.XmlGetValue(sIODD, Path, "hardwareRevision")
                If all Then .firmwareRevision = xLib.XmlGetValue(sIODD, Path, "firmwareRevision")
                .deviceSymbol = xLib.XMLTrim(xLib.XmlGetValue(sIODD, Path, "deviceSymbol"))
                AddToAssociatedFiles(.deviceSymbol, AssociatedFiles, clsErr.Code.NoError)
                ' Symbol and icon images are loaded on every call, unlike the vendor logo.
                .deviceSymbolImg = LoadImage(GetPathWithSlash(IODDFileName) & .deviceSymbol)
                .deviceIcon = xLib.XMLTrim(xLib.XmlGetValue(sIODD, Path, "deviceIcon"))
                AddToAssociatedFiles(.deviceIcon, AssociatedFiles, clsErr.Code.NoError)
                .deviceIconImg = LoadImage(GetPathWithSlash(IODDFileName) & .deviceIcon)
                ' V10 descriptions name these children ProductName and ProductText; later
                ' revisions use Name and Description.
                If IOLCommNetProfile.IOLRevision = iIODI.eIOLRevision.V10 Then
                    .Name.textId = xLib.XmlGetValue(sIODD, Path & "\ProductName", "textId")
                    .Description.textId = xLib.XmlGetValue(sIODD, Path & "\ProductText", "textId")
                Else
                    .Name.textId = xLib.XmlGetValue(sIODD, Path & "\Name", "textId")
                    .Description.textId = xLib.XmlGetValue(sIODD, Path & "\Description", "textId")
                End If
            End With
        Next i

        ' Device Function
        ' Features
        Path = "IODevice\ProfileBody\DeviceFunction\Features"
        ProfileBody.DeviceFunction.Features.profileCharacteristic = xLib.XmlGetValue(sIODD, Path, "profileCharacteristic")
        ' The Safety profile is chosen when profileCharacteristic contains "32800" anywhere as a
        ' substring, and only if the matching feature bit is set in Custom.AddIn.C8. It must be decided
        ' here, before the process data are read, because the safeItem marking depends on it.
        If InStr(ProfileBody.DeviceFunction.Features.profileCharacteristic, "32800") > 0 Then
            If (Custom.AddIn.C8 And Custom.AddIn.CustomFeatureSafety) > 0 Then IOLCommNetProfile = New clsIOLCommNetProfile(eIOLCommNetProfile.IOLINK_safety, "")
        End If

        If all Then
            Path = "IODevice\ProfileBody\DeviceFunction\Features"
            ' These flags and the access locks below all pass False as StrToBool's second
            ' argument.
            ProfileBody.DeviceFunction.Features.blockParameter = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "blockParameter"), False)
            ProfileBody.DeviceFunction.Features.dataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "dataStorage"), False)

            Path = "IODevice\ProfileBody\DeviceFunction\Features\SupportedAccessLocks"
            ProfileBody.DeviceFunction.Features.SupportedAccessLocks.dataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "dataStorage"), False)
            ProfileBody.DeviceFunction.Features.SupportedAccessLocks.localParameterization = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "localParameterization"), False)
            ProfileBody.DeviceFunction.Features.SupportedAccessLocks.localUserInterface = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "localUserInterface"), False)
            ProfileBody.DeviceFunction.Features.SupportedAccessLocks.parameter = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "parameter"), False)


            ' Datatype
            Path = "IODevice\ProfileBody\DeviceFunction\DatatypeCollection\Datatype"
            ' Datatypes are read only with all. Each element is filled in place through
            ' ReadIODDDatatype, which receives the array slot ByRef.
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                ReDim Preserve ProfileBody.DeviceFunction.DatatypeCollection(i)
                Path = "IODevice\ProfileBody\DeviceFunction\DatatypeCollection\Datatype(" & i & ")"
                ReadIODDDatatype(sIODD, Path, ProfileBody.DeviceFunction.DatatypeCollection(i))
            Next i

            ' StdVariableRefs
            Path = "IODevice\ProfileBody\DeviceFunction\VariableCollection\StdVariableRef"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)
                Dim ss As Integer = i
                Path = "IODevice\ProfileBody\DeviceFunction\VariableCollection\StdVariableRef(" & i & ")"
                ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ss).id = xLib.XmlGetValue(sIODD, Path, "id")
                ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ss).defaultValue = xLib.XmlGetValue(sIODD, Path, "defaultValue")
                ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ss).fixedLengthRestriction = xLib.XmlGetValue(sIODD, Path, "fixedLengthRestriction")
                ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ss).excludedFromDataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "excludedFromDataStorage"), False)

                ' Each helper appends into its own array and leaves it untouched when the
                ' StdVariableRef has no children of that kind.
                ReadIODDStdSingleValueRefs(sIODD, Path, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ss).StdSingleValueRef)
                ReadIODDStdValueRangeRefs(sIODD, Path, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ss).StdValueRangeRef)
                ReadIODDSingleValues(sIODD, Path, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ss).SingleValue)
                ReadIODDValueRanges(sIODD, Path, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ss).ValueRange)
                ReadIODDStdRecordItemRefs(sIODD, Path, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ss).StdRecordItemRef)
            Next i

            ' DirectParameter Overlay
            If IOLCommNetProfile.IOLRevision = iIODI.eIOLRevision.V10 Then
                Path = "IODevice\ProfileBody\DeviceFunction\VariableCollection\StdDirectParameterRef"
            Else
                Path = "IODevice\ProfileBody\DeviceFunction\VariableCollection\DirectParameterOverlay"
            End If
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            ' Exactly one element is required; zero or several reset the overlay to its defaults
            ' in the Else branch.
            If iVC = 1 Then
                With ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay
                    ' index and mandatory are fixed values here, not read from the file.
                    .index = 1
                    .mandatory = False
                    .id = xLib.XmlGetValue(sIODD, Path, "id")
                    .defaultValue = xLib.XmlGetValue(sIODD, Path, "defaultValue")
                    .accessRights = GetAccessRights(sIODD, Path, "accessRights")
                    .dynamic = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "dynamic"), False)
                    .excludedFromDataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "excludedFromDataStorage"), False)
                    .modifiesOtherVariables = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "modifiesOtherVariables"), False)
                    .Name.textId = xLib.XmlGetValue(sIODD, Path & "\Name", "textId")
                    ReadIODDDatatype(sIODD, Path & "\Datatype", .Datatype)
                    ReadIODDDatatypeRef(sIODD, Path, .DatatypeRef)
                    ' ReadIODDRecordItemInfo receives the full RecordItemInfo path and adds the
                    ' (i) index itself. ReadIODDRecordItemInfos, used for variables, appends
                    ' \RecordItemInfo on its own.
                    ReadIODDRecordItemInfo(sIODD, Path & "\RecordItemInfo", .RecordItemInfo)
                End With
            Else
                ' Assigning Nothing to a structure resets all its fields to defaults, so no id or
                ' Datatype from an earlier file remains.
                ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay = Nothing
            End If

            ' Variable
            Dim BA As Boolean = False
            Path = "IODevice\ProfileBody\DeviceFunction\VariableCollection\Variable"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.Variable(i)
                Dim ss As Integer = i
                Path = "IODevice\ProfileBody\DeviceFunction\VariableCollection\Variable(" & i & ")"
                With ProfileBody.DeviceFunction.VariableCollection.Variable(ss)
                    .id = xLib.XmlGetValue(sIODD, Path, "id")
                    ' Val gives a Double that is converted to the UInt16 index. An empty attribute
                    ' gives 0, and a value above 65535 throws OverflowException.
                    .index = Val(xLib.XmlGetValue(sIODD, Path, "index"))
                    .accessRights = GetAccessRights(sIODD, Path, "accessRights")
                    .defaultValue = xLib.XmlGetValue(sIODD, Path, "defaultValue")
                    .dynamic = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "dynamic"), False)
                    .excludedFromDataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "excludedFromDataStorage"), False)
                    .modifiesOtherVariables = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "modifiesOtherVariables"), False)
                    ReadIODDDatatype(sIODD, Path & "\Datatype", .Datatype)
                    ReadIODDDatatypeRef(sIODD, Path, .DatatypeRef)
                    ' RecordItemInfos are stored in document order. The safety branch below reads
                    ' positions 0 and 1 of this array for one variable.
                    ReadIODDRecordItemInfos(sIODD, Path, .RecordItemInfo)
                    .Name.textId = xLib.XmlGetValue(sIODD, Path & "\Name", "textId")
                    .Description.textId = xLib.XmlGetValue(sIODD, Path & "\Description", "textId")
                    ' Called after index and defaultValue of this variable are stored, so the
                    ' profile check sees variables in document order.
                    CheckVendorSpecificCommunicationProfile(.index, .defaultValue, BA)
                End With
            Next i
        Else
            ' Minimal read: variables are only scanned for the communication profile and nothing
            ' is stored in VariableCollection. Process data, menus and conditions are not read on
            ' this path either.
            Dim BA As Boolean = False
            Path = "IODevice\ProfileBody\DeviceFunction\VariableCollection\Variable"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                Path = "IODevice\ProfileBody\DeviceFunction\VariableCollection\Variable(" & i & ")"
                ' The same UInt16 conversion as in the full branch applies, including the overflow
                ' for values above 65535.
                Dim index As UInt16 = Val(xLib.XmlGetValue(sIODD, Path, "index"))
                Dim defaultValue As String = xLib.XmlGetValue(sIODD, Path, "defaultValue")
                CheckVendorSpecificCommunicationProfile(index, defaultValue, BA)
            Next i
        End If

        ' Error types, events, process data and the user interface come after all variables,
        ' because ReadIODDCondition and the safety lookup search the variable collections.
        If all Then
            ' ErrorTypes
            Path = "IODevice\ProfileBody\DeviceFunction\ErrorTypeCollection\ErrorType"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                ReDim Preserve ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType(i)
                Path = "IODevice\ProfileBody\DeviceFunction\ErrorTypeCollection\ErrorType(" & i & ")"
                Dim ss As Integer = i
                ' additionalCode is converted through Val to UInt32, so a missing attribute gives
                ' 0.
                ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType(ss).additionalCode = Val(xLib.XmlGetValue(sIODD, Path, "additionalCode"))
                ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType(ss).Name.textId = xLib.XmlGetValue(sIODD, Path & "\Name", "textId")
                ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType(ss).Description.textId = xLib.XmlGetValue(sIODD, Path & "\Description", "textId")
            Next i

            Path = "IODevice\ProfileBody\DeviceFunction\ErrorTypeCollection\StdErrorTypeRef"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                ReDim Preserve ProfileBody.DeviceFunction.ErrorTypeCollection.StdErrorTypeRef(i)
                Path = "IODevice\ProfileBody\DeviceFunction\ErrorTypeCollection\StdErrorTypeRef(" & i & ")"
                Dim ss As Integer = i
                ProfileBody.DeviceFunction.ErrorTypeCollection.StdErrorTypeRef(ss).additionalCode = Val(xLib.XmlGetValue(sIODD, Path, "additionalCode"))
            Next i

            ' Events
            Path = "IODevice\ProfileBody\DeviceFunction\EventCollection\Event"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                ReDim Preserve ProfileBody.DeviceFunction.EventCollection._Event(i)
                Path = "IODevice\ProfileBody\DeviceFunction\EventCollection\Event(" & i & ")"
                Dim ss As Integer = i
                ' code goes through Val into UInt32, so a missing attribute gives 0.
                ProfileBody.DeviceFunction.EventCollection._Event(ss).code = Val(xLib.XmlGetValue(sIODD, Path, "code"))
                ProfileBody.DeviceFunction.EventCollection._Event(ss).type = xLib.XmlGetValue(sIODD, Path, "type")
                ProfileBody.DeviceFunction.EventCollection._Event(ss).mode = xLib.XmlGetValue(sIODD, Path, "mode")
                ProfileBody.DeviceFunction.EventCollection._Event(ss).Name.textId = xLib.XmlGetValue(sIODD, Path & "\Name", "textId")
                ProfileBody.DeviceFunction.EventCollection._Event(ss).Description.textId = xLib.XmlGetValue(sIODD, Path & "\Description", "textId")
                ' Event references are stored twice: as plain VariableRef entries and merged into
                ' UIRef. For the merged copy, the Event(i) part of Path later gives the XPath
                ' position.
                ReadIODDVariableRefs(sIODD, Path, ProfileBody.DeviceFunction.EventCollection._Event(ss).VariableRef)
                ReadIODDUIRefs(sIODD, Path, ProfileBody.DeviceFunction.EventCollection._Event(ss).UIRef)
            Next i

            Path = "IODevice\ProfileBody\DeviceFunction\EventCollection\StdEventRef"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                ReDim Preserve ProfileBody.DeviceFunction.EventCollection.StdEventRef(i)
                Path = "IODevice\ProfileBody\DeviceFunction\EventCollection\StdEventRef(" & i & ")"
                Dim ss As Integer = i
                ProfileBody.DeviceFunction.EventCollection.StdEventRef(ss).code = Val(xLib.XmlGetValue(sIODD, Path, "code"))
            Next i

            ' ProcessData
            Path = "IODevice\ProfileBody\DeviceFunction\ProcessDataCollection\ProcessData"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                ReDim Preserve ProfileBody.DeviceFunction.ProcessDataCollection(i)
                Path = "IODevice\ProfileBody\DeviceFunction\ProcessDataCollection\ProcessData(" & i & ")"
                Dim ss As Integer = i
                ProfileBody.DeviceFunction.ProcessDataCollection(ss).id = xLib.XmlGetValue(sIODD, Path, "id")
                ' Read before the data blocks. ReadIODDCondition marks the referenced variable,
                ' which is why the variables must already be stored.
                ReadIODDCondition(sIODD, Path, ProfileBody.DeviceFunction.ProcessDataCollection(ss).Condition)
                Dim Input As Integer = 0
                Dim Output As Integer = 0
                ' Applies only to the safety profile chosen earlier from profileCharacteristic.
                ' The variable with index &H4203 supplies the byte counts used to give trailing
                ' record items safeItem.
                If IOLCommNetProfile.CommNetProfile = eIOLCommNetProfile.IOLINK_safety Then
                    For x = 0 To ProfileBody.DeviceFunction.VariableCollection.Variable.Length - 1
                        If ProfileBody.DeviceFunction.VariableCollection.Variable(x).index = &H4203 Then
                            ' RecordItemInfo(0).defaultValue gives the input byte count and
                            ' RecordItemInfo(1).defaultValue the output byte count, so that
                            ' variable needs at least two record item infos. If several variables
                            ' have this index, the last one wins. If none does, both counts stay 0
                            ' and nothing is marked.
                            Input = Val(ProfileBody.DeviceFunction.VariableCollection.Variable(x).RecordItemInfo(0).defaultValue)
                            Output = Val(ProfileBody.DeviceFunction.VariableCollection.Variable(x).RecordItemInfo(1).defaultValue)
                        End If
                    Next
                End If
                ' ProcessDataIn receives the input count and ProcessDataOut the output count.
                ReadIODDProcessDataIO(sIODD, Path & "\ProcessDataIn", ProfileBody.DeviceFunction.ProcessDataCollection(ss).ProcessDataIn, Input)
                ReadIODDProcessDataIO(sIODD, Path & "\ProcessDataOut", ProfileBody.DeviceFunction.ProcessDataCollection(ss).ProcessDataOut, Output)
            Next i


            ' User Interface
            ' ProcessDataRefCollection
            Path = "IODevice\ProfileBody\DeviceFunction\UserInterface\ProcessDataRefCollection\ProcessDataRef"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            Dim iRC As Integer
            For i = 0 To iVC - 1
                ReDim Preserve ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i)
                Path = "IODevice\ProfileBody\DeviceFunction\UserInterface\ProcessDataRefCollection\ProcessDataRef(" & i & ")"
                Dim ss As Integer = i
                ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).processDataId = xLib.XmlGetValue(sIODD, Path, "processDataId")

                Dim Path1 As String = Path & "\ProcessDataInfo"
                ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).ProcessDataInfo.displayFormat = xLib.XmlGetValue(sIODD, Path1, "displayFormat")
                ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).ProcessDataInfo.gradient = xLib.XmlGetValue(sIODD, Path1, "gradient")
                ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).ProcessDataInfo.offset = xLib.XmlGetValue(sIODD, Path1, "offset")
                ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).ProcessDataInfo.unitCode = xLib.XmlGetValue(sIODD, Path1, "unitCode")

                ' Unlike the other collections, this array is sized in one step. With no
                ' ProcessDataRecordItemInfo children, ReDim to -1 leaves an empty array rather
                ' than Nothing.
                iRC = xLib.XmlGetNumberOfElements(sIODD, Path & "\ProcessDataRecordItemInfo")
                ReDim ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).ProcessDataRecordItemInfo(iRC - 1)
                For j = 0 To iRC - 1
                    Path1 = Path & "\ProcessDataRecordItemInfo(" & j & ")"
                    ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).ProcessDataRecordItemInfo(j).displayFormat = xLib.XmlGetValue(sIODD, Path1, "displayFormat")
                    ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).ProcessDataRecordItemInfo(j).gradient = xLib.XmlGetValue(sIODD, Path1, "gradient")
                    ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).ProcessDataRecordItemInfo(j).offset = xLib.XmlGetValue(sIODD, Path1, "offset")
                    ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).ProcessDataRecordItemInfo(j).unitCode = xLib.XmlGetValue(sIODD, Path1, "unitCode")
                    ' subindex is kept as text here.
                    ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(ss).ProcessDataRecordItemInfo(j).subindex = xLib.XmlGetValue(sIODD, Path1, "subindex")
                Next j
            Next i

            ' Menus
            Path = "IODevice\ProfileBody\DeviceFunction\UserInterface\MenuCollection\Menu"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                ReDim Preserve ProfileBody.DeviceFunction.UserInterface.MenuCollection(i)
                Path = "IODevice\ProfileBody\DeviceFunction\UserInterface\MenuCollection\Menu(" & i & ")"
                Dim ss As Integer = i
                ProfileBody.DeviceFunction.UserInterface.MenuCollection(ss).id = xLib.XmlGetValue(sIODD, Path, "id")
                ProfileBody.DeviceFunction.UserInterface.MenuCollection(ss).Name.textId = xLib.XmlGetValue(sIODD, Path & "\Name", "textId")
                ' Each menu's refs are read twice: by kind into VariableRef, MenuRef and
                ' RecordItemRef, and merged and sorted into UIRef by ReadIODDUIRefs. Conditions on
                ' MenuRef are therefore registered twice. ReadIODDCondition absorbs this because a
                ' subindex already in the list is not added again.
                ReadIODDVariableRefs(sIODD, Path, ProfileBody.DeviceFunction.UserInterface.MenuCollection(ss).VariableRef)
                ReadIODDMenuRefs(sIODD, Path, ProfileBody.DeviceFunction.UserInterface.MenuCollection(ss).MenuRef)
                ReadIODDUIRecordItemRefs(sIODD, Path, ProfileBody.DeviceFunction.UserInterface.MenuCollection(ss).RecordItemRef)
                ReadIODDUIRefs(sIODD, Path, ProfileBody.DeviceFunction.UserInterface.MenuCollection(ss).UIRef)
            Next i

            ' Each role set holds only the menuId of four menus; a missing child leaves whatever
            ' XmlGetValue returns for it.
            Path = "IODevice\ProfileBody\DeviceFunction\UserInterface\ObserverRoleMenuSet"
            ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.identificationMenuId = xLib.XmlGetValue(sIODD, Path & "\IdentificationMenu", "menuId")
            ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.observationMenuId = xLib.XmlGetValue(sIODD, Path & "\ObservationMenu", "menuId")
            ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.parameterMenuId = xLib.XmlGetValue(sIODD, Path & "\ParameterMenu", "menuId")
            ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.diagnosisMenuId = xLib.XmlGetValue(sIODD, Path & "\DiagnosisMenu", "menuId")

            Path = "IODevice\ProfileBody\DeviceFunction\UserInterface\MaintenanceRoleMenuSet"
            ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.identificationMenuId = xLib.XmlGetValue(sIODD, Path & "\IdentificationMenu", "menuId")
            ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.observationMenuId = xLib.XmlGetValue(sIODD, Path & "\ObservationMenu", "menuId")
            ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.parameterMenuId = xLib.XmlGetValue(sIODD, Path & "\ParameterMenu", "menuId")
            ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.diagnosisMenuId = xLib.XmlGetValue(sIODD, Path & "\DiagnosisMenu", "menuId")

            Path = "IODevice\ProfileBody\DeviceFunction\UserInterface\SpecialistRoleMenuSet"
            ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.identificationMenuId = xLib.XmlGetValue(sIODD, Path & "\IdentificationMenu", "menuId")
            ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.observationMenuId = xLib.XmlGetValue(sIODD, Path & "\ObservationMenu", "menuId")
            ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.parameterMenuId = xLib.XmlGetValue(sIODD, Path & "\ParameterMenu", "menuId")
            ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.diagnosisMenuId = xLib.XmlGetValue(sIODD, Path & "\DiagnosisMenu", "menuId")
        End If

        ' Communication Network Profile
        Dim iVND As Integer
        Path = "IODevice\CommNetworkProfile"
        ' xsi:type decides which sections follow. A type outside the three cases leaves every
        ' CommNetworkProfile member except xsitype as it was.
        CommNetworkProfile.xsitype = xLib.XmlGetValue(sIODD, Path, "xsi:type")

        Select Case CommNetworkProfile.xsitype
            Case "IOLinkCommNetworkProfileT"
                ' V1.0 gives V10; V1.1, a missing attribute or any other text gives V11.
                Select Case xLib.XmlGetValue(sIODD, Path, "iolinkRevision")
                    Case "V1.0"
                        CommNetworkProfile.iolinkRevision = iIODI.eIOLRevision.V10
                    Case "V1.1"
                        CommNetworkProfile.iolinkRevision = iIODI.eIOLRevision.V11
                    Case Else
                        CommNetworkProfile.iolinkRevision = iIODI.eIOLRevision.V11
                End Select
                Path = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer"
                CommNetworkProfile.TransportLayers.PhysicalLayer.physics = xLib.XmlGetValue(sIODD, Path, "physics")
                ' This choice uses the revision from the root namespace, not the iolinkRevision
                ' attribute just read, so the two can disagree.
                If IOLCommNetProfile.IOLRevision = iIODI.eIOLRevision.V10 Then
                    CommNetworkProfile.TransportLayers.PhysicalLayer.baudrate = xLib.XmlGetValue(sIODD, Path, "baudrate")
                Else
                    CommNetworkProfile.TransportLayers.PhysicalLayer.baudrate = xLib.XmlGetValue(sIODD, Path, "bitrate")
                End If
                CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime = xLib.XmlGetValue(sIODD, Path, "minCycleTime")
                ' sioSupported passes True as StrToBool's second argument, while the other flags
                ' in this method pass False.
                CommNetworkProfile.TransportLayers.PhysicalLayer.sioSupported = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "sioSupported"), True)
                ' mSequenceCapability is a Byte, so a value above 255 throws when assigned.
                CommNetworkProfile.TransportLayers.PhysicalLayer.mSequenceCapability = Val(xLib.XmlGetValue(sIODD, Path, "mSequenceCapability"))

                Path = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer\Connection"
                iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
                ' Each connection is read with its ProductRef children, description text id,
                ' connection type and optional symbol image.
                For i = 0 To iVC - 1
                    ReDim Preserve CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(i)
                    Path = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer\Connection(" & i & ")"
                    Dim ss As Integer = i
                    Dim Path1 As String = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer\Connection(" & i & ")\ProductRef"
                    ' ProductRef is addressed through Connection(i) directly; ss and i hold the
                    ' same value.
                    iVND = xLib.XmlGetNumberOfElements(sIODD, Path1)
                    For j = 0 To iVND - 1
                        ReDim Preserve CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(i).ProductRef(j)
                        Path1 = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer\Connection(" & i & ")\ProductRef(" & j & ")"
                        CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(i).ProductRef(j) = xLib.XmlGetValue(sIODD, Path1, "productId")
                    Next j
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Description.textId = xLib.XmlGetValue(sIODD, Path & "\Description", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).ConnectionTypeT = GetConnectionTypeT(sIODD, Path)
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).ConnectionSymbol = xLib.XmlGetValue(sIODD, Path, "connectionSymbol")
                    ' A connection symbol is optional: only a non-empty name is registered and its
                    ' image loaded.
                    If CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).ConnectionSymbol <> "" Then
                        AddToAssociatedFiles(CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).ConnectionSymbol, AssociatedFiles, clsErr.Code.NoError)
                        CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).ConnectionSymbolImg = LoadImage(GetPathWithSlash(IODDFileName) & CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).ConnectionSymbol)
                    End If
                    ' All nine wire slots are read for every connection. A missing WireN element
                    ' yields color none and function notDefined.
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire1.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Wire1\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire1.color = GetWireColor(sIODD, Path & "\Wire1")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire1.wireFunction = GetWireFunction(sIODD, Path & "\Wire1")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire2.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Wire2\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire2.color = GetWireColor(sIODD, Path & "\Wire2")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire2.wireFunction = GetWireFunction(sIODD, Path & "\Wire2")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire3.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Wire3\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire3.color = GetWireColor(sIODD, Path & "\Wire3")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire3.wireFunction = GetWireFunction(sIODD, Path & "\Wire3")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire4.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Wire4\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire4.color = GetWireColor(sIODD, Path & "\Wire4")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire4.wireFunction = GetWireFunction(sIODD, Path & "\Wire4")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire5.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Wire5\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire5.color = GetWireColor(sIODD, Path & "\Wire5")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire5.wireFunction = GetWireFunction(sIODD, Path & "\Wire5")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire6.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Wire6\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire6.color = GetWireColor(sIODD, Path & "\Wire6")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire6.wireFunction = GetWireFunction(sIODD, Path & "\Wire6")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire7.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Wire7\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire7.color = GetWireColor(sIODD, Path & "\Wire7")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire7.wireFunction = GetWireFunction(sIODD, Path & "\Wire7")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire8.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Wire8\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire8.color = GetWireColor(sIODD, Path & "\Wire8")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire8.wireFunction = GetWireFunction(sIODD, Path & "\Wire8")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire9.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Wire9\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire9.color = GetWireColor(sIODD, Path & "\Wire9")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(ss).Wire9.wireFunction = GetWireFunction(sIODD, Path & "\Wire9")
                Next i

                ' The Test configuration indexes go through Val into UInt16; missing elements give
                ' index 0.
                Path = "IODevice\CommNetworkProfile\Test\Config1"
                CommNetworkProfile.Test.Config1.index = Val(xLib.XmlGetValue(sIODD, Path, "index"))
                CommNetworkProfile.Test.Config1.testValue = xLib.XmlGetValue(sIODD, Path, "testValue")

                Path = "IODevice\CommNetworkProfile\Test\Config2"
                CommNetworkProfile.Test.Config2.index = Val(xLib.XmlGetValue(sIODD, Path, "index"))
                CommNetworkProfile.Test.Config2.testValue = xLib.XmlGetValue(sIODD, Path, "testValue")

                Path = "IODevice\CommNetworkProfile\Test\Config3"
                CommNetworkProfile.Test.Config3.index = Val(xLib.XmlGetValue(sIODD, Path, "index"))
                CommNetworkProfile.Test.Config3.testValue = xLib.XmlGetValue(sIODD, Path, "testValue")

                Path = "IODevice\CommNetworkProfile\Test\Config7"
                CommNetworkProfile.Test.Config7.index = Val(xLib.XmlGetValue(sIODD, Path, "index"))

                Path = "IODevice\CommNetworkProfile\Test\Config7\EventTrigger"
                iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
                ' EventTrigger values are Bytes, so values above 255 throw when assigned.
                For i = 0 To iVC - 1
                    ReDim Preserve CommNetworkProfile.Test.Config7.EventTrigger(i)
                    Path = "IODevice\CommNetworkProfile\Test\Config7\EventTrigger(" & i & ")"
                    CommNetworkProfile.Test.Config7.EventTrigger(i).appearValue = Val(xLib.XmlGetValue(sIODD, Path, "appearValue"))
                    CommNetworkProfile.Test.Config7.EventTrigger(i).disappearValue = Val(xLib.XmlGetValue(sIODD, Path, "disappearValue"))
                Next i

            ' Wireless profiles read only the revision, minCycleTime and the Test section.
            ' Physics, bitrate, SIO and connections are not read.
            Case "IOLinkWirelessCommNetworkProfileT"
                Select Case xLib.XmlGetValue(sIODD, Path, "iolinkRevision")
                    Case "V1.0"
                        CommNetworkProfile.iolinkRevision = iIODI.eIOLRevision.V10
                    Case "V1.1"
                        CommNetworkProfile.iolinkRevision = iIODI.eIOLRevision.V11
                    Case Else
                        CommNetworkProfile.iolinkRevision = iIODI.eIOLRevision.V11
                End Select
                Path = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer"
                CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime = xLib.XmlGetValue(sIODD, Path, "minCycleTime")

                Path = "IODevice\CommNetworkProfile\Test\Config1"
                CommNetworkProfile.Test.Config1.index = Val(xLib.XmlGetValue(sIODD, Path, "index"))
                CommNetworkProfile.Test.Config1.testValue = xLib.XmlGetValue(sIODD, Path, "testValue")

                Path = "IODevice\CommNetworkProfile\Test\Config2"
                CommNetworkProfile.Test.Config2.index = Val(xLib.XmlGetValue(sIODD, Path, "index"))
                CommNetworkProfile.Test.Config2.testValue = xLib.XmlGetValue(sIODD, Path, "testValue")

                Path = "IODevice\CommNetworkProfile\Test\Config3"
                CommNetworkProfile.Test.Config3.index = Val(xLib.XmlGetValue(sIODD, Path, "index"))
                CommNetworkProfile.Test.Config3.testValue = xLib.XmlGetValue(sIODD, Path, "testValue")

                Path = "IODevice\CommNetworkProfile\Test\Config7"
                CommNetworkProfile.Test.Config7.index = Val(xLib.XmlGetValue(sIODD, Path, "index"))

                Path = "IODevice\CommNetworkProfile\Test\Config7\EventTrigger"
                iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
                For i = 0 To iVC - 1
                    ReDim Preserve CommNetworkProfile.Test.Config7.EventTrigger(i)
                    Path = "IODevice\CommNetworkProfile\Test\Config7\EventTrigger(" & i & ")"
                    CommNetworkProfile.Test.Config7.EventTrigger(i).appearValue = Val(xLib.XmlGetValue(sIODD, Path, "appearValue"))
                    CommNetworkProfile.Test.Config7.EventTrigger(i).disappearValue = Val(xLib.XmlGetValue(sIODD, Path, "disappearValue"))
                Next i

            ' Function block profiles read only the revision and minCycleTime.
            Case "IOFBCommNetworkProfileT"
                Select Case xLib.XmlGetValue(sIODD, Path, "iolinkRevision")
                    Case "V1.0"
                        CommNetworkProfile.iolinkRevision = iIODI.eIOLRevision.V10
                    Case "V1.1"
                        CommNetworkProfile.iolinkRevision = iIODI.eIOLRevision.V11
                    Case Else
                        CommNetworkProfile.iolinkRevision = iIODI.eIOLRevision.V11
                End Select
                Path = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer"
                CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime = xLib.XmlGetValue(sIODD, Path, "minCycleTime")

        End Select

        ' ExternalTextCollection
        ' PrimaryLanguage
        Path = "IODevice\ExternalTextCollection\PrimaryLanguage"
        ' Slot 0 is the primary language. ReDim Preserve to (0) also drops languages appended by
        ' an earlier ReadIODD or ReadExternalTextDocument. A missing xml:lang or one that is not
        ' an e_Language name ends the read with WrongValue.
        If Not [Enum].IsDefined(GetType(e_Language), "" & xLib.XmlGetValue(sIODD, Path, "xml:lang")) Then Return clsErr.Code.WrongValue
        ReDim Preserve ExternalTextCollection.Language(0)
        ' Parsing happens only after IsDefined has confirmed the name, so Enum.Parse sees only
        ' defined names here.
        ExternalTextCollection.Language(0).xmllang = [Enum].Parse(GetType(e_Language), xLib.XmlGetValue(sIODD, Path, "xml:lang"))
        Path = "IODevice\ExternalTextCollection\PrimaryLanguage\Text"
        ' Primary language texts are always read, so a minimal read still resolves text ids.
        iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
        For i = 0 To iVC - 1
            ReDim Preserve ExternalTextCollection.Language(0).Text(i)
            Path = "IODevice\ExternalTextCollection\PrimaryLanguage\Text(" & i & ")"
            ' ss is fixed at 0 because these texts belong to the primary language slot.
            Dim ss As Integer = 0
            Dim ss1 As Integer = i
            ExternalTextCollection.Language(ss).Text(ss1).id = xLib.XmlGetValue(sIODD, Path, "id")
            ExternalTextCollection.Language(ss).Text(ss1).value = xLib.XmlGetValue(sIODD, Path, "value")
        Next i

        ' TextRedefine entries of the primary language are read only with all.
        If all Then
            Path = "IODevice\ExternalTextCollection\PrimaryLanguage\TextRedefine"
            iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
            For i = 0 To iVC - 1
                ReDim Preserve ExternalTextCollection.Language(0).TextRedefine(i)
                Path = "IODevice\ExternalTextCollection\PrimaryLanguage\TextRedefine(" & i & ")"
                Dim ss As Integer = 0
                Dim ss1 As Integer = i
                ExternalTextCollection.Language(ss).TextRedefine(ss1).id = xLib.XmlGetValue(sIODD, Path, "id")
                ExternalTextCollection.Language(ss).TextRedefine(ss1).value = xLib.XmlGetValue(sIODD, Path, "value")
            Next i
        End If

        ' Language
        Path = "IODevice\ExternalTextCollection\Language"
        iVC = xLib.XmlGetNumberOfElements(sIODD, Path)
        Dim ii As Integer
        ' Further languages take slots 1 to iVC, while the XML elements are numbered from 0, hence
        ' i - 1 in each path. Example: two Language elements fill slots 1 and 2 from Language(0)
        ' and Language(1).
        For i = 1 To iVC
            ReDim Preserve ExternalTextCollection.Language(i)
            Path = "IODevice\ExternalTextCollection\Language(" & i - 1 & ")"
            ' Concatenating with "" turns a missing attribute into an empty string before
            ' Enum.IsDefined, which would otherwise receive Nothing. An empty or unknown name
            ' returns WrongValue, leaving the slots filled so far.
            If Not [Enum].IsDefined(GetType(e_Language), "" & xLib.XmlGetValue(sIODD, Path, "xml:lang")) Then Return clsErr.Code.WrongValue
            ExternalTextCollection.Language(i).xmllang = [Enum].Parse(GetType(e_Language), xLib.XmlGetValue(sIODD, Path, "xml:lang"))

            Path = "IODevice\ExternalTextCollection\Language(" & i - 1 & ")\Text"
            ' Text children of each further language are appended to that language's own Text
            ' array.
            ii = xLib.XmlGetNumberOfElements(sIODD, Path)
            For j = 0 To ii - 1
                ReDim Preserve ExternalTextCollection.Language(i).Text(j)
                Path = "IODevice\ExternalTextCollection\Language(" & i - 1 & ")\Text(" & j & ")"
                Dim ss As Integer = i
                Dim ss1 As Integer = j
                ExternalTextCollection.Language(ss).Text(ss1).id = xLib.XmlGetValue(sIODD, Path, "id")
                ExternalTextCollection.Language(ss).Text(ss1).value = xLib.XmlGetValue(sIODD, Path, "value")
            Next j

            Path = "IODevice\ExternalTextCollection\Language(" & i - 1 & ")\TextRedefine"
            ii = xLib.XmlGetNumberOfElements(sIODD, Path)
            ' TextRedefine entries of further languages are read even when all is False, unlike
            ' those of the primary language.
            For j = 0 To ii - 1
                ReDim Preserve ExternalTextCollection.Language(i).TextRedefine(j)
                Path = "IODevice\ExternalTextCollection\Language(" & i - 1 & ")\TextRedefine(" & j & ")"
                Dim ss As Integer = i
                Dim ss1 As Integer = j
                ExternalTextCollection.Language(ss).TextRedefine(ss1).id = xLib.XmlGetValue(sIODD, Path, "id")
                ExternalTextCollection.Language(ss).TextRedefine(ss1).value = xLib.XmlGetValue(sIODD, Path, "value")
            Next j
        Next i

        ' Stamp
        Path = "IODevice\Stamp"
        ' The stamp crc goes through Val into UInt32 on every call; a missing attribute gives 0.
        Stamp.crc = Val(xLib.XmlGetValue(sIODD, Path, "crc"))
        If all Then
            Path = "IODevice\Stamp\Checker"
            Stamp.Checker.Name = xLib.XmlGetValue(sIODD, Path, "name")
            Stamp.Checker.version = xLib.XmlGetValue(sIODD, Path, "version")
        End If

        ' Reached only when no earlier return fired; every failure above returns before the stamp
        ' is read.
        Return clsErr.Code.NoError
    End Function


    ''' <summary>
    ''' Fills one s_Datatype from the element at Path, reading attributes and children according to
    ''' the kind in xsi:type. Members that do not belong to that kind keep the values they had.
    ''' Always returns True.
    ''' </summary>
    Friend Function ReadIODDDatatype(ByRef sIODD As String, Path As String, ByRef Datatype As s_Datatype) As Boolean
        Datatype.xsitype = GetDataTypeT(sIODD, Path, "xsi:type")
        Datatype.id = xLib.XmlGetValue(sIODD, Path, "id")
        Datatype.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Name", "textId")
        Select Case Datatype.xsitype
            Case eDataTypeT.ArrayT
                ' For arrays, subindexAccessSupported passes True as StrToBool's second argument.
                ' The element type is looked up both as a SimpleDatatype child and as a
                ' DatatypeRef child, one after the other.
                Datatype.subindexAccessSupported = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "subindexAccessSupported"), True)
                Datatype.count = Val(xLib.XmlGetValue(sIODD, Path, "count"))
                ReadIODDSimpleDatatype(sIODD, Path, Datatype.SimpleDatatype)
                ReadIODDDatatypeRef(sIODD, Path, Datatype.DatatypeRef)

            Case eDataTypeT.BooleanT
                ' Boolean types read only their SingleValue list.
                ReadIODDSingleValues(sIODD, Path, Datatype.SingleValue)

            Case eDataTypeT.Float32T
                ReadIODDSingleValues(sIODD, Path, Datatype.SingleValue)
                ReadIODDValueRanges(sIODD, Path, Datatype.ValueRange)

            Case eDataTypeT.UIntegerT, eDataTypeT.IntegerT
                Datatype.bitLength = Val(xLib.XmlGetValue(sIODD, Path, "bitLength"))
                ReadIODDSingleValues(sIODD, Path, Datatype.SingleValue)
                ReadIODDValueRanges(sIODD, Path, Datatype.ValueRange)

            ' Octet strings carry only fixedLength; strings also read encoding below.
            Case eDataTypeT.OctetStringT
                Datatype.fixedLength = Val(xLib.XmlGetValue(sIODD, Path, "fixedLength"))

            Case eDataTypeT.RecordT
                ' Records also read their RecordItem children, each with its own simple type or
                ' type reference.
                Datatype.subindexAccessSupported = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "subindexAccessSupported"), True)
                Datatype.bitLength = Val(xLib.XmlGetValue(sIODD, Path, "bitLength"))
                ReadIODDRecordItems(sIODD, Path, Datatype.RecordItem)
            Case eDataTypeT.StringT
                Datatype.fixedLength = Val(xLib.XmlGetValue(sIODD, Path, "fixedLength"))
                Datatype.encoding = GetEncoding(sIODD, Path, "encoding")
            ' Union, time span and time kinds, like none, read nothing beyond xsitype, id and
            ' Name.
            Case eDataTypeT.ProcessDataInUnionT
            Case eDataTypeT.ProcessDataOutUnionT
            Case eDataTypeT.ProcessDataUnionT
            Case eDataTypeT.TimeSpanT
            Case eDataTypeT.TimeT
            Case eDataTypeT.none
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Reads RecordItemInfo elements when Path already ends at the element name, adding (i) for
    ''' each one. Used for the direct parameter overlay; ReadIODDRecordItemInfos is the variant that
    ''' appends the element name itself.
    ''' </summary>
    Friend Function ReadIODDRecordItemInfo(ByRef sIODD As String, Path As String, ByRef RecordItemInfo() As s_RecordItemInfo) As Boolean
        Dim iVC As Integer = xLib.XmlGetNumberOfElements(sIODD, Path)
        For i = 0 To iVC - 1
            ReDim Preserve RecordItemInfo(i)
            Dim ss As Integer = i
            ' subindex is a Byte, so Val results above 255 throw when assigned.
            RecordItemInfo(ss).subindex = Val(xLib.XmlGetValue(sIODD, Path & "(" & i & ")", "subindex"))
            RecordItemInfo(ss).defaultValue = xLib.XmlGetValue(sIODD, Path & "(" & i & ")", "defaultValue")
            RecordItemInfo(ss).excludedFromDataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path & "(" & i & ")", "excludedFromDataStorage"), False)
            RecordItemInfo(ss).modifiesOtherVariables = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path & "(" & i & ")", "modifiesOtherVariables"), False)

        Next i
        Return True
    End Function

    ''' <summary>
    ''' Reads the SimpleDatatype child of Path into SimpleDatatype. It follows the same per-kind
    ''' rules as ReadIODDDatatype for the kinds a simple type can have.
    ''' </summary>
    Private Function ReadIODDSimpleDatatype(ByRef sIODD As String, Path As String, ByRef SimpleDatatype As s_SimpleDatatype) As Boolean
        Dim sPath As String = Path & "\SimpleDatatype"
        SimpleDatatype.xsitype = GetDataTypeT(sIODD, sPath, "xsi:type")
        SimpleDatatype.id = xLib.XmlGetValue(sIODD, sPath, "id")
        SimpleDatatype.Name.textId = xLib.XmlGetValue(sIODD, sPath & "\Name", "textId")
        Select Case SimpleDatatype.xsitype
            Case eDataTypeT.BooleanT
                ReadIODDSingleValues(sIODD, sPath, SimpleDatatype.SingleValue)
            Case eDataTypeT.Float32T
                ReadIODDSingleValues(sIODD, sPath, SimpleDatatype.SingleValue)
                ReadIODDValueRanges(sIODD, sPath, SimpleDatatype.ValueRange)
            Case eDataTypeT.UIntegerT, eDataTypeT.IntegerT
                SimpleDatatype.bitLength = Val(xLib.XmlGetValue(sIODD, sPath, "bitLength"))
                ReadIODDSingleValues(sIODD, sPath, SimpleDatatype.SingleValue)
                ReadIODDValueRanges(sIODD, sPath, SimpleDatatype.ValueRange)
            Case eDataTypeT.OctetStringT
                SimpleDatatype.fixedLength = Val(xLib.XmlGetValue(sIODD, sPath, "fixedLength"))
            Case eDataTypeT.StringT
                SimpleDatatype.fixedLength = Val(xLib.XmlGetValue(sIODD, sPath, "fixedLength"))
                SimpleDatatype.encoding = GetEncoding(sIODD, sPath, "encoding")
            Case eDataTypeT.TimeSpanT
            Case eDataTypeT.TimeT
            Case eDataTypeT.none
            ' Kinds without a case here, such as RecordT, ArrayT and the union types, return
            ' False. An enum's ToString is never empty, so the test holds for each of them.
            ' Callers in this class ignore the result.
            Case Else
                If SimpleDatatype.xsitype.ToString <> "" Then Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Reads the datatypeId of the DatatypeRef child. When there is none, datatypeId takes whatever
    ''' XmlGetValue returns for a missing node. Always returns True.
    ''' </summary>
    Friend Function ReadIODDDatatypeRef(ByRef sIODD As String, Path As String, ByRef iodev As s_DatatypeRef) As Boolean
        Dim sPath As String = Path & "\DatatypeRef"
        iodev.datatypeId = xLib.XmlGetValue(sIODD, sPath, "datatypeId")
        Return True
    End Function

    ''' <summary>
    ''' Appends one entry per SingleValue child of Path, each with its value text and name text id.
    ''' With no children the array is not touched.
    ''' </summary>
    Private Function ReadIODDSingleValues(ByRef sIODD As String, Path As String, ByRef SingleValue() As s_SingleValue) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\SingleValue"
        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For j = 0 To iVC - 1
            ReDim Preserve SingleValue(j)
            sPath = Path & "\SingleValue(" & j & ")"
            SingleValue(j).value = xLib.XmlGetValue(sIODD, sPath, "value")
            SingleValue(j).Name.textId = xLib.XmlGetValue(sIODD, sPath & "\Name", "textId")
        Next j
        Return True
    End Function

    ''' <summary>
    ''' Same pattern as ReadIODDSingleValues for ValueRange children; lowerValue and upperValue stay
    ''' as text.
    ''' </summary>
    Private Function ReadIODDValueRanges(ByRef sIODD As String, Path As String, ByRef ValueRange() As s_ValueRange) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\ValueRange"
        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For j = 0 To iVC - 1
            ReDim Preserve ValueRange(j)
            sPath = Path & "\ValueRange(" & j & ")"
            ValueRange(j).lowerValue = xLib.XmlGetValue(sIODD, sPath, "lowerValue")
            ValueRange(j).upperValue = xLib.XmlGetValue(sIODD, sPath, "upperValue")
            ValueRange(j).Name.textId = xLib.XmlGetValue(sIODD, sPath & "\Name", "textId")
        Next j
        Return True
    End Function

    ''' <summary>
    ''' Reads each RecordItem child of a record datatype, including its own simple type and type
    ''' reference. accessRightRestriction goes through GetAccessRights, so an unknown value throws.
    ''' </summary>
    Private Function ReadIODDRecordItems(ByRef sIODD As String, Path As String, ByRef RecordItem() As s_RecordItem) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\RecordItem"
        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For j = 0 To iVC - 1
            ReDim Preserve RecordItem(j)
            sPath = Path & "\RecordItem(" & j & ")"
            Dim ss As Integer = j
            RecordItem(ss).subindex = Val(xLib.XmlGetValue(sIODD, sPath, "subindex"))
            RecordItem(ss).bitOffset = xLib.XmlGetValue(sIODD, sPath, "bitOffset")
            RecordItem(ss).accessRightRestriction = GetAccessRights(sIODD, sPath, "accessRightRestriction")
            RecordItem(ss).Name.textId = xLib.XmlGetValue(sIODD, sPath & "\Name", "textId")
            RecordItem(ss).Description.textId = xLib.XmlGetValue(sIODD, sPath & "\Description", "textId")
            ' Record items take their element type from a SimpleDatatype child or a DatatypeRef
            ' child; the result of ReadIODDSimpleDatatype is not used.
            ReadIODDSimpleDatatype(sIODD, sPath, RecordItem(ss).SimpleDatatype)
            ReadIODDDatatypeRef(sIODD, sPath, RecordItem(ss).DatatypeRef)
        Next j
        Return True
    End Function

    ''' <summary>
    ''' Appends the value text of each StdSingleValueRef child.
    ''' </summary>
    Private Function ReadIODDStdSingleValueRefs(ByRef sIODD As String, Path As String, ByRef StdSingleValueRef() As s_StdSingleValueRef) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\StdSingleValueRef"
        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For j = 0 To iVC - 1
            ReDim Preserve StdSingleValueRef(j)
            sPath = Path & "\StdSingleValueRef(" & j & ")"
            StdSingleValueRef(j).value = xLib.XmlGetValue(sIODD, sPath, "value")
        Next j
        Return True
    End Function

    ''' <summary>
    ''' Appends the lower and upper text of each StdValueRangeRef child.
    ''' </summary>
    Private Function ReadIODDStdValueRangeRefs(ByRef sIODD As String, Path As String, ByRef StdValueRangeRef() As s_StdValueRangeRef) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\StdValueRangeRef"
        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For j = 0 To iVC - 1
            ReDim Preserve StdValueRangeRef(j)
            sPath = Path & "\StdValueRangeRef(" & j & ")"
            StdValueRangeRef(j).lowerValue = xLib.XmlGetValue(sIODD, sPath, "lowerValue")
            StdValueRangeRef(j).upperValue = xLib.XmlGetValue(sIODD, sPath, "upperValue")

        Next j
        Return True
    End Function

    ''' <summary>
    ''' Reads each StdRecordItemRef child with its default value and subindex. Its standard and
    ''' explicit value lists then go through the same helpers used for the variable itself.
    ''' </summary>
    Private Function ReadIODDStdRecordItemRefs(ByRef sIODD As String, Path As String, ByRef StdRecordItemRef() As s_StdRecordItemRef) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\StdRecordItemRef"
        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For j = 0 To iVC - 1
            ReDim Preserve StdRecordItemRef(j)
            sPath = Path & "\StdRecordItemRef(" & j & ")"
            Dim ss As Integer = j
            StdRecordItemRef(ss).defaultValue = xLib.XmlGetValue(sIODD, sPath, "defaultValue")
            StdRecordItemRef(ss).subindex = Val(xLib.XmlGetValue(sIODD, sPath, "subindex"))
            ReadIODDStdSingleValueRefs(sIODD, sPath, StdRecordItemRef(ss).StdSingleValueRef)
            ReadIODDStdValueRangeRefs(sIODD, sPath, StdRecordItemRef(ss).StdValueRangeRef)
            ReadIODDSingleValues(sIODD, sPath, StdRecordItemRef(ss).SingleValue)
            ReadIODDValueRanges(sIODD, sPath, StdRecordItemRef(ss).ValueRange)
        Next j
        Return True
    End Function

    ''' <summary>
    ''' Appends \RecordItemInfo to a variable path and reads each child with index (j). subindex is
    ''' a Byte, so values above 255 throw.
    ''' </summary>
    Friend Function ReadIODDRecordItemInfos(ByRef sIODD As String, Path As String, ByRef RecordItemInfo() As s_RecordItemInfo) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\RecordItemInfo"
        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For j = 0 To iVC - 1
            ReDim Preserve RecordItemInfo(j)
            sPath = Path & "\RecordItemInfo(" & j & ")"
            Dim ss As Integer = j
            RecordItemInfo(ss).subindex = Val(xLib.XmlGetValue(sIODD, sPath, "subindex"))
            RecordItemInfo(ss).defaultValue = xLib.XmlGetValue(sIODD, sPath, "defaultValue")
            RecordItemInfo(ss).excludedFromDataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, sPath, "excludedFromDataStorage"), False)
            RecordItemInfo(ss).modifiesOtherVariables = xLib.StrToBool(xLib.XmlGetValue(sIODD, sPath, "modifiesOtherVariables"), False)
        Next j
        Return True
    End Function

    ''' <summary>
    ''' Marks the variable that a condition refers to. It sets _IsCondition and collects each
    ''' distinct nonzero subindex in _ConditionSubindex. The lookup tries
    ''' VariableCollection.Variable first, then DirectParameterOverlay, then StdVariableRef. It
    ''' stops as soon as one of them takes the condition (taken = True). The variable collections must
    ''' already be read when this runs.
    ''' </summary>
    Private Function ReadIODDCondition(ByRef sIODD As String, Path As String, ByRef Condition As s_Condition) As Boolean
        Dim taken As Boolean
        Dim sPath As String = Path & "\Condition"
        ' All three attributes are read even when the element is absent.
        Condition.variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
        Condition.subindex = Val(xLib.XmlGetValue(sIODD, sPath, "subindex"))
        Condition.value = xLib.XmlGetValue(sIODD, sPath, "value")
        ' No variableId (Nothing) means there is no condition element, and nothing is marked.
        If IsNothing(Condition.variableId) Then Return True

        taken = False
        If Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For s = 0 To ProfileBody.DeviceFunction.VariableCollection.Variable.Length - 1
                If ProfileBody.DeviceFunction.VariableCollection.Variable(s).id = Condition.variableId Then
                    ProfileBody.DeviceFunction.VariableCollection.Variable(s)._IsCondition = True
                    ' An empty array is assigned first, so the For Each and the Length-based
                    ' growth below work on a variable that had no condition before.
                    If IsNothing(ProfileBody.DeviceFunction.VariableCollection.Variable(s)._ConditionSubindex) Then ProfileBody.DeviceFunction.VariableCollection.Variable(s)._ConditionSubindex = {}
                    For Each si As Integer In ProfileBody.DeviceFunction.VariableCollection.Variable(s)._ConditionSubindex
                        ' A subindex already in the list sets taken, which also stops the overlay
                        ' and StdVariableRef searches. Example: conditions on subindex 2, then 2,
                        ' then 3 leave the list {2, 3}.
                        If si = Condition.subindex Then taken = True
                    Next
                    If Not taken And Condition.subindex > 0 Then
                        ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.Variable(s)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.Variable(s)._ConditionSubindex.Length)
                        ProfileBody.DeviceFunction.VariableCollection.Variable(s)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.Variable(s)._ConditionSubindex.Length - 1) = Condition.subindex
                        taken = True
                        ' Exit For stops at the first matching variable once a new subindex is
                        ' added. For subindex 0 the loop continues, and further variables with the
                        ' same id are flagged too.
                        Exit For
                    End If
                    If Not taken And Condition.subindex = 0 Then
                        ProfileBody.DeviceFunction.VariableCollection.Variable(s)._IsCondition = True
                        taken = True
                    End If
                End If
            Next s
        End If

        If Not taken Then
            With ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay
                If Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay) Then
                    If .id = Condition.variableId Then
                        ._IsCondition = True

                        If IsNothing(._ConditionSubindex) Then ._ConditionSubindex = {}
                        For Each si As Integer In ._ConditionSubindex
                            If si = Condition.subindex Then taken = True
                        Next
                        ' For subindex 0 this branch sets _IsCondition but leaves taken False, so
                        ' the StdVariableRef search still runs.
                        If Not taken And Condition.subindex > 0 Then
                            ReDim Preserve ._ConditionSubindex(._ConditionSubindex.Length)
                            ._ConditionSubindex(._ConditionSubindex.Length - 1) = Condition.subindex
                            taken = True
                        End If
                    End If
                End If
            End With
        End If

        ' Same steps as for VariableCollection.Variable, applied to StdVariableRef entries.
        If Not taken AndAlso Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
            For s = 0 To ProfileBody.DeviceFunction.VariableCollection.StdVariableRef.Length - 1
                If ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(s).id = Condition.variableId Then
                    ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(s)._IsCondition = True
                    If IsNothing(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(s)._ConditionSubindex) Then ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(s)._ConditionSubindex = {}
                    For Each si As Integer In ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(s)._ConditionSubindex
                        If si = Condition.subindex Then taken = True
                    Next
                    If Not taken And Condition.subindex > 0 Then
                        ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(s)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(s)._ConditionSubindex.Length)
                        ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(s)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(s)._ConditionSubindex.Length - 1) = Condition.subindex
                        taken = True
                        Exit For
                    End If
                    If Not taken And Condition.subindex = 0 Then
                        ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(s)._IsCondition = True
                        taken = True
                    End If
                End If
            Next s
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads one ProcessDataIn or ProcessDataOut element. SafeBytes is the byte count taken from
    ''' the safety variable, or 0 when no marking applies.
    ''' </summary>
    Private Function ReadIODDProcessDataIO(ByRef sIODD As String, Path As String, ByRef ProcessDataIO As s_ProcessDataIO, SafeBytes As Integer) As Boolean
        ProcessDataIO.id = xLib.XmlGetValue(sIODD, Path, "id")

        ReadIODDDatatype(sIODD, Path & "\Datatype", ProcessDataIO.Datatype)
        ReadIODDDatatypeRef(sIODD, Path, ProcessDataIO.DatatypeRef)

        If SafeBytes > 0 Then
            If Not IsNothing(ProcessDataIO.Datatype.RecordItem) Then
                For i = 0 To ProcessDataIO.Datatype.RecordItem.Length - 1
                    ' An item is marked when its bitOffset lies in the last SafeBytes bytes of the
                    ' record. Example: Datatype.bitLength 64 and SafeBytes 4 give a limit of 64 -
                    ' 32 = 32, so items at bit offsets 32 and 48 are marked and one at 16 is not.
                    ' The limit uses Datatype.bitLength, not the element's bitLength read below.
                    If Val(ProcessDataIO.Datatype.RecordItem(i).bitOffset) >= (ProcessDataIO.Datatype.bitLength - SafeBytes * 8) Then
                        ProcessDataIO.Datatype.RecordItem(i).safeItem = True
                    End If
                Next
            End If
        End If

        ' The element's own bitLength attribute is read after the marking and does not influence
        ' it.
        ProcessDataIO.bitLength = Val(xLib.XmlGetValue(sIODD, Path, "bitLength"))

        ProcessDataIO.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Name", "textId")

        Return True
    End Function

    ''' <summary>
    ''' Reads each VariableRef child of a menu or event into a plain list, without line and column
    ''' data.
    ''' </summary>
    Private Function ReadIODDVariableRefs(ByRef sIODD As String, Path As String, ByRef UIVariableRef() As s_UIVariableRef) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\VariableRef"

        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For i = 0 To iVC - 1
            ReDim Preserve UIVariableRef(i)
            sPath = Path & "\VariableRef(" & i & ")"
            Dim ss As Integer = i
            UIVariableRef(ss).gradient = xLib.XmlGetValue(sIODD, sPath, "gradient")
            UIVariableRef(ss).offset = xLib.XmlGetValue(sIODD, sPath, "offset")
            UIVariableRef(ss).unitCode = xLib.XmlGetValue(sIODD, sPath, "unitCode")
            UIVariableRef(ss).accessRightRestriction = GetAccessRights(sIODD, sPath, "accessRightRestriction")
            UIVariableRef(ss).displayFormat = xLib.XmlGetValue(sIODD, sPath, "displayFormat")
            UIVariableRef(ss).buttonValue = xLib.XmlGetValue(sIODD, sPath, "buttonValue")
            ' When there is no buttonValue attribute (Nothing), the value is taken from the Button
            ' child instead.
            If IsNothing(UIVariableRef(ss).buttonValue) Then UIVariableRef(ss).buttonValue = xLib.XmlGetValue(sIODD, sPath & "\Button", "buttonValue")
            UIVariableRef(ss).variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Reads RecordItemRef children into a plain list with the same buttonValue fallback as
    ''' ReadIODDVariableRefs, plus the Byte subindex.
    ''' </summary>
    Private Function ReadIODDUIRecordItemRefs(ByRef sIODD As String, Path As String, ByRef UIRecordItemRef() As s_UIRecordItemRef) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\RecordItemRef"

        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For i = 0 To iVC - 1
            ReDim Preserve UIRecordItemRef(i)
            sPath = Path & "\RecordItemRef(" & i & ")"
            Dim ss As Integer = i
            UIRecordItemRef(ss).gradient = xLib.XmlGetValue(sIODD, sPath, "gradient")
            UIRecordItemRef(ss).offset = xLib.XmlGetValue(sIODD, sPath, "offset")
            UIRecordItemRef(ss).unitCode = xLib.XmlGetValue(sIODD, sPath, "unitCode")
            UIRecordItemRef(ss).accessRightRestriction = GetAccessRights(sIODD, sPath, "accessRightRestriction")
            UIRecordItemRef(ss).displayFormat = xLib.XmlGetValue(sIODD, sPath, "displayFormat")
            UIRecordItemRef(ss).buttonValue = xLib.XmlGetValue(sIODD, sPath, "buttonValue")
            If IsNothing(UIRecordItemRef(ss).buttonValue) Then UIRecordItemRef(ss).buttonValue = xLib.XmlGetValue(sIODD, sPath & "\Button", "buttonValue")
            UIRecordItemRef(ss).variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
            UIRecordItemRef(ss).subindex = Val(xLib.XmlGetValue(sIODD, sPath, "subindex"))
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Reads each MenuRef child with its menuId and registers its condition on the referenced
    ''' variable.
    ''' </summary>
    Private Function ReadIODDMenuRefs(ByRef sIODD As String, Path As String, ByRef MenuRef() As s_MenuRef) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\MenuRef"

        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For i = 0 To iVC - 1
            ReDim Preserve MenuRef(i)
            sPath = Path & "\MenuRef(" & i & ")"
            Dim ss As Integer = i
            MenuRef(ss).menuId = xLib.XmlGetValue(sIODD, sPath, "menuId")
            ' Condition registration changes the variable collections of this instance, not only
            ' the MenuRef entry.
            ReadIODDCondition(sIODD, sPath, MenuRef(ss).Condition)
        Next i
        Return True
    End Function

#End Region

#Region "IODD StdRefs"

    ''' <summary>
    ''' Builds one UIRef array from VariableRef, RecordItemRef and MenuRef children and orders it by
    ''' Zeile and Spalte.
    ''' </summary>
    Private Function ReadIODDUIRefs(ByRef sIODD As String, Path As String, ByRef UIRef() As s_UIRef) As Boolean
        ' ReDim to -1 gives an empty array, so the three helpers can grow it with UIRef.Length
        ' without a Nothing check.
        ReDim UIRef(-1)
        ' Helper order decides only the layout before sorting; the sort below rearranges entries
        ' of all three kinds together.
        ReadIODDUIVariableRefs(sIODD, Path, UIRef)
        ReadIODDUIRecordItemRefs1(sIODD, Path, UIRef)
        ReadIODDMenuRefs1(sIODD, Path, UIRef)
        If Not IsNothing(UIRef) Then
            Dim sa(UIRef.Length - 1) As Int64
            For i = 0 To UIRef.Length - 1
                ' The key puts Zeile before Spalte padded to seven digits. Example: Zeile 12 and
                ' Spalte 5 give "12" & "0000005" = 120000005, while Zeile 3 and Spalte 40 give
                ' 30000040, which sorts first. A Spalte of eight digits or more is cut to its last
                ' seven.
                sa(i) = Val(UIRef(i).Zeile.ToString & Right("0000000" & UIRef(i).Spalte.ToString, 7))
            Next
            ' Array.Sort with a key array rearranges UIRef in the same order as sa. The sort is
            ' not stable, so entries with equal keys may change their relative order.
            Array.Sort(sa, UIRef)
        End If
    End Function

    ''' <summary>
    ''' Appends VariableRef children to UIRef and gets Zeile and Spalte for each through xLib.GLC,
    ''' using an XPath with the iodd prefix and 1-based positions.
    ''' </summary>
    Private Function ReadIODDUIVariableRefs(ByRef sIODD As String, Path As String, ByRef UIRef() As s_UIRef) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\VariableRef"

        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)

        For i = 0 To iVC - 1
            ' Grows by one per element and writes into the new last slot.
            ReDim Preserve UIRef(UIRef.Length)
            sPath = Path & "\VariableRef(" & i & ")"
            Dim ss As Integer = UIRef.Length - 1

            UIRef(ss).type = eUIRef.UIVariableRef
            ' VariableRefs have no subindex; 0 is stored.
            UIRef(ss).subindex = 0
            UIRef(ss).gradient = xLib.XmlGetValue(sIODD, sPath, "gradient")
            UIRef(ss).offset = xLib.XmlGetValue(sIODD, sPath, "offset")
            UIRef(ss).unitCode = xLib.XmlGetValue(sIODD, sPath, "unitCode")
            UIRef(ss).accessRightRestriction = GetAccessRights(sIODD, sPath, "accessRightRestriction")
            UIRef(ss).displayFormat = xLib.XmlGetValue(sIODD, sPath, "displayFormat")
            UIRef(ss).buttonValue = xLib.XmlGetValue(sIODD, sPath, "buttonValue")
            If IsNothing(UIRef(ss).buttonValue) Then UIRef(ss).buttonValue = xLib.XmlGetValue(sIODD, sPath & "\Button", "buttonValue")

            UIRef(ss).variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
            UIRef(ss).Zeile = 0
            UIRef(ss).Spalte = 0
            Dim lineColumn As String
            ' The path tells whether this is a menu or an event reference, which decides the XPath
            ' container.
            If InStr(sPath, "MenuCollection") > 0 Then
                ' Turns the 0-based Menu(n) part of the path into the 1-based XPath position.
                ' Example: ...\MenuCollection\Menu(3)\VariableRef(0) gives Val("3)\...") = 3, plus
                ' 1 = 4. MenuCollection itself does not match Menu( because a C follows Menu.
                Dim ii As Integer = CInt(Val(Mid(sPath, InStr(sPath, "Menu(") + 5))) + 1
                If UIRef(ss).buttonValue <> "" Then
                    ' In V10 the buttonValue is an attribute of VariableRef and goes to GLC as an
                    ' extra name and value. In later revisions it sits on a Button child and is
                    ' part of the XPath.
                    If IOLCommNetProfile.IOLRevision = iIODI.eIOLRevision.V10 Then
                        lineColumn = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & ii &
                                          "]/iodd:VariableRef[@variableId=""" & UIRef(ss).variableId & """]",
                                          "buttonValue", UIRef(ss).buttonValue, "")
                    Else
                        lineColumn = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & ii &
                                          "]/iodd:VariableRef[@variableId=""" & UIRef(ss).variableId & """]" &
                                          "/iodd:Button[@buttonValue=""" & UIRef(ss).buttonValue & """]", "", "", "")
                    End If
                Else
                    ' Without a button, a non-empty unitCode is passed as the extra name and
                    ' value; otherwise only variableId identifies the element.
                    If UIRef(ss).unitCode <> "" Then
                        lineColumn = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & ii &
                                          "]/iodd:VariableRef[@variableId=""" & UIRef(ss).variableId & """]",
                                          "unitCode", UIRef(ss).unitCode, "")
                    Else
                        lineColumn = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & ii &
                                          "]/iodd:VariableRef[@variableId=""" & UIRef(ss).variableId & """]", "", "", "")
                    End If
                End If
                ' Zeile is the number Val finds from character 6 of the returned text, and Spalte
                ' the number starting 7 characters after the first "column". Example: a text whose
                ' sixth character begins "12" and that contains "column 5" gives Zeile 12 and
                ' Spalte 5.
                UIRef(ss).Zeile = Val(Mid(lineColumn, 6))
                UIRef(ss).Spalte = Val(Mid(lineColumn, InStr(lineColumn, "column") + 7))
            Else
                ' Event references use the Event(n) part of the path the same way, e.g. Event(2)
                ' gives position 3.
                Dim ii As Integer = CInt(Val(Mid(sPath, InStr(sPath, "Event(") + 6))) + 1
                lineColumn = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:EventCollection/iodd:Event[" & ii &
                                     "]/iodd:VariableRef[@variableId=""" & UIRef(ss).variableId & """]", "", "", "")
                UIRef(ss).Zeile = Val(Mid(lineColumn, 6))
                UIRef(ss).Spalte = Val(Mid(lineColumn, InStr(lineColumn, "column") + 7))
            End If
        Next i
        Return True
    End Function


    ''' <summary>
    ''' Appends RecordItemRef children to UIRef with the same lookup as ReadIODDUIVariableRefs,
    ''' adding subindex to the XPath predicate.
    ''' </summary>
    Private Function ReadIODDUIRecordItemRefs1(ByRef sIODD As String, Path As String, ByRef UIRef() As s_UIRef) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\RecordItemRef"

        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)
        For i = 0 To iVC - 1
            ReDim Preserve UIRef(UIRef.Length)
            sPath = Path & "\RecordItemRef(" & i & ")"
            Dim ss As Integer = UIRef.Length - 1

            UIRef(ss).type = eUIRef.UIRecordItemRef
            UIRef(ss).gradient = xLib.XmlGetValue(sIODD, sPath, "gradient")
            UIRef(ss).offset = xLib.XmlGetValue(sIODD, sPath, "offset")
            UIRef(ss).unitCode = xLib.XmlGetValue(sIODD, sPath, "unitCode")
            UIRef(ss).accessRightRestriction = GetAccessRights(sIODD, sPath, "accessRightRestriction")
            UIRef(ss).displayFormat = xLib.XmlGetValue(sIODD, sPath, "displayFormat")
            UIRef(ss).buttonValue = xLib.XmlGetValue(sIODD, sPath, "buttonValue")
            If IsNothing(UIRef(ss).buttonValue) Then UIRef(ss).buttonValue = xLib.XmlGetValue(sIODD, sPath & "\Button", "buttonValue")
            UIRef(ss).variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
            ' subindex is a Byte; a value above 255 throws when assigned.
            UIRef(ss).subindex = Val(xLib.XmlGetValue(sIODD, sPath, "subindex"))
            UIRef(ss).Zeile = 0
            UIRef(ss).Spalte = 0
            Dim lineColumn As String
            If InStr(sPath, "MenuCollection") > 0 Then
                Dim ii As Integer = CInt(Val(Mid(sPath, InStr(sPath, "Menu(") + 5))) + 1
                If UIRef(ss).buttonValue <> "" Then
                    ' For record item refs the buttonValue is always passed as an extra name and
                    ' value, without a revision switch.
                    lineColumn = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & ii &
                                            "]/iodd:RecordItemRef[@variableId=""" & UIRef(ss).variableId & """and @subindex=""" & UIRef(ss).subindex & """]",
                                            "buttonValue", UIRef(ss).buttonValue, "")
                Else
                    If UIRef(ss).unitCode <> "" Then
                        lineColumn = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & ii &
                                          "]/iodd:RecordItemRef[@variableId=""" & UIRef(ss).variableId & """and @subindex=""" & UIRef(ss).subindex & """]",
                                          "unitCode", UIRef(ss).unitCode, "")
                    Else
                        lineColumn = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & ii &
                                          "]/iodd:RecordItemRef[@variableId=""" & UIRef(ss).variableId & """and @subindex=""" & UIRef(ss).subindex & """]", "", "", "")
                    End If
                End If
                UIRef(ss).Zeile = Val(Mid(lineColumn, 6))
                UIRef(ss).Spalte = Val(Mid(lineColumn, InStr(lineColumn, "column") + 7))
            Else
                ' An event record item ref takes its XPath position from Event(n) in the path.
                Dim ii As Integer = CInt(Val(Mid(sPath, InStr(sPath, "Event(") + 6))) + 1
                lineColumn = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:EventCollection/iodd:Event[" & ii &
                                "]/iodd:RecordItemRef[@variableId=""" & UIRef(ss).variableId & """and @subindex=""" & UIRef(ss).subindex & """]", "", "", "")
                UIRef(ss).Zeile = Val(Mid(lineColumn, 6))
                UIRef(ss).Spalte = Val(Mid(lineColumn, InStr(lineColumn, "column") + 7))
            End If
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Appends MenuRef children to UIRef, registers each condition and looks up Zeile and Spalte.
    ''' The XPath always addresses MenuCollection and takes the position from the Menu(n) part of
    ''' the path.
    ''' </summary>
    Private Function ReadIODDMenuRefs1(ByRef sIODD As String, Path As String, ByRef UIRef() As s_UIRef) As Boolean
        Dim iVC As Integer
        Dim sPath As String = Path & "\MenuRef"

        iVC = xLib.XmlGetNumberOfElements(sIODD, sPath)

        For i = 0 To iVC - 1
            ReDim Preserve UIRef(UIRef.Length)
            sPath = Path & "\MenuRef(" & i & ")"
            Dim ss As Integer = UIRef.Length - 1

            UIRef(ss).type = eUIRef.MenuRef
            UIRef(ss).menuId = xLib.XmlGetValue(sIODD, sPath, "menuId")
            ' This second registration of a condition already seen in ReadIODDMenuRefs adds no
            ' duplicate subindex.
            ReadIODDCondition(sIODD, sPath, UIRef(ss).Condition)
            UIRef(ss).Zeile = 0
            UIRef(ss).Spalte = 0
            Dim lineColumn As String
            ' MenuRef( does not match Menu( because R follows Menu, so the position comes from the
            ' enclosing menu.
            Dim ii As Integer = CInt(Val(Mid(sPath, InStr(sPath, "Menu(") + 5))) + 1
            lineColumn = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & ii &
                      "]/iodd:MenuRef[@menuId=""" & UIRef(ss).menuId & """]", "", "", "")
            UIRef(ss).Zeile = Val(Mid(lineColumn, 6))
            UIRef(ss).Spalte = Val(Mid(lineColumn, InStr(lineColumn, "column") + 7))
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Checks if paths and files exist and adds them at the end of the array AssociatedFiles
    ''' </summary>
    Friend Sub AddToAssociatedFiles(file As String, ByRef AssociatedFiles() As s_AssociatedFiles, errorcode As clsErr.Code)
        ' An empty name adds nothing. A non-empty name always adds a new entry, so the same file
        ' referenced twice appears twice.
        If file = "" Then Exit Sub
        ' The parameter shadows the field of the same name. ReadIODD passes that field ByRef, so
        ' growth happens on the field.
        If IsNothing(AssociatedFiles) Then
            ReDim Preserve AssociatedFiles(0)
        Else
            ReDim Preserve AssociatedFiles(AssociatedFiles.Length)
        End If
        Dim s As Integer = AssociatedFiles.Length - 1
        AssociatedFiles(s).Name = file
        If errorcode = clsErr.Code.NoError Then
            If Not IsNothing(file) Then
                ' Existence is checked under vPathToDevices with Dir, which returns an empty
                ' string when no file matches.
                If Dir(vPathToDevices & "\" & file, FileAttribute.Normal) = "" Or file = "" Then
                    AssociatedFiles(s).errorcode = clsErr.Code.NoFile
                Else
                    AssociatedFiles(s).errorcode = clsErr.Code.NoError
                    ' LastWriteTime is stored only for files found.
                    AssociatedFiles(s).LastWriteTime = My.Computer.FileSystem.GetFileInfo(vPathToDevices & "\" & file).LastWriteTime
                End If
            Else
                AssociatedFiles(s).errorcode = clsErr.Code.NoFile
            End If
        Else
            ' A caller-given error code other than NoError is stored as is, without looking for
            ' the file.
            AssociatedFiles(s).errorcode = errorcode
        End If
    End Sub

#End Region

#Region "Language Files"
    ''' <summary>
    ''' Reads Language Files (external Documents)
    ''' </summary>
    ''' <param name="bLF">Byte Array of external Language File</param>
    ''' <param name="CRCIODD">CRC of Byte Array of external Language File</param>
    Public Function ReadExternalTextDocument(ByRef bLF() As Byte, CRCIODD As UInt32) As clsErr.Code
        ' The caller supplies both the bytes and the CRC value. Any Checker.CheckCRC result other
        ' than NoError returns WrongCRC before anything is stored.
        If Checker.CheckCRC(bLF, CRCIODD) <> clsErr.Code.NoError Then Return clsErr.Code.WrongCRC

        Dim utf8 As New UTF8Encoding()
        Dim sIODD As String = utf8.GetString(bLF)

        ' Kontrolle, ob eingelesener Inhalt einen oder mehrere Buchstaben enthält
        If sIODD.Length < 3 Then Return clsErr.Code.NotValide

        ' Kontrolle, ob Datei mit Byte Order Mark beginnt (EF BB BF). Wenn ja, dann erstes Zeichen entfernen
        If bLF(0) = &HEF And bLF(1) = &HBB And bLF(2) = &HBF Then
            ' Same byte order mark handling as ReadIODD; the length test above guarantees the
            ' three bytes read in the condition.
            sIODD = Mid(sIODD, 2)
        End If

        ' Only Language elements under ExternalTextDocument are read, and of those only their Text
        ' children; TextRedefine entries are not taken from these documents.
        Dim Path As String = "ExternalTextDocument\Language"
        Dim iVC As Integer = xLib.XmlGetNumberOfElements(sIODD, Path)
        Dim ii As Integer
        ' New languages go after those already stored. Example: after ReadIODD stored a primary
        ' and two further languages, Count gives 3, so this document's languages fill slots 3 and
        ' 4. The Language array must already exist, which a completed ReadIODD ensures through its
        ' primary language slot.
        Dim nextLanguage As Integer = Aggregate ee In ExternalTextCollection.Language Into Count()
        For i = 1 To iVC
            Path = "ExternalTextDocument\Language(" & i - 1 & ")"
            ' An unknown xml:lang returns WrongValue; languages stored from earlier elements of
            ' the same document stay.
            If [Enum].IsDefined(GetType(e_Language), xLib.XmlGetValue(sIODD, Path, "xml:lang")) Then
                ReDim Preserve ExternalTextCollection.Language(nextLanguage)
                ExternalTextCollection.Language(nextLanguage).xmllang = [Enum].Parse(GetType(e_Language), xLib.XmlGetValue(sIODD, Path, "xml:lang"))
                Path = "ExternalTextDocument\Language(" & i - 1 & ")\Text"
                ii = xLib.XmlGetNumberOfElements(sIODD, Path)
                For j = 0 To ii - 1
                    ReDim Preserve ExternalTextCollection.Language(nextLanguage).Text(j)
                    Path = "ExternalTextDocument\Language(" & i - 1 & ")\Text(" & j & ")"
                    Dim ss As Integer = nextLanguage
                    Dim ss1 As Integer = j
                    ExternalTextCollection.Language(ss).Text(ss1).id = xLib.XmlGetValue(sIODD, Path, "id")
                    ExternalTextCollection.Language(ss).Text(ss1).value = xLib.XmlGetValue(sIODD, Path, "value")
                Next j
                ' nextLanguage only advances after a language has been stored, so the next language goes
                ' into the following slot.
                nextLanguage = nextLanguage + 1
            Else
                Return clsErr.Code.WrongValue
            End If
        Next i

        ' Also returned when the document has no Language element; then nothing is appended.
        Return clsErr.Code.NoError
    End Function

#End Region


End Class
