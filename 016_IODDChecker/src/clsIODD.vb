' Reads device description XML documents into public nested structures on one clsIODD instance. It
' addresses elements with string paths of element names and zero-based "(n)" indices, which it
' passes to xLib. GetIODDType classifies a file by its root element and namespace.
' ReadIODDForCheck then fills header, identity, datatypes, variables, events, process data, menus,
' network profile and texts through ReadIODDAsElement and its per-element readers, and collects
' the image files those elements reference. ReadIODDLang appends separate language files and must
' run after the main read, because that read cuts the language array back to its primary slot.
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions

''' <summary>
''' An instance holds the state of one parsed document. The readers grow arrays to exactly the
''' counted element number but leave an array untouched when a section has no elements, so a reused
''' instance keeps old data for sections the new file lacks.
''' </summary>
Public Class clsIODD

    ''' <summary>
    ''' One entry per referenced file name. errorcode records whether Dir could find that name when
    ''' it was added.
    ''' </summary>
    Public Structure s_AssociatedFiles
        Dim Name As String
        Dim errorcode As clsErr.Code
    End Structure
    
    Public IODDFilename As String
    ''' <summary>
    ''' Only its first three characters are consulted, in ReadIODDAsElement, to choose between the
    ''' StdDirectParameterRef and DirectParameterOverlay element names.
    ''' </summary>
    Public IODDVersion As String
    ''' <summary>
    ''' Taken from the "encoding" value that ReadIODDForCheck requests with an empty path.
    ''' </summary>
    Public encoding As String

    ''' <summary>
    ''' Filled by xLib.XmlGetAttributes with the "xmlns:" prefix on the IODevice root, next to the
    ''' three single-valued namespace fields below.
    ''' </summary>
    Public xmlNameSpaces() As String
    Public xmlnsxsi As String
    Public xmlns As String
    Public xsischemaLocation As String
    ''' <summary>
    ''' releaseDate is never left unset by ReadIODDAsElement: a missing attribute is replaced by a
    ''' fixed value parsed from a literal.
    ''' </summary>
    Public Structure s_DocumentInfo
        Dim version As String
        Dim releaseDate As DateTime
        Dim copyright As String
    End Structure
    Public DocumentInfo As s_DocumentInfo

    Public Structure s_ISO15745Reference
        Dim ISO15745Part As Integer
        Dim ISO15745Edition As Integer
        Dim ProfileTechnology As String
    End Structure

    ''' <summary>
    ''' ProfileRevision is compared with the exact string "1.00" later to pick between older and
    ''' newer child element and attribute names.
    ''' </summary>
    Public Structure s_ProfileHeader
        Dim ProfileIdentification As String
        Dim ProfileRevision As String
        Dim ProfileName As String
        Dim ProfileSource As String
        Dim ProfileClassID As String
        Dim ISO15745Reference As s_ISO15745Reference
    End Structure
    Public ProfileHeader As s_ProfileHeader


    ''' <summary>
    ''' Holds only the textId attribute of a Name, Description or similar element. The text itself
    ''' is not stored here but appears as s_Text entries in ExternalTextCollection.
    ''' </summary>
    Public Structure s_TextRef
        Dim textId As String
    End Structure


    ''' <summary>
    ''' ProductName and ProductText are read from ProductName/ProductText children when
    ''' ProfileRevision is "1.00", otherwise from Name/Description children.
    ''' </summary>
    Public Structure s_DeviceVariant
        Dim productId As String
        Dim hardwareRevision As String
        Dim firmwareRevision As String
        Dim deviceSymbol As String
        Dim deviceIcon As String

        Dim ProductName As s_TextRef
        Dim ProductText As s_TextRef
    End Structure


    ''' <summary>
    ''' vendorId is a UShort and deviceId a UInt32. They are assigned from Val, so a number beyond
    ''' their range raises an overflow on assignment.
    ''' </summary>
    Public Structure s_DeviceIdentity
        Dim vendorId As UShort
        Dim vendorName As String
        Dim deviceId As UInt32
        Dim VendorText As s_TextRef
        Dim VendorUrl As s_TextRef
        Dim VendorLogo As String
        Dim DeviceFamily As s_TextRef
        Dim DeviceName As s_TextRef
        ''' <summary>
        ''' Grown one slot per DeviceVariant element. It stays Nothing on a fresh instance when the
        ''' document has none.
        ''' </summary>
        Dim DeviceVariantCollection As s_DeviceVariant()
    End Structure


    ''' <summary>
    ''' The flags come from StrToBool with False as the second argument for each attribute.
    ''' </summary>
    Public Structure s_Features
        Dim blockParameter As Boolean
        Dim dataStorage As Boolean
        Dim SupportedAccessLocks As s_SupportedAccessLocks
        Dim profileCharacteristic As String
    End Structure


    Public Structure s_DatatypeRef
        Dim datatypeId As String
    End Structure


    ''' <summary>
    ''' A single shape for every simple type. ReadIODDSimpleDatatype fills only the fields that
    ''' belong to its xsitype, so the others keep their defaults.
    ''' </summary>
    Public Structure s_SimpleDatatype
        Dim xsitype As String
        Dim id As String
        Dim Name As s_TextRef
        Dim SingleValue() As s_SingleValue
        Dim ValueRange() As s_ValueRange
        Dim bitLength As Integer
        Dim fixedLength As Integer
        Dim encoding As String
    End Structure


    ''' <summary>
    ''' The underscore fields are class references, so copying a record item structure makes both
    ''' copies point at the same clsInstanceValue objects. None of the readers in this class set
    ''' them.
    ''' </summary>
    Public Structure s_RecordItem
        Dim subindex As Byte
        Dim bitOffset As String
        Dim accessRightRestriction As String
        Dim SimpleDatatype As s_SimpleDatatype
        Dim DatatypeRef As s_DatatypeRef
        Dim Name As s_TextRef
        Dim Description As s_TextRef

        Public _defaultValue As String
        Public _InstanceValue As clsInstanceValue
        Public _InstanceValue2 As clsInstanceValue
        Public _DeviceValue As clsInstanceValue
        Public _ChangedValue As clsInstanceValue
        Public _IsCondition As Boolean
    End Structure


    ''' <summary>
    ''' One structure covers every datatype kind. xsitype tells which of SimpleDatatype, RecordItem,
    ''' SingleValue, ValueRange, bitLength, fixedLength and encoding ReadIODDDatatype filled.
    ''' </summary>
    Public Structure s_Datatype
        Dim xsitype As String
        Dim id As String
        Dim Name As s_TextRef
        Dim subindexAccessSupported As Boolean
        Dim count As Integer
        Dim SimpleDatatype As s_SimpleDatatype
        Dim DatatypeRef As s_DatatypeRef
        Dim SingleValue() As s_SingleValue
        Dim ValueRange() As s_ValueRange
        Dim bitLength As Integer
        Dim fixedLength As Integer
        Dim RecordItem() As s_RecordItem
        Dim encoding As String
        
        ''' <summary>
        ''' Linear search returning the index of the first record item whose subindex equals the
        ''' argument, or -1 if none does. RecordItem must not be Nothing, since its Length is read
        ''' directly; a datatype that is not RecordT never gets one allocated.
        ''' </summary>
        Public Function findRecordItem(subindex As UInt16) As Integer
            For i As Integer = 0 To RecordItem.Length - 1
                If RecordItem(i).subindex = subindex Then Return i
            Next
            Return -1
        End Function
    End Structure


    ''' <summary>
    ''' Each array inside stays Nothing when its section has no elements, so callers need IsNothing
    ''' checks before using Length.
    ''' </summary>
    Public Structure s_DeviceFunction
        Dim Features As s_Features
        Dim DatatypeCollection() As s_Datatype
        Dim VariableCollection As s_VariableCollection
        Dim ProcessDataCollection() As s_ProcessData
        Dim ErrorTypeCollection As s_ErrorTypeCollection
        Dim EventCollection As s_EventCollection
        Dim UserInterface As s_UserInterface
    End Structure


    Public Structure s_ProfileBody
        Dim DeviceIdentity As s_DeviceIdentity
        Dim DeviceFunction As s_DeviceFunction
    End Structure
    Public ProfileBody As s_ProfileBody

    
    ''' <summary>
    ''' baudrate is filled from "baudrate" for ProfileRevision "1.00" and from "bitrate" otherwise.
    ''' sioSupported passes True rather than False as the StrToBool second argument.
    ''' </summary>
    Public Structure s_PhysicalLayer
        Dim physics As String
        Dim baudrate As String
        Dim minCycleTime As String
        Dim sioSupported As Boolean
        Dim Connection() As s_Connection
        Dim mSequenceCapability As Byte
    End Structure


    Public Structure s_TransportLayers
        Dim PhysicalLayer As s_PhysicalLayer
    End Structure


    ''' <summary>
    ''' subindex 0 makes ReadIODDCondition mark the whole variable. A nonzero subindex is also
    ''' recorded in the variable's _ConditionSubindex list.
    ''' </summary>
    Public Structure s_Condition
        Dim variableId As String
        Dim subindex As Byte
        Dim value As String
    End Structure


    ''' <summary>
    ''' Exactly nine wire slots exist. ReadIODDAsElement queries Wire1 to Wire9 by name for every
    ''' connection, whether or not the element is present.
    ''' </summary>
    Public Structure s_Connection
        Dim xsitype As String
        Dim ProductRef() As String
        Dim Description As s_TextRef
        Dim Wire1 As s_Wire
        Dim Wire2 As s_Wire
        Dim Wire3 As s_Wire
        Dim Wire4 As s_Wire
        Dim Wire5 As s_Wire
        Dim Wire6 As s_Wire
        Dim Wire7 As s_Wire
        Dim Wire8 As s_Wire
        Dim Wire9 As s_Wire
    End Structure


    Public Structure s_Wire
        Dim color As String
        Dim wireFunction As String
        Dim Name As s_TextRef
    End Structure


    ''' <summary>
    ''' UIRef and VariableRef are filled from the same VariableRef children. UIRef additionally
    ''' holds record item and menu references, sorted by position.
    ''' </summary>
    Public Structure s_Event
        Dim code As UInt32
        Dim type As String
        Dim mode As String
        Dim Name As s_TextRef
        Dim Description As s_TextRef
        Dim UIRef() As s_UIRef
        Dim VariableRef() As s_UIVariableRef
    End Structure


    Public Structure s_EventTrigger
        Dim appearValue As Byte
        Dim disappearValue As Byte
    End Structure


    ''' <summary>
    ''' Numbering starts at 1, so the enum default 0 matches no named state. That is why
    ''' clsInstanceValue's constructor sets empty explicitly.
    ''' </summary>
    Public Enum e_VariableState
        empty = 1
        initial = 2
        database = 3
        device = 4
        changed = 5
        readerror = 6
        writeerror = 7
    End Enum

    ''' <summary>
    ''' A mutable reference holder for one value and its read/write status, shared by every
    ''' structure copy that points at it.
    ''' </summary>
    Public Class clsInstanceValue
        Public Value As String
        Public State As e_VariableState
        Public Err As UInt16

        Sub New()
            Value = Nothing
            State = e_VariableState.empty
        End Sub

        ''' <summary>
        ''' Copies the value, state and error fields one by one, so the two objects stay independent
        ''' afterwards.
        ''' </summary>
        Public Sub CopyFrom(ByRef iv As clsInstanceValue)
            Value = iv.Value
            State = iv.State
            Err = iv.Err
        End Sub
    End Class

    ''' <summary>
    ''' Config1 to Config3 share this shape. Each gets index and testValue from its own Test\ConfigN
    ''' element.
    ''' </summary>
    Public Structure s_Test_Config123
        Dim index As UInt16
        Dim testValue As String
    End Structure


    ''' <summary>
    ''' EventTrigger entries hold Byte values from Val, so a number above 255 overflows on
    ''' assignment.
    ''' </summary>
    Public Structure s_Test_Config7
        Dim index As UInt16
        Dim EventTrigger() As s_EventTrigger
    End Structure


    Public Structure s_Test
        Dim Config1 As s_Test_Config123
        Dim Config2 As s_Test_Config123
        Dim Config3 As s_Test_Config123
        Dim Config7 As s_Test_Config7
    End Structure


    Public Structure s_StdSingleValueRef
        Dim value As String
    End Structure


    Public Structure s_StdValueRangeRef
        Dim lowerValue As String
        Dim upperValue As String
    End Structure


    ''' <summary>
    ''' Each std record item reference reads its own four value lists, using its indexed path as
    ''' parent.
    ''' </summary>
    Public Structure s_StdRecordItemRef
        Dim subindex As Byte
        Dim StdSingleValueRef() As s_StdSingleValueRef
        Dim StdValueRangeRef() As s_StdValueRangeRef
        Dim SingleValue() As s_SingleValue
        Dim ValueRange() As s_ValueRange
        Dim defaultValue As String
    End Structure


    Public Structure s_RecordItemInfo
        Dim subindex As Byte
        Dim defaultValue As String
        Dim modifiesOtherVariables As Boolean
        Dim excludedFromDataStorage As Boolean
    End Structure


    Public Structure s_StdVariableRef
        Dim id As String
        Dim defaultValue As String
        Dim fixedLengthRestriction As String
        Dim excludedFromDataStorage As Boolean
        Dim StdSingleValueRef() As s_StdSingleValueRef
        Dim StdValueRangeRef() As s_StdValueRangeRef
        Dim SingleValue() As s_SingleValue
        Dim ValueRange() As s_ValueRange
        Dim StdRecordItemRef() As s_StdRecordItemRef
        ''' <summary>
        ''' Maintained by ReadIODDCondition: _IsCondition is set on a match, and each distinct
        ''' nonzero condition subindex is appended once to _ConditionSubindex.
        ''' </summary>
        Public _IsCondition As Boolean
        Public _ConditionSubindex() As Integer
    End Structure


    ''' <summary>
    ''' Both Datatype and DatatypeRef are read for each variable. Whichever child is absent leaves
    ''' that member with whatever xLib returns for a missing element.
    ''' </summary>
    Public Structure s_Variable
        Dim id As String
        Dim index As UInt16
        Dim accessRights As String
        Dim defaultValue As String
        Dim dynamic As Boolean
        Dim modifiesOtherVariables As Boolean
        Dim excludedFromDataStorage As Boolean
        Dim mandatory As Boolean
        Dim Datatype As s_Datatype
        Dim DatatypeRef As s_DatatypeRef
        Dim RecordItemInfo() As s_RecordItemInfo
        Dim Name As s_TextRef
        Dim Description As s_TextRef

        ''' <summary>
        ''' These arrays hold references to clsInstanceValue objects, so structure copies share
        ''' them. The readers here do not fill them.
        ''' </summary>
        Public _InstanceValue() As clsInstanceValue
        Public _InstanceValue2() As clsInstanceValue
        Public _DeviceValue() As clsInstanceValue
        Public _ChangedValue() As clsInstanceValue
        Public _IsCondition As Boolean
        Public _ConditionSubindex() As Integer
    End Structure


    Public Structure s_VariableU
        Dim id As String
        Dim index As UInt16
        Dim subindex As Byte
        Dim accessRights As String
        Dim defaultValue As String
        Dim dynamic As Boolean
        Dim modifiesOtherVariables As Boolean
        Dim excludedFromDataStorage As Boolean
        Dim mandatory As Boolean
        Dim Datatype As s_Datatype
        Dim RecordItemInfo() As s_RecordItemInfo
        Dim Name As s_TextRef
        Dim Description As s_TextRef

        Dim bitOffset As String
        Dim InstanceValue As String
    End Structure


    ''' <summary>
    ''' DirectParameterOverlay is a structure, so it always exists. ReadIODDAsElement resets it to
    ''' all defaults when the document does not contain exactly one matching element.
    ''' </summary>
    Public Structure s_VariableCollection
        Dim StdVariableRef() As s_StdVariableRef
        Dim DirectParameterOverlay As s_DirectParameterOverlay
        Dim Variable() As s_Variable
    End Structure


    Public Structure s_ProcessData
        Dim id As String
        Dim Condition As s_Condition
        Dim ProcessDataIn As s_ProcessDataIO
        Dim ProcessDataOut As s_ProcessDataIO
    End Structure


    Public Structure s_ProcessDataIO
        Dim id As String
        Dim Datatype As s_Datatype
        Dim DatatypeRef As s_DatatypeRef
        Dim bitLength As Integer
        Dim Name As s_TextRef
    End Structure


    Public Structure s_ProcessDataRecordItemInfo
        Dim subindex As Byte
        Dim displayFormat As String
        Dim offset As String
        Dim gradient As String
        Dim unitCode As String
    End Structure


    ''' <summary>
    ''' ReadIODDAsElement fills only processDataId and ProcessDataInfo here. ProcessDataInOutId and
    ''' ProcessDataRecordItemInfo are not read in this class.
    ''' </summary>
    Public Structure s_ProcessDataRef
        Dim ProcessDataInOutId As String

        Dim ProcessDataRecordItemInfo() As s_ProcessDataRecordItemInfo
        Dim processDataId As String
        Dim ProcessDataInfo As s_ProcessDataInfo
    End Structure


    Public Structure s_ProcessDataInfo
        Dim gradient As String
        Dim offset As String
        Dim unitCode As String
        Dim displayFormat As String
    End Structure


    Public Structure s_MenuSet
        Dim identificationMenuId As String
        Dim parameterMenuId As String
        Dim observationMenuId As String
        Dim diagnosisMenuId As String
    End Structure


    ''' <summary>
    ''' UIRef merges the VariableRef, RecordItemRef and MenuRef children in position order, while
    ''' the three separate arrays keep document order per kind.
    ''' </summary>
    Public Structure s_Menu
        Dim id As String
        Dim Name As s_TextRef
        Dim UIRef() As s_UIRef  'new after 1.0.1
        Dim VariableRef() As s_UIVariableRef
        Dim MenuRef() As s_MenuRef
        Dim RecordItemRef() As s_UIRecordItemRef
    End Structure


    ''' <summary>
    ''' Three role menu sets, each holding four menu ids read from the menuId attribute of its child
    ''' menus.
    ''' </summary>
    Public Structure s_UserInterface
        Dim ProcessDataRefCollection() As s_ProcessDataRef
        Dim MenuCollection() As s_Menu
        Dim ObserverRoleMenuSet As s_MenuSet
        Dim MaintenanceRoleMenuSet As s_MenuSet
        Dim SpecialistRoleMenuSet As s_MenuSet
    End Structure


    ''' <summary>
    ''' Bounds stay as the attribute strings; no numeric conversion or ordering check happens when
    ''' they are read.
    ''' </summary>
    Public Structure s_ValueRange
        Dim Name As s_TextRef
        Dim upperValue As String
        Dim lowerValue As String
    End Structure


    Public Structure s_SingleValue
        Dim Name As s_TextRef
        Dim value As String
    End Structure


    Public Structure s_SupportedAccessLocks
        Dim localUserInterface As Boolean
        Dim dataStorage As Boolean
        Dim parameter As Boolean
        Dim localParameterization As Boolean
    End Structure


    Public Structure s_ErrorType
        Dim additionalCode As UInt32
        Dim Name As s_TextRef
        Dim Description As s_TextRef
    End Structure


    Public Structure s_ErrorTypeCollection
        Dim ErrorType() As s_ErrorType
        Dim StdErrorTypeRef() As s_StdErrorTypeRef
    End Structure


    Public Structure s_StdErrorTypeRef
        Dim additionalCode As UInt32
    End Structure


    Public Structure s_StdEventRef
        Dim code As UInt32
    End Structure


    ''' <summary>
    ''' The member carries a leading underscore because Event is a reserved word in Visual Basic.
    ''' </summary>
    Public Structure s_EventCollection
        Dim _Event() As s_Event
        Dim StdEventRef() As s_StdEventRef
    End Structure


    Public Structure s_ExternalTextCollection
        Dim Language() As s_Language
    End Structure


    ''' <summary>
    ''' Slot 0 of the containing array is always the primary language. Further slots come from
    ''' Language elements or from ReadIODDLang.
    ''' </summary>
    Public Structure s_Language
        Dim xmllang As String
        Dim Text() As s_Text
        Dim TextRedefine() As s_TextRedefine
    End Structure


    Public Structure s_Text
        Dim id As String
        Dim value As String
    End Structure


    Public Structure s_TextRedefine
        Dim id As String
        Dim value As String
    End Structure


    ''' <summary>
    ''' crc comes from Val on the crc attribute and lands in a UInt32, so a negative or oversized
    ''' number overflows on assignment.
    ''' </summary>
    Public Structure s_Stamp
        Dim crc As UInt32
        Dim Checker As s_Checker
    End Structure
    Public Stamp As s_Stamp


    Public Structure s_Checker
        Dim Name As String
        Dim version As String
    End Structure

    Public CommNetworkProfile As s_CommNetworkProfile
    Public ExternalTextCollection As s_ExternalTextCollection

    ''' <summary>
    ''' Used only by ReadIODDLang to verify a language file against an expected CRC before reading
    ''' it.
    ''' </summary>
    Private Checker As New clsCRC

    ''' <summary>
    ''' Mixes document kinds with the two failure outcomes NotWellFormed and FileNotFound, so
    ''' callers can test one field.
    ''' </summary>
    Public Enum eIODDType
        NoIODDType = 0
        IODevice = 1
        ExternalTextDocument = 2
        StandardDefinitions = 3
        StandardUnitDefinitions = 4
        NotWellFormed = 5
        FileNotFound = 6
        
    End Enum

    ''' <summary>
    ''' ErrCode accompanies the classification. CommNetworkProfileType defaults to
    ''' "IOLinkCommNetworkProfileT" when the profile element has no xsi:type.
    ''' </summary>
    Structure sIODDType
        Dim IODDType As eIODDType
        Dim Version As String
        Dim CommNetworkProfileType As String
        Dim ErrCode As clsErr.Code
    End Structure

    ''' <summary>
    ''' Classifies a file without building the model. Failures map to FileNotFound or NotWellFormed.
    ''' A recognised root element name is passed to GetIODDType1, which checks the namespace. Any
    ''' other root yields NoIODDType with fileTypeError.
    ''' </summary>
    Public Function GetIODDType(Filename As String) As sIODDType
        Dim xReader As TextReader
        Dim sIODD As String
        Dim Reader As XmlReader
        Dim ReturnValue As sIODDType
        Dim ErrCode As clsErr.Code

        ReturnValue.CommNetworkProfileType = ""
        Try
            ' An empty name, or one that Dir cannot find, yields FileNotFound. The Catch maps any
            ' exception from Dir or ReadAllText to the same result.
            If Dir(Filename) = "" Or Filename = "" Then
                ReturnValue.ErrCode = clsErr.Code.fileNotFound
                ReturnValue.IODDType = eIODDType.FileNotFound
                ReturnValue.Version = ""

                Return ReturnValue
            End If

            sIODD = My.Computer.FileSystem.ReadAllText(Filename)
        Catch
            ReturnValue.ErrCode = clsErr.Code.fileNotFound
            ReturnValue.IODDType = eIODDType.FileNotFound
            ReturnValue.Version = ""

            Return ReturnValue
        End Try

        ' The reader works on the text already in memory, and the same string is handed on to
        ' GetIODDType1, so the file is read from disk once here.
        xReader = New StringReader(sIODD)
        Reader = New XmlTextReader(xReader)

        ' Steps past the XML declaration, comments and whitespace to the first element. Any
        ' exception raised while parsing up to that point is reported as NotWellFormed.
        Do
            Try
                Reader.Read()
            Catch
                ReturnValue.ErrCode = clsErr.Code.fileTypeError
                ReturnValue.IODDType = eIODDType.NotWellFormed
                ReturnValue.Version = ""

                Return ReturnValue
            End Try
        Loop While Reader.NodeType <> XmlNodeType.Element

        'read to the first tag that is not a comment or xml line    
        Select Case Reader.Name
            ' Reader.Name is the root element name, which also serves as the path that
            ' GetIODDType1 uses for its attribute lookups.
            Case "IODevice"
                ReturnValue = GetIODDType1(sIODD, Reader.Name, eIODDType.IODevice)
            Case "ExternalTextDocument"
                ReturnValue = GetIODDType1(sIODD, Reader.Name, eIODDType.ExternalTextDocument)
            Case "IODDStandardDefinitions"
                ReturnValue = GetIODDType1(sIODD, Reader.Name, eIODDType.StandardDefinitions)
            Case "IODDStandardUnitDefinitions"
                ReturnValue = GetIODDType1(sIODD, Reader.Name, eIODDType.StandardUnitDefinitions)
            Case Else
                ReturnValue.IODDType = eIODDType.NoIODDType
                ReturnValue.ErrCode = clsErr.Code.fileTypeError
                ReturnValue.Version = ""
        End Select

        ' Readers are closed only on this normal path. The early returns above leave them to
        ' garbage collection.
        Reader.Close()
        xReader.Close()

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Starts from the type chosen by the caller with ErrCode ok, then adds the version from the
    ''' root's xmlns attribute and the network profile type.
    ''' </summary>
    Private Function GetIODDType1(ByRef sIODD As String, Path As String, IODDType As eIODDType) As sIODDType
        Dim ReturnValue As sIODDType
        Dim ns As String


        ReturnValue.IODDType = IODDType
        ReturnValue.ErrCode = clsErr.Code.ok
        ReturnValue.CommNetworkProfileType = ""

        ' The namespace is read from the root element given by Path.
        ns = xLib.XmlGetValue(sIODD, Path, "xmlns")
        If xLib.IsNotWellFormed Then
            'return from GetValue sets this flag on error
            ReturnValue.ErrCode = clsErr.Code.fileTypeError
            ReturnValue.IODDType = eIODDType.NotWellFormed
            ReturnValue.Version = ""

            Return ReturnValue
        End If

        ' The comparison lowercases both sides, so case differences in the namespace do not
        ' matter. The three known values yield versions "1.0", "1.0.1" and "1.1".
        Select Case LCase(ns)
            Case LCase("http://www.io-link.com/IODD/2008/03")
                ReturnValue.Version = "1.0"
            Case LCase("http://www.io-link.com/IODD/2009/11")
                ReturnValue.Version = "1.0.1"
            Case LCase("http://www.io-link.com/IODD/2010/10")
                ReturnValue.Version = "1.1"
            ' An unknown namespace downgrades the result to NoIODDType with fileTypeError.
            ' Execution still continues, so CommNetworkProfileType is filled anyway.
            Case Else
                ReturnValue.ErrCode = clsErr.Code.fileTypeError
                ReturnValue.IODDType = eIODDType.NoIODDType
                ReturnValue.Version = ""
        End Select


        ' GetXsiType passes Nothing through unchanged, which is what lets the next check detect a
        ' missing xsi:type attribute.
        ReturnValue.CommNetworkProfileType = GetXsiType(xLib.XmlGetValue(sIODD, Path & "\CommNetworkProfile", "xsi:type"))

        If IsNothing(ReturnValue.CommNetworkProfileType) Then
            'not found in xsi:type -> possibly IODD 1.0 or 1.0.1: check if a IOLinkCommNetworkProfileT is present
            ReturnValue.CommNetworkProfileType = "IOLinkCommNetworkProfileT"
        End If


        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns fileNotFound for an empty or missing path. It returns ok after reading IODevice,
    ''' StandardDefinitions or StandardUnitDefinitions documents, and fileTypeError for every other
    ''' classification, including ExternalTextDocument. For IODevice it fills the namespace fields,
    ''' the full model via ReadIODDAsElement, and Stamp; for the two definition kinds it fills only
    ''' ExternalTextCollection.
    ''' </summary>
    Public Function ReadIODDForCheck(IODD_File As String, ByRef AssociatedFiles() As s_AssociatedFiles) As clsErr.Code
        Dim s As String, sIODD As String
        Dim ErrCode As clsErr.Code

        If Dir(IODD_File) = "" Or IODD_File = "" Then
            Return clsErr.Code.fileNotFound
        End If

        ' GetIODDType reads and parses the file itself, so each branch below reads the file text a
        ' second time.
        Select Case GetIODDType(IODD_File).IODDType
            Case eIODDType.IODevice
                sIODD = My.Computer.FileSystem.ReadAllText(IODD_File)
                encoding = xLib.XmlGetValue(sIODD, "", "encoding")

                s = "IODevice"


                ' All four namespace values come from attributes of the IODevice root, read before
                ' the body.
                xmlNameSpaces = xLib.XmlGetAttributes(sIODD, s, "xmlns:")
                xmlnsxsi = xLib.XmlGetValue(sIODD, s, "xmlns:xsi")
                xmlns = xLib.XmlGetValue(sIODD, s, "xmlns")
                xsischemaLocation = xLib.XmlGetValue(sIODD, s, "xsi:schemaLocation")


                ' ErrCode is not consulted afterwards. ReadIODDAsElement returns ok on its only
                ' return path anyway.
                ErrCode = ReadIODDAsElement(sIODD, AssociatedFiles)

                s = "IODevice\Stamp"
                ' Val("") gives 0, so a document without a crc attribute stores 0.
                Stamp.crc = Val(xLib.XmlGetValue(sIODD, s, "crc"))
                s = "IODevice\Stamp\Checker"
                Stamp.Checker.Name = xLib.XmlGetValue(sIODD, s, "name")
                Stamp.Checker.version = xLib.XmlGetValue(sIODD, s, "version")

                Return clsErr.Code.ok

            ' The standard definition documents only contribute their text collections. Their root
            ' name becomes the path prefix for GetExternalTextDocument.
            Case eIODDType.StandardDefinitions
                sIODD = My.Computer.FileSystem.ReadAllText(IODD_File)
                GetExternalTextDocument(sIODD, "IODDStandardDefinitions")
                Return clsErr.Code.ok
            Case eIODDType.StandardUnitDefinitions
                sIODD = My.Computer.FileSystem.ReadAllText(IODD_File)
                GetExternalTextDocument(sIODD, "IODDStandardUnitDefinitions")
                Return clsErr.Code.ok
        End Select
        Return clsErr.Code.fileTypeError
    End Function

    ''' <summary>
    ''' Loads the text table of a definitions document. PrimaryLanguage goes into slot 0, then
    ''' Language element n (zero-based) into slot n+1. Example: one primary and two Language
    ''' elements give three slots, with slot 2 taken from Language(1).
    ''' </summary>
    Private Sub GetExternalTextDocument(ByRef sIODD As String, ExTCpath As String)
        Dim s As String, l, i, j, k As Integer

        s = ExTCpath & "\ExternalTextCollection\PrimaryLanguage"

        ' Shrinking or growing to exactly one slot keeps slot 0's existing content but drops every
        ' slot after it, so languages added earlier are discarded.
        ReDim Preserve ExternalTextCollection.Language(0)

        ExternalTextCollection.Language(0).xmllang = xLib.XmlGetValue(sIODD, s, "xml:lang")



        s = ExTCpath & "\ExternalTextCollection\PrimaryLanguage\Text"
        ' When PrimaryLanguage has no Text elements, slot 0 keeps whatever Text array it already
        ' had.
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ExternalTextCollection.Language(0).Text(i)

            s = ExTCpath & "\ExternalTextCollection\PrimaryLanguage\Text(" & i & ")"
            ExternalTextCollection.Language(0).Text(i).id = xLib.XmlGetValue(sIODD, s, "id")
            ExternalTextCollection.Language(0).Text(i).value = xLib.XmlGetValue(sIODD, s, "value")
        Next

        s = ExTCpath & "\ExternalTextCollection\Language"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        ' The loop runs from 1 so that array slot i matches XML index i-1, leaving slot 0 to the
        ' primary language.
        For i = 1 To l
            ReDim Preserve ExternalTextCollection.Language(i)

            s = ExTCpath & "\ExternalTextCollection\Language(" & i - 1 & ")"
            ExternalTextCollection.Language(i).xmllang = xLib.XmlGetValue(sIODD, s, "xml:lang")
            s = ExTCpath & "\ExternalTextCollection\Language(" & i - 1 & ")\Text"
            j = xLib.XmlGetNumberOfElements(sIODD, s)
            For k = 0 To j - 1
                ReDim Preserve ExternalTextCollection.Language(i).Text(k)
                s = ExTCpath & "\ExternalTextCollection\Language(" & i - 1 & ")\Text(" & k & ")"
                ExternalTextCollection.Language(i).Text(k).id = xLib.XmlGetValue(sIODD, s, "id")
                ExternalTextCollection.Language(i).Text(k).value = xLib.XmlGetValue(sIODD, s, "value")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends the Text and TextRedefine entries of one separate language document as a new last
    ''' slot of ExternalTextCollection.Language. Before that, it optionally checks the file's CRC.
    ''' It returns the checksum error unchanged, otherwise ok.
    ''' </summary>
    Public Function ReadIODDLang(LangFile As String, CRC As UInt32) As clsErr.Code
        Dim s As String, s1 As String, sIODD As String
        Dim ErrCode As clsErr.Code
        Dim i, j As Integer


        ' Passing 0 skips the checksum check entirely.
        If CRC <> 0 Then
            ErrCode = Checker.CheckCRC(LangFile, CRC)
            If ErrCode <> clsErr.Code.ok Then
                Return ErrCode
            End If
        End If

        ' Unlike GetIODDType, this read is not inside a Try, so an unreadable file raises an
        ' exception to the caller.
        sIODD = My.Computer.FileSystem.ReadAllText(LangFile)

        s = "ExternalTextDocument\Language"
        ' Paths here carry no index, so the values come from the first Language element of the
        ' language document.
        Dim xmllan As String = xLib.XmlGetValue(sIODD, s, "xml:lang")


        ' Gives an empty array when nothing was loaded before, so the Length-based growth below
        ' also works on a fresh instance.
        If IsNothing(ExternalTextCollection.Language) Then ExternalTextCollection.Language = {}


        ' Resizing to the current Length adds exactly one slot. Example: Length 3 (primary plus
        ' two languages) becomes 4, and slot 3 is filled.
        ReDim Preserve ExternalTextCollection.Language(ExternalTextCollection.Language.Length)

        With ExternalTextCollection.Language(ExternalTextCollection.Language.Length - 1)
            .xmllang = xmllan

            ' s still names the unindexed Language path, so the Text count is taken from the first
            ' Language element, matching the fixed paths in the loop.
            j = xLib.XmlGetNumberOfElements(sIODD, s & "\Text")

            For i = 0 To j - 1
                ReDim Preserve .Text(i)
                s1 = "ExternalTextDocument\Language\Text(" & i & ")"
                .Text(i).id = xLib.XmlGetValue(sIODD, s1, "id")
                .Text(i).value = xLib.XmlGetValue(sIODD, s1, "value")
            Next

            j = xLib.XmlGetNumberOfElements(sIODD, s & "\TextRedefine")

            For i = 0 To j - 1
                ReDim Preserve .TextRedefine(i)
                s1 = "ExternalTextDocument\Language\TextRedefine(" & i & ")"
                .TextRedefine(i).id = xLib.XmlGetValue(sIODD, s1, "id")
                .TextRedefine(i).value = xLib.XmlGetValue(sIODD, s1, "value")
            Next
        End With
        Return clsErr.Code.ok
    End Function

    ''' <summary>
    ''' Only the part matching xsitype "IOLinkCommNetworkProfileT" is read by ReadIODDAsElement. For
    ''' other types the remaining members keep their earlier values.
    ''' </summary>
    Public Structure s_CommNetworkProfile
        Dim xsitype As String
        Dim iolinkRevision As String
        Dim TransportLayers As s_TransportLayers
        Dim Test As s_Test
    End Structure

    ''' <summary>
    ''' Fills DocumentInfo, ProfileHeader, ProfileBody, CommNetworkProfile and
    ''' ExternalTextCollection from the IODevice text, section by section. Each non-empty logo,
    ''' symbol and icon name is appended to AssociatedFiles. Every collection is sized by counting
    ''' elements first, then growing the array one slot per element, so an empty section leaves its
    ''' array unchanged. Returns ok on its only return path.
    ''' </summary>
    Public Function ReadIODDAsElement(ByRef sIODD As String, ByRef AssociatedFiles() As s_AssociatedFiles) As clsErr.Code
        Dim s As String, l, i, j, k, m, n, o, p As Integer
        Dim s1 As String, t As Date

        s = "IODevice\DocumentInfo"
        DocumentInfo.version = xLib.XmlGetValue(sIODD, s, "version")
        s1 = xLib.XmlGetValue(sIODD, s, "releaseDate")
        ' A missing attribute counts as empty here too, because Visual Basic string comparison
        ' treats Nothing like "".
        If s1 <> "" Then
            t = GetDateAndTimeFromString(s1)
            DocumentInfo.releaseDate = t
        Else
            ' The fallback comes from a literal parsed by GetDateAndTimeFromString, so releaseDate
            ' always receives a value from this method.
            DocumentInfo.releaseDate = GetDateAndTimeFromString("1.1.2000")
        End If
        DocumentInfo.copyright = xLib.XmlGetValue(sIODD, s, "copyright")

        s = "IODevice\ProfileHeader"
        ' These header fields are child elements rather than attributes, and an empty attribute
        ' name is passed for each of them.
        ProfileHeader.ProfileIdentification = xLib.XmlGetValue(sIODD, s & "\ProfileIdentification", "")
        ProfileHeader.ProfileRevision = xLib.XmlGetValue(sIODD, s & "\ProfileRevision", "")
        ProfileHeader.ProfileName = xLib.XmlGetValue(sIODD, s & "\ProfileName", "")
        ProfileHeader.ProfileSource = xLib.XmlGetValue(sIODD, s & "\ProfileSource", "")
        ProfileHeader.ProfileClassID = xLib.XmlGetValue(sIODD, s & "\ProfileClassID", "")

        s = "IODevice\ProfileHeader\ISO15745Reference"
        ' Val yields 0 when the element is missing or starts with non-numeric text.
        ProfileHeader.ISO15745Reference.ISO15745Part = Val(xLib.XmlGetValue(sIODD, s & "\ISO15745Part", ""))
        ProfileHeader.ISO15745Reference.ISO15745Edition = Val(xLib.XmlGetValue(sIODD, s & "\ISO15745Edition", ""))
        ProfileHeader.ISO15745Reference.ProfileTechnology = xLib.XmlGetValue(sIODD, s & "\ProfileTechnology", "")

        ' ProfileBody
        s = "IODevice\ProfileBody\DeviceIdentity"

        ' Val also reads "&H" hex notation, so "&H10" gives 16. A result beyond the UShort or
        ' UInt32 range raises an overflow on assignment.
        ProfileBody.DeviceIdentity.vendorId = Val(xLib.XmlGetValue(sIODD, s, "vendorId"))
        ProfileBody.DeviceIdentity.vendorName = xLib.XmlGetValue(sIODD, s, "vendorName")
        ProfileBody.DeviceIdentity.deviceId = Val(xLib.XmlGetValue(sIODD, s, "deviceId"))

        ProfileBody.DeviceIdentity.VendorText.textId = xLib.XmlGetValue(sIODD, s & "\VendorText", "textId")
        ProfileBody.DeviceIdentity.VendorUrl.textId = xLib.XmlGetValue(sIODD, s & "\VendorUrl", "textId")
        ' The trimmed name is both stored and handed to AddToAssociatedFiles, which records
        ' whether Dir finds it relative to the current directory.
        ProfileBody.DeviceIdentity.VendorLogo = xLib.XMLTrim(xLib.XmlGetValue(sIODD, s & "\VendorLogo", "name"))
        'New 1.10
        AddToAssociatedFiles(ProfileBody.DeviceIdentity.VendorLogo, AssociatedFiles, clsErr.Code.ok)
        ProfileBody.DeviceIdentity.DeviceFamily.textId = xLib.XmlGetValue(sIODD, s & "\DeviceFamily", "textId")
        ProfileBody.DeviceIdentity.DeviceName.textId = xLib.XmlGetValue(sIODD, s & "\DeviceName", "textId")

        s = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        ' j is only an alias of i. Each iteration grows the array to i+1 slots before writing into
        ' slot i.
        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceIdentity.DeviceVariantCollection(i)
            j = i
            s = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant(" & i & ")"

            ProfileBody.DeviceIdentity.DeviceVariantCollection(j).productId = xLib.XmlGetValue(sIODD, s, "productId")
            ProfileBody.DeviceIdentity.DeviceVariantCollection(j).hardwareRevision = xLib.XmlGetValue(sIODD, s, "hardwareRevision")
            ProfileBody.DeviceIdentity.DeviceVariantCollection(j).firmwareRevision = xLib.XmlGetValue(sIODD, s, "firmwareRevision")
            ProfileBody.DeviceIdentity.DeviceVariantCollection(j).deviceSymbol = xLib.XMLTrim(xLib.XmlGetValue(sIODD, s, "deviceSymbol"))
            'New in 1.10
            AddToAssociatedFiles(ProfileBody.DeviceIdentity.DeviceVariantCollection(j).deviceSymbol, AssociatedFiles, clsErr.Code.ok)
            ProfileBody.DeviceIdentity.DeviceVariantCollection(j).deviceIcon = xLib.XMLTrim(xLib.XmlGetValue(sIODD, s, "deviceIcon"))
            'New in 1.10
            AddToAssociatedFiles(ProfileBody.DeviceIdentity.DeviceVariantCollection(j).deviceIcon, AssociatedFiles, clsErr.Code.ok)

            ' Only the exact string "1.00" selects the old element names. Any other revision,
            ' including an empty one, reads the Name and Description children.
            If ProfileHeader.ProfileRevision = "1.00" Then
                ProfileBody.DeviceIdentity.DeviceVariantCollection(j).ProductName.textId = xLib.XmlGetValue(sIODD, s & "\ProductName", "textId")
                ProfileBody.DeviceIdentity.DeviceVariantCollection(j).ProductText.textId = xLib.XmlGetValue(sIODD, s & "\ProductText", "textId")
            Else
                ProfileBody.DeviceIdentity.DeviceVariantCollection(j).ProductName.textId = xLib.XmlGetValue(sIODD, s & "\Name", "textId")
                ProfileBody.DeviceIdentity.DeviceVariantCollection(j).ProductText.textId = xLib.XmlGetValue(sIODD, s & "\Description", "textId")
            End If
        Next

        s = "IODevice\ProfileBody\DeviceFunction\Features"
        ProfileBody.DeviceFunction.Features.blockParameter = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "blockParameter"), False)
        ProfileBody.DeviceFunction.Features.dataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "dataStorage"), False)
        ProfileBody.DeviceFunction.Features.profileCharacteristic = xLib.XmlGetValue(sIODD, s, "profileCharacteristic")


        s = "IODevice\ProfileBody\DeviceFunction\Features\SupportedAccessLocks"
        ProfileBody.DeviceFunction.Features.SupportedAccessLocks.dataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "dataStorage"), False)
        ProfileBody.DeviceFunction.Features.SupportedAccessLocks.localParameterization = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "localParameterization"), False)
        ProfileBody.DeviceFunction.Features.SupportedAccessLocks.localUserInterface = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "localUserInterface"), False)
        ProfileBody.DeviceFunction.Features.SupportedAccessLocks.parameter = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "parameter"), False)

        ' Datatypes keep document order, and each one is parsed fully by ReadIODDDatatype
        ' according to its xsi:type.
        s = "IODevice\ProfileBody\DeviceFunction\DatatypeCollection\Datatype"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceFunction.DatatypeCollection(i)
            s = "IODevice\ProfileBody\DeviceFunction\DatatypeCollection\Datatype(" & i & ")"
            ReadIODDDatatype(sIODD, s, ProfileBody.DeviceFunction.DatatypeCollection(i))
        Next

        ' For each std variable reference, the indexed path s is the parent for five list readers
        ' that pick up its nested value and record item references.
        s = "IODevice\ProfileBody\DeviceFunction\VariableCollection\StdVariableRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)
            j = i
            s = "IODevice\ProfileBody\DeviceFunction\VariableCollection\StdVariableRef(" & i & ")"

            ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(j).id = xLib.XmlGetValue(sIODD, s, "id")
            ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(j).defaultValue = xLib.XmlGetValue(sIODD, s, "defaultValue")
            ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(j).fixedLengthRestriction = xLib.XmlGetValue(sIODD, s, "fixedLengthRestriction")
            ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(j).excludedFromDataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "excludedFromDataStorage"), False)
            ReadIODDStdSingleValueRefs(sIODD, s, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(j).StdSingleValueRef)
            ReadIODDStdValueRangeRefs(sIODD, s, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(j).StdValueRangeRef)
            ReadIODDSingleValues(sIODD, s, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(j).SingleValue)
            ReadIODDValueRanges(sIODD, s, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(j).ValueRange)
            ReadIODDStdRecordItemRefs(sIODD, s, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(j).StdRecordItemRef)
        Next

        ' Mid takes the first three characters, so versions "1.0" and "1.0.1" both use
        ' StdDirectParameterRef, while "1.1" or an empty IODDVersion uses DirectParameterOverlay.
        If Mid(IODDVersion, 1, 3) = "1.0" Then
            s = "IODevice\ProfileBody\DeviceFunction\VariableCollection\StdDirectParameterRef"
        Else
            s = "IODevice\ProfileBody\DeviceFunction\VariableCollection\DirectParameterOverlay"
        End If
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        ' Only exactly one element is read. Zero or several reset the overlay, and assigning
        ' Nothing to a structure sets all of its fields to their defaults.
        If l = 1 Then
            ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id = xLib.XmlGetValue(sIODD, s, "id")
            ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.defaultValue = xLib.XmlGetValue(sIODD, s, "defaultValue")
            ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.accessRights = xLib.XmlGetValue(sIODD, s, "accessRights")
            ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.dynamic = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "dynamic"), False)
            ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.excludedFromDataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "excludedFromDataStorage"), False)
            ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.modifiesOtherVariables = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "modifiesOtherVariables"), False)
            ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Name.textId = xLib.XmlGetValue(sIODD, s & "\Name", "textId")
            ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.xsitype = GetXsiType(xLib.XmlGetValue(sIODD, s, "xsi:type"))

            ReadIODDDatatype(sIODD, s & "\Datatype", ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype)
            ReadIODDDatatypeRef(sIODD, s, ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef)
            ' Here the path already ends in RecordItemInfo, which is why ReadIODDRecordItemInfo is
            ' used and not ReadIODDRecordItemInfos.
            ReadIODDRecordItemInfo(sIODD, s & "\RecordItemInfo", ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.RecordItemInfo)
        Else
            ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay = Nothing
        End If

        ' Variables, std variable references and the overlay must be read before events, process
        ' data and menus. ReadIODDCondition, reached from those sections, can only mark holders
        ' that already exist.
        s = "IODevice\ProfileBody\DeviceFunction\VariableCollection\Variable"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.Variable(i)
            j = i
            s = "IODevice\ProfileBody\DeviceFunction\VariableCollection\Variable(" & i & ")"

            ProfileBody.DeviceFunction.VariableCollection.Variable(j).id = xLib.XmlGetValue(sIODD, s, "id")
            ' index is a UInt16, so Val results above 65535 or below 0 overflow on assignment.
            ProfileBody.DeviceFunction.VariableCollection.Variable(j).index = Val(xLib.XmlGetValue(sIODD, s, "index"))
            ProfileBody.DeviceFunction.VariableCollection.Variable(j).accessRights = xLib.XmlGetValue(sIODD, s, "accessRights")
            ProfileBody.DeviceFunction.VariableCollection.Variable(j).defaultValue = xLib.XmlGetValue(sIODD, s, "defaultValue")

            ProfileBody.DeviceFunction.VariableCollection.Variable(j).dynamic = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "dynamic"), False)
            ProfileBody.DeviceFunction.VariableCollection.Variable(j).excludedFromDataStorage = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "excludedFromDataStorage"), False)
            ProfileBody.DeviceFunction.VariableCollection.Variable(j).modifiesOtherVariables = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "modifiesOtherVariables"), False)

            ReadIODDDatatype(sIODD, s & "\Datatype", ProfileBody.DeviceFunction.VariableCollection.Variable(j).Datatype)
            ReadIODDDatatypeRef(sIODD, s, ProfileBody.DeviceFunction.VariableCollection.Variable(j).DatatypeRef)

            ' Unlike the overlay above, this call passes the Variable path, and
            ' ReadIODDRecordItemInfos appends the RecordItemInfo element name itself.
            ReadIODDRecordItemInfos(sIODD, s, ProfileBody.DeviceFunction.VariableCollection.Variable(j).RecordItemInfo)

            ProfileBody.DeviceFunction.VariableCollection.Variable(j).Name.textId = xLib.XmlGetValue(sIODD, s & "\Name", "textId")
            ProfileBody.DeviceFunction.VariableCollection.Variable(j).Description.textId = xLib.XmlGetValue(sIODD, s & "\Description", "textId")
        Next

        s = "IODevice\ProfileBody\DeviceFunction\ErrorTypeCollection\ErrorType"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType(i)
            s = "IODevice\ProfileBody\DeviceFunction\ErrorTypeCollection\ErrorType(" & i & ")"
            j = i

            ' additionalCode is a UInt32 filled through Val, so hex "&H" notation is accepted and
            ' negative numbers overflow.
            ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType(j).additionalCode = Val(xLib.XmlGetValue(sIODD, s, "additionalCode"))
            ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType(j).Name.textId = xLib.XmlGetValue(sIODD, s & "\Name", "textId")
            ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType(j).Description.textId = xLib.XmlGetValue(sIODD, s & "\Description", "textId")
        Next

        s = "IODevice\ProfileBody\DeviceFunction\ErrorTypeCollection\StdErrorTypeRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceFunction.ErrorTypeCollection.StdErrorTypeRef(i)
            s = "IODevice\ProfileBody\DeviceFunction\ErrorTypeCollection\StdErrorTypeRef(" & i & ")"
            j = i

            ProfileBody.DeviceFunction.ErrorTypeCollection.StdErrorTypeRef(j).additionalCode = Val(xLib.XmlGetValue(sIODD, s, "additionalCode"))
        Next

        s = "IODevice\ProfileBody\DeviceFunction\EventCollection\Event"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceFunction.EventCollection._Event(i)
            s = "IODevice\ProfileBody\DeviceFunction\EventCollection\Event(" & i & ")"
            j = i

            ProfileBody.DeviceFunction.EventCollection._Event(j).code = Val(xLib.XmlGetValue(sIODD, s, "code"))
            ProfileBody.DeviceFunction.EventCollection._Event(j).type = xLib.XmlGetValue(sIODD, s, "type")
            ProfileBody.DeviceFunction.EventCollection._Event(j).mode = xLib.XmlGetValue(sIODD, s, "mode")

            ProfileBody.DeviceFunction.EventCollection._Event(j).Name.textId = xLib.XmlGetValue(sIODD, s & "\Name", "textId")
            ProfileBody.DeviceFunction.EventCollection._Event(j).Description.textId = xLib.XmlGetValue(sIODD, s & "\Description", "textId")

            ' The same VariableRef children feed both the plain VariableRef list and the merged,
            ' position-sorted UIRef list.
            ReadIODDVariableRefs(sIODD, s, ProfileBody.DeviceFunction.EventCollection._Event(j).VariableRef)
            ReadIODDUIRefs(sIODD, s, ProfileBody.DeviceFunction.EventCollection._Event(j).UIRef)

        Next

        s = "IODevice\ProfileBody\DeviceFunction\EventCollection\StdEventRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceFunction.EventCollection.StdEventRef(i)
            s = "IODevice\ProfileBody\DeviceFunction\EventCollection\StdEventRef(" & i & ")"
            j = i

            ProfileBody.DeviceFunction.EventCollection.StdEventRef(j).code = Val(xLib.XmlGetValue(sIODD, s, "code"))
        Next

        s = "IODevice\ProfileBody\DeviceFunction\ProcessDataCollection\ProcessData"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceFunction.ProcessDataCollection(i)
            s = "IODevice\ProfileBody\DeviceFunction\ProcessDataCollection\ProcessData(" & i & ")"
            j = i

            ProfileBody.DeviceFunction.ProcessDataCollection(j).id = xLib.XmlGetValue(sIODD, s, "id")
            ' Besides filling Condition, this marks the referenced variable as a condition holder
            ' through ReadIODDCondition.
            ReadIODDCondition(sIODD, s, ProfileBody.DeviceFunction.ProcessDataCollection(j).Condition)
            ReadIODDProcessDataIO(sIODD, s & "\ProcessDataIn", ProfileBody.DeviceFunction.ProcessDataCollection(j).ProcessDataIn)
            ReadIODDProcessDataIO(sIODD, s & "\ProcessDataOut", ProfileBody.DeviceFunction.ProcessDataCollection(j).ProcessDataOut)
        Next

        s = "IODevice\ProfileBody\DeviceFunction\UserInterface\ProcessDataRefCollection\ProcessDataRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i)
            s = "IODevice\ProfileBody\DeviceFunction\UserInterface\ProcessDataRefCollection\ProcessDataRef(" & i & ")"
            j = i

            ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(j).processDataId = xLib.XmlGetValue(sIODD, s, "processDataId")

            ' s is rebuilt from i at the top of each iteration, so appending the child name here
            ' does not affect the next element.
            s = s & "\ProcessDataInfo"

            ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(j).ProcessDataInfo.displayFormat = xLib.XmlGetValue(sIODD, s, "displayFormat")
            ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(j).ProcessDataInfo.gradient = xLib.XmlGetValue(sIODD, s, "gradient")
            ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(j).ProcessDataInfo.offset = xLib.XmlGetValue(sIODD, s, "offset")
            ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(j).ProcessDataInfo.unitCode = xLib.XmlGetValue(sIODD, s, "unitCode")

        Next

        s = "IODevice\ProfileBody\DeviceFunction\UserInterface\MenuCollection\Menu"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve ProfileBody.DeviceFunction.UserInterface.MenuCollection(i)
            s = "IODevice\ProfileBody\DeviceFunction\UserInterface\MenuCollection\Menu(" & i & ")"
            j = i

            ProfileBody.DeviceFunction.UserInterface.MenuCollection(j).id = xLib.XmlGetValue(sIODD, s, "id")
            ProfileBody.DeviceFunction.UserInterface.MenuCollection(j).Name.textId = xLib.XmlGetValue(sIODD, s & "\Name", "textId")

            ' The three typed lists keep document order per kind. ReadIODDUIRefs then merges the
            ' same children into UIRef, ordered by position.
            ReadIODDVariableRefs(sIODD, s, ProfileBody.DeviceFunction.UserInterface.MenuCollection(j).VariableRef)
            ReadIODDMenuRefs(sIODD, s, ProfileBody.DeviceFunction.UserInterface.MenuCollection(j).MenuRef)
            ReadIODDUIRecordItemRefs(sIODD, s, ProfileBody.DeviceFunction.UserInterface.MenuCollection(j).RecordItemRef)
            ReadIODDUIRefs(sIODD, s, ProfileBody.DeviceFunction.UserInterface.MenuCollection(j).UIRef)

        Next

        ' Each of the three role menu sets reads the menuId attribute of four fixed child
        ' elements. A missing child leaves whatever xLib returns for it.
        s = "IODevice\ProfileBody\DeviceFunction\UserInterface\ObserverRoleMenuSet"
        ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.identificationMenuId = xLib.XmlGetValue(sIODD, s & "\IdentificationMenu", "menuId")
        ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.observationMenuId = xLib.XmlGetValue(sIODD, s & "\ObservationMenu", "menuId")
        ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.parameterMenuId = xLib.XmlGetValue(sIODD, s & "\ParameterMenu", "menuId")
        ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.diagnosisMenuId = xLib.XmlGetValue(sIODD, s & "\DiagnosisMenu", "menuId")

        s = "IODevice\ProfileBody\DeviceFunction\UserInterface\MaintenanceRoleMenuSet"
        ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.identificationMenuId = xLib.XmlGetValue(sIODD, s & "\IdentificationMenu", "menuId")
        ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.observationMenuId = xLib.XmlGetValue(sIODD, s & "\ObservationMenu", "menuId")
        ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.parameterMenuId = xLib.XmlGetValue(sIODD, s & "\ParameterMenu", "menuId")
        ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.diagnosisMenuId = xLib.XmlGetValue(sIODD, s & "\DiagnosisMenu", "menuId")

        s = "IODevice\ProfileBody\DeviceFunction\UserInterface\SpecialistRoleMenuSet"
        ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.identificationMenuId = xLib.XmlGetValue(sIODD, s & "\IdentificationMenu", "menuId")
        ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.observationMenuId = xLib.XmlGetValue(sIODD, s & "\ObservationMenu", "menuId")
        ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.parameterMenuId = xLib.XmlGetValue(sIODD, s & "\ParameterMenu", "menuId")
        ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.diagnosisMenuId = xLib.XmlGetValue(sIODD, s & "\DiagnosisMenu", "menuId")

        s = "IODevice\CommNetworkProfile"

        CommNetworkProfile.xsitype = GetXsiType(xLib.XmlGetValue(sIODD, s, "xsi:type"))


        ' Only "IOLinkCommNetworkProfileT" is read. Any other value, after prefix stripping by
        ' GetXsiType, leaves transport layer and test data untouched.
        Select Case CommNetworkProfile.xsitype
            Case "IOLinkCommNetworkProfileT"
                CommNetworkProfile.iolinkRevision = xLib.XmlGetValue(sIODD, s, "iolinkRevision")
                s = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer"

                CommNetworkProfile.TransportLayers.PhysicalLayer.physics = xLib.XmlGetValue(sIODD, s, "physics")
                If ProfileHeader.ProfileRevision = "1.00" Then
                    CommNetworkProfile.TransportLayers.PhysicalLayer.baudrate = xLib.XmlGetValue(sIODD, s, "baudrate")
                Else
                    CommNetworkProfile.TransportLayers.PhysicalLayer.baudrate = xLib.XmlGetValue(sIODD, s, "bitrate")
                End If
                CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime = xLib.XmlGetValue(sIODD, s, "minCycleTime")
                ' sioSupported passes True as the StrToBool second argument, where the other flags
                ' in this method pass False.
                CommNetworkProfile.TransportLayers.PhysicalLayer.sioSupported = xLib.StrToBool(xLib.XmlGetValue(sIODD, s, "sioSupported"), True)
                ' mSequenceCapability is a Byte, so a Val result above 255 overflows on
                ' assignment.
                CommNetworkProfile.TransportLayers.PhysicalLayer.mSequenceCapability = Val(xLib.XmlGetValue(sIODD, s, "mSequenceCapability"))

                s = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer\Connection"
                l = xLib.XmlGetNumberOfElements(sIODD, s)

                For i = 0 To l - 1
                    ReDim Preserve CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(i)
                    s = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer\Connection(" & i & ")"
                    j = i

                    Dim str As String
                    str = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer\Connection(" & j & ")\ProductRef"
                    ' Each connection gets its own ProductRef count, and str holds that
                    ' connection's indexed path so s remains free for the wire reads.
                    o = xLib.XmlGetNumberOfElements(sIODD, str)
                    For k = 0 To o - 1
                        ReDim Preserve CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).ProductRef(k)
                        str = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer\Connection(" & j & ")\ProductRef(" & k & ")"
                        CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).ProductRef(k) = xLib.XmlGetValue(sIODD, str, "productId")
                    Next
                    ' The connection's description textId is read from its Description child.
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Description.textId = xLib.XmlGetValue(sIODD, s & "\Description", "textId")

                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).xsitype = GetXsiType(xLib.XmlGetValue(sIODD, s, "xsi:type"))
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire1.Name.textId = xLib.XmlGetValue(sIODD, s & "\Wire1\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire1.color = xLib.XmlGetValue(sIODD, s & "\Wire1", "color")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire1.wireFunction = xLib.XmlGetValue(sIODD, s & "\Wire1", "function")

                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire2.Name.textId = xLib.XmlGetValue(sIODD, s & "\Wire2\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire2.color = xLib.XmlGetValue(sIODD, s & "\Wire2", "color")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire2.wireFunction = xLib.XmlGetValue(sIODD, s & "\Wire2", "function")

                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire3.Name.textId = xLib.XmlGetValue(sIODD, s & "\Wire3\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire3.color = xLib.XmlGetValue(sIODD, s & "\Wire3", "color")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire3.wireFunction = xLib.XmlGetValue(sIODD, s & "\Wire3", "function")

                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire4.Name.textId = xLib.XmlGetValue(sIODD, s & "\Wire4\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire4.color = xLib.XmlGetValue(sIODD, s & "\Wire4", "color")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire4.wireFunction = xLib.XmlGetValue(sIODD, s & "\Wire4", "function")

                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire5.Name.textId = xLib.XmlGetValue(sIODD, s & "\Wire5\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire5.color = xLib.XmlGetValue(sIODD, s & "\Wire5", "color")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire5.wireFunction = xLib.XmlGetValue(sIODD, s & "\Wire5", "function")

                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire6.Name.textId = xLib.XmlGetValue(sIODD, s & "\Wire6\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire6.color = xLib.XmlGetValue(sIODD, s & "\Wire6", "color")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire6.wireFunction = xLib.XmlGetValue(sIODD, s & "\Wire6", "function")

                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire7.Name.textId = xLib.XmlGetValue(sIODD, s & "\Wire7\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire7.color = xLib.XmlGetValue(sIODD, s & "\Wire7", "color")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire7.wireFunction = xLib.XmlGetValue(sIODD, s & "\Wire7", "function")

                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire8.Name.textId = xLib.XmlGetValue(sIODD, s & "\Wire8\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire8.color = xLib.XmlGetValue(sIODD, s & "\Wire8", "color")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire8.wireFunction = xLib.XmlGetValue(sIODD, s & "\Wire8", "function")

                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire9.Name.textId = xLib.XmlGetValue(sIODD, s & "\Wire9\Name", "textId")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire9.color = xLib.XmlGetValue(sIODD, s & "\Wire9", "color")
                    CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(j).Wire9.wireFunction = xLib.XmlGetValue(sIODD, s & "\Wire9", "function")
                Next

                s = "IODevice\CommNetworkProfile\Test\Config1"
                ' Each ConfigN index is a UInt16 taken through Val, while testValue stays a
                ' string.
                CommNetworkProfile.Test.Config1.index = Val(xLib.XmlGetValue(sIODD, s, "index"))
                CommNetworkProfile.Test.Config1.testValue = xLib.XmlGetValue(sIODD, s, "testValue")

                s = "IODevice\CommNetworkProfile\Test\Config2"
                CommNetworkProfile.Test.Config2.index = Val(xLib.XmlGetValue(sIODD, s, "index"))
                CommNetworkProfile.Test.Config2.testValue = xLib.XmlGetValue(sIODD, s, "testValue")

                s = "IODevice\CommNetworkProfile\Test\Config3"
                CommNetworkProfile.Test.Config3.index = Val(xLib.XmlGetValue(sIODD, s, "index"))
                CommNetworkProfile.Test.Config3.testValue = xLib.XmlGetValue(sIODD, s, "testValue")

                s = "IODevice\CommNetworkProfile\Test\Config7"
                CommNetworkProfile.Test.Config7.index = Val(xLib.XmlGetValue(sIODD, s, "index"))

                s = "IODevice\CommNetworkProfile\Test\Config7\EventTrigger"
                l = xLib.XmlGetNumberOfElements(sIODD, s)

                ' Trigger values go into Byte fields, so a Val result above 255 overflows on
                ' assignment.
                For i = 0 To l - 1
                    ReDim Preserve CommNetworkProfile.Test.Config7.EventTrigger(i)
                    s = "IODevice\CommNetworkProfile\Test\Config7\EventTrigger(" & i & ")"
                    With CommNetworkProfile.Test.Config7.EventTrigger(i)
                        .appearValue = Val(xLib.XmlGetValue(sIODD, s, "appearValue"))
                        .disappearValue = Val(xLib.XmlGetValue(sIODD, s, "disappearValue"))
                    End With
                Next

        End Select

        'primary language der ExternalTextCollection
        s = "IODevice\ExternalTextCollection\PrimaryLanguage"
        ' Cutting the array back to one slot drops every language beyond the primary one,
        ' including slots appended by ReadIODDLang. Language files must therefore be appended
        ' after this read.
        ReDim Preserve ExternalTextCollection.Language(0)

        With ExternalTextCollection.Language(0)
            .xmllang = xLib.XmlGetValue(sIODD, s, "xml:lang")
        End With

        s = "IODevice\ExternalTextCollection\PrimaryLanguage\Text"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        ' Text entries grow one slot per element inside slot 0. When there are none, slot 0 keeps
        ' its earlier Text array.
        For i = 0 To l - 1
            With ExternalTextCollection.Language(0)
                ReDim Preserve .Text(i)

                s = "IODevice\ExternalTextCollection\PrimaryLanguage\Text(" & i & ")"
                With .Text(i)
                    .id = xLib.XmlGetValue(sIODD, s, "id")
                    .value = xLib.XmlGetValue(sIODD, s, "value")
                End With
            End With
        Next

        s = "IODevice\ExternalTextCollection\PrimaryLanguage\TextRedefine"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            With ExternalTextCollection.Language(0)
                ReDim Preserve .TextRedefine(i)

                s = "IODevice\ExternalTextCollection\PrimaryLanguage\TextRedefine(" & i & ")"
                With .TextRedefine(i)
                    .id = xLib.XmlGetValue(sIODD, s, "id")
                    .value = xLib.XmlGetValue(sIODD, s, "value")
                End With
            End With
        Next


        s = "IODevice\ExternalTextCollection\Language"
        l = xLib.XmlGetNumberOfElements(sIODD, s)


        ' As in GetExternalTextDocument, array slot i takes XML index i-1, because slot 0 is
        ' reserved for the primary language.
        For i = 1 To l
            ReDim Preserve ExternalTextCollection.Language(i)

            s = "IODevice\ExternalTextCollection\Language(" & i - 1 & ")"
            ExternalTextCollection.Language(i).xmllang = xLib.XmlGetValue(sIODD, s, "xml:lang")

            '===== TEXT =======
            s = "IODevice\ExternalTextCollection\Language(" & i - 1 & ")\Text"
            m = xLib.XmlGetNumberOfElements(sIODD, s)

            For j = 0 To m - 1
                With ExternalTextCollection.Language(i)
                    ReDim Preserve .Text(j)
                    s = "IODevice\ExternalTextCollection\Language(" & i - 1 & ")\Text(" & j & ")"

                    .Text(j).id = xLib.XmlGetValue(sIODD, s, "id")
                    .Text(j).value = xLib.XmlGetValue(sIODD, s, "value")
                End With
            Next

            '======= TEXTREDEFINE ========
            s = "IODevice\ExternalTextCollection\Language(" & i - 1 & ")\TextRedefine"
            m = xLib.XmlGetNumberOfElements(sIODD, s)


            For j = 0 To m - 1
                With ExternalTextCollection.Language(i)
                    ReDim Preserve .TextRedefine(j)

                    s = "IODevice\ExternalTextCollection\Language(" & i - 1 & ")\TextRedefine(" & j & ")"
                    .TextRedefine(j).id = xLib.XmlGetValue(sIODD, s, "id")
                    .TextRedefine(j).value = xLib.XmlGetValue(sIODD, s, "value")
                End With
            Next
        Next

        Return clsErr.Code.ok

    End Function


    ''' <summary>
    ''' Normalises an xsi:type value for the string comparisons elsewhere. It drops an "iodd:"
    ''' prefix together with anything before it, collapses runs of spaces, tabs and line breaks into
    ''' one space, and trims. Example: " iodd:RecordT " has the prefix at position 2, Mid from 7
    ''' gives "RecordT ", and trimming gives "RecordT". Only the "iodd:" prefix is recognised.
    ''' </summary>
    Private Function GetXsiType(value As String) As String
        ' Nothing is returned as is, so callers can still tell a missing attribute apart.
        ' GetIODDType1 relies on this.
        If IsNothing(value) Then Return value
        Dim regex As System.Text.RegularExpressions.Regex
        Dim ipos As Integer

        If Not IsNothing(value) Then
            'Falls ein Namespace-Präfix vor dem xsi:type Attribut steht, wird dieser entfernt
            ipos = InStr(value, "iodd:")
            If ipos > 0 Then
                value = Mid(value, ipos + 5)
            End If
        End If

        'remove redundant spaces

        regex = New System.Text.RegularExpressions.Regex("[ \t\n\r]+")
        ' The regex only replaces whitespace runs, so a value without whitespace comes back
        ' unchanged apart from the prefix removal.
        value = regex.Replace(value, " ").Trim()
        Return value
    End Function

    ''' <summary>
    ''' Fills one s_Datatype from the element at Path, reading only the attributes and children that
    ''' belong to its xsi:type. Fields for other types keep their defaults. It returns True for
    ''' every type, and unlisted types leave the Select with only xsitype, id and Name set.
    ''' </summary>
    Public Function ReadIODDDatatype(ByRef sIODD As String, Path As String, ByRef Datatype As s_Datatype) As Boolean
        Dim channel As String, j, k, l As Integer
        Dim s As String
        Dim SingleValues() As s_SingleValue, ValueRanges() As s_ValueRange, RecordItem() As s_RecordItem


        channel = Path
        Datatype.xsitype = GetXsiType(xLib.XmlGetValue(sIODD, Path, "xsi:type"))

        Datatype.id = xLib.XmlGetValue(sIODD, Path, "id")
        Datatype.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Name", "textId")

        Select Case Datatype.xsitype
            ' An array type reads both a SimpleDatatype child and a DatatypeRef child, since its
            ' elements may be given either way. subindexAccessSupported uses True as the StrToBool
            ' second argument.
            Case "ArrayT"
                Datatype.subindexAccessSupported = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "subindexAccessSupported"), True)
                Datatype.count = Val(xLib.XmlGetValue(sIODD, Path, "count"))
                ReadIODDSimpleDatatype(sIODD, Path, Datatype.SimpleDatatype)
                ReadIODDDatatypeRef(sIODD, channel, Datatype.DatatypeRef)

            Case "BooleanT"
                ReadIODDSingleValues(sIODD, channel, Datatype.SingleValue)

            Case "Float32T"
                ReadIODDSingleValues(sIODD, Path, Datatype.SingleValue)
                ReadIODDValueRanges(sIODD, Path, Datatype.ValueRange)

            ' Integer types get bitLength plus optional SingleValue and ValueRange lists. channel
            ' and Path hold the same string here.
            Case "IntegerT", "UIntegerT"
                Datatype.bitLength = Val(xLib.XmlGetValue(sIODD, Path, "bitLength"))

                ReadIODDSingleValues(sIODD, channel, Datatype.SingleValue)
                ReadIODDValueRanges(sIODD, channel, Datatype.ValueRange)

            Case "OctetStringT"
                Datatype.fixedLength = Val(xLib.XmlGetValue(sIODD, Path, "fixedLength"))

            ' Record types read their items through ReadIODDRecordItems, which allocates the
            ' RecordItem array that findRecordItem later searches.
            Case "RecordT"
                Datatype.subindexAccessSupported = xLib.StrToBool(xLib.XmlGetValue(sIODD, Path, "subindexAccessSupported"), True)
                Datatype.bitLength = Val(xLib.XmlGetValue(sIODD, Path, "bitLength"))
                ReadIODDRecordItems(sIODD, channel, Datatype.RecordItem)

            Case "StringT"
                Datatype.fixedLength = Val(xLib.XmlGetValue(sIODD, Path, "fixedLength"))
                Datatype.encoding = xLib.XmlGetValue(sIODD, Path, "encoding")


            Case "ProcessDataInUnionT" 'sollte eigentlich nicht mehr drin sein
            Case "ProcessDataOutUnionT"
            Case "ProcessDataUnionT"
            Case "TimeSpanT"
            Case "TimeT"
            Case ""
        End Select

        Return True

    End Function

    ''' <summary>
    ''' Expects Path to point at the RecordItemInfo elements themselves and indexes them directly.
    ''' ReadIODDRecordItemInfos does the same work but appends the element name to a parent path.
    ''' </summary>
    Public Function ReadIODDRecordItemInfo(ByRef sIODD As String, Path As String, ByRef RecordItemInfo() As s_RecordItemInfo) As Boolean
        Dim i, j, k As Integer, s As String

        j = xLib.XmlGetNumberOfElements(sIODD, Path)
        For i = 0 To j - 1
            ReDim Preserve RecordItemInfo(i)
            k = i

            ' subindex is a Byte, so a Val result above 255 overflows on assignment.
            RecordItemInfo(k).subindex = Val(xLib.XmlGetValue(sIODD, Path & "(" & i & ")", "subindex"))
            RecordItemInfo(k).defaultValue = xLib.XmlGetValue(sIODD, Path & "(" & i & ")", "defaultValue")

        Next

        Return True
    End Function

    ''' <summary>
    ''' Reads the SimpleDatatype child of Path with the same per-type rules as ReadIODDDatatype. It
    ''' returns False for an xsitype outside the listed simple types, such as a nested record or
    ''' array; the callers in this class do not check the result.
    ''' </summary>
    Private Function ReadIODDSimpleDatatype(ByRef sIODD As String, Path As String, ByRef SimpleDatatype As s_SimpleDatatype) As Boolean
        Dim channel As String

        channel = Path & "\SimpleDatatype"
        SimpleDatatype.xsitype = GetXsiType(xLib.XmlGetValue(sIODD, channel, "xsi:type"))

        SimpleDatatype.id = xLib.XmlGetValue(sIODD, channel, "id")
        SimpleDatatype.Name.textId = xLib.XmlGetValue(sIODD, channel & "\Name", "textId")

        Select Case SimpleDatatype.xsitype
            Case "BooleanT"
                ReadIODDSingleValues(sIODD, channel, SimpleDatatype.SingleValue)
            Case "Float32T"
                ReadIODDSingleValues(sIODD, channel, SimpleDatatype.SingleValue)                
                ReadIODDValueRanges(sIODD, channel, SimpleDatatype.ValueRange)
            Case "IntegerT", "UIntegerT"
                SimpleDatatype.bitLength = Val(xLib.XmlGetValue(sIODD, channel, "bitLength"))

                ReadIODDSingleValues(sIODD, channel, SimpleDatatype.SingleValue)
                ReadIODDValueRanges(sIODD, channel, SimpleDatatype.ValueRange)

            Case "OctetStringT"
                SimpleDatatype.fixedLength = Val(xLib.XmlGetValue(sIODD, channel, "fixedLength"))

            Case "StringT"
                SimpleDatatype.fixedLength = Val(xLib.XmlGetValue(sIODD, channel, "fixedLength"))
                SimpleDatatype.encoding = xLib.XmlGetValue(sIODD, channel, "encoding")

            Case "TimeSpanT"
            Case "TimeT"
            Case ""
            Case Else
                Return False

        End Select
        Return True

    End Function

    ''' <summary>
    ''' Reads the datatypeId attribute of the DatatypeRef child of Path. A missing child leaves the
    ''' value that xLib returns for absent data.
    ''' </summary>
    Public Function ReadIODDDatatypeRef(ByRef sIODD As String, Path As String, ByRef iodev As s_DatatypeRef) As Boolean

        Dim s As String
        s = Path & "\DatatypeRef"
        iodev.datatypeId = xLib.XmlGetValue(sIODD, s, "datatypeId")

        Return True
    End Function

    ''' <summary>
    ''' Grows the caller's array one slot per SingleValue child. With no children, the array is left
    ''' as passed in, which is Nothing for a fresh structure.
    ''' </summary>
    Private Function ReadIODDSingleValues(ByRef sIODD As String, Path As String, ByRef SingleValue() As s_SingleValue) As Boolean
        Dim s As String
        Dim l, i, j As Integer
        Dim sl As StringReader
        Dim xmlr As XmlReader

        s = Path & "\SingleValue"
        l = xLib.XmlGetNumberOfElements(sIODD, s)
        For i = 0 To l - 1
            ReDim Preserve SingleValue(i)
            j = i
            s = Path & "\SingleValue(" & i & ")"

            SingleValue(j).value = xLib.XmlGetValue(sIODD, s, "value")
            SingleValue(j).Name.textId = xLib.XmlGetValue(sIODD, s & "\Name", "textId")
        Next

        Return True
    End Function

    ''' <summary>
    ''' Same pattern as ReadIODDSingleValues. Bounds are kept as strings, and no check of lower
    ''' against upper is made.
    ''' </summary>
    Private Function ReadIODDValueRanges(ByRef sIODD As String, Path As String, ByRef ValueRange() As s_ValueRange) As Boolean
        Dim s As String
        Dim xmlr As XmlReader
        Dim sl As StringReader
        Dim l, i, j As Integer

        s = Path & "\ValueRange"
        l = xLib.XmlGetNumberOfElements(sIODD, s)
        For i = 0 To l - 1
            ReDim Preserve ValueRange(i)
            j = i
            s = Path & "\ValueRange(" & i & ")"

            ValueRange(j).lowerValue = xLib.XmlGetValue(sIODD, s, "lowerValue")
            ValueRange(j).upperValue = xLib.XmlGetValue(sIODD, s, "upperValue")

            ValueRange(j).Name.textId = xLib.XmlGetValue(sIODD, s & "\Name", "textId")
        Next

        Return True
    End Function

    ''' <summary>
    ''' Each record item reads both a SimpleDatatype child and a DatatypeRef child under its own
    ''' indexed path. subindex goes into a Byte through Val.
    ''' </summary>
    Private Function ReadIODDRecordItems(ByRef sIODD As String, Path As String, ByRef RecordItem() As s_RecordItem) As Boolean
        Dim s As String
        Dim l, i, j As Integer


        s = Path & "\RecordItem"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve RecordItem(i)
            j = i
            s = Path & "\RecordItem(" & i & ")"

            RecordItem(j).subindex = Val(xLib.XmlGetValue(sIODD, s, "subindex"))
            RecordItem(j).bitOffset = xLib.XmlGetValue(sIODD, s, "bitOffset")
            RecordItem(j).accessRightRestriction = xLib.XmlGetValue(sIODD, s, "accessRightRestriction")

            RecordItem(j).Name.textId = xLib.XmlGetValue(sIODD, s & "\Name", "textId")
            RecordItem(j).Description.textId = xLib.XmlGetValue(sIODD, s & "\Description", "textId")

            ReadIODDSimpleDatatype(sIODD, s, RecordItem(j).SimpleDatatype)
            ReadIODDDatatypeRef(sIODD, s, RecordItem(j).DatatypeRef)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Collects only the value attribute of each StdSingleValueRef child, so the referenced value's
    ''' name is not read here.
    ''' </summary>
    Private Function ReadIODDStdSingleValueRefs(ByRef sIODD As String, Path As String, ByRef StdSingleValueRef() As s_StdSingleValueRef) As Boolean
        Dim s As String
        Dim l, i, j As Integer

        s = Path & "\StdSingleValueRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve StdSingleValueRef(i)
            j = i
            s = Path & "\StdSingleValueRef(" & i & ")"

            StdSingleValueRef(j).value = xLib.XmlGetValue(sIODD, s, "value")
        Next

        Return True
    End Function

    ''' <summary>
    ''' Lower and upper bounds of each StdValueRangeRef child are stored as read, without numeric
    ''' conversion.
    ''' </summary>
    Private Function ReadIODDStdValueRangeRefs(ByRef sIODD As String, Path As String, ByRef StdValueRangeRef() As s_StdValueRangeRef) As Boolean
        Dim s As String
        Dim l, i, j As Integer

        s = Path & "\StdValueRangeRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve StdValueRangeRef(i)
            j = i
            s = Path & "\StdValueRangeRef(" & i & ")"

            StdValueRangeRef(j).lowerValue = xLib.XmlGetValue(sIODD, s, "lowerValue")
            StdValueRangeRef(j).upperValue = xLib.XmlGetValue(sIODD, s, "upperValue")
        Next

        Return True
    End Function

    ''' <summary>
    ''' Each StdRecordItemRef gets four nested lists read under its own indexed path, mirroring the
    ''' lists of its parent StdVariableRef.
    ''' </summary>
    Private Function ReadIODDStdRecordItemRefs(ByRef sIODD As String, Path As String, ByRef StdRecordItemRef() As s_StdRecordItemRef) As Boolean
        Dim s As String
        Dim l, i, j As Integer

        s = Path & "\StdRecordItemRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve StdRecordItemRef(i)
            j = i
            s = Path & "\StdRecordItemRef(" & i & ")"

            StdRecordItemRef(j).subindex = Val(xLib.XmlGetValue(sIODD, s, "subindex"))
            StdRecordItemRef(j).defaultValue = xLib.XmlGetValue(sIODD, s, "defaultValue")

            ReadIODDStdSingleValueRefs(sIODD, s, StdRecordItemRef(j).StdSingleValueRef)
            ReadIODDStdValueRangeRefs(sIODD, s, StdRecordItemRef(j).StdValueRangeRef)
            ReadIODDSingleValues(sIODD, s, StdRecordItemRef(j).SingleValue)
            ReadIODDValueRanges(sIODD, s, StdRecordItemRef(j).ValueRange)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Besides the attributes read in ReadIODDAsElement, it carries the condition markers that
    ''' ReadIODDCondition sets when a condition names its id.
    ''' </summary>
    Public Structure s_DirectParameterOverlay
        Dim id As String
        Dim defaultValue As String
        Dim xsitype As String
        Dim Datatype As s_Datatype
        Dim DatatypeRef As s_DatatypeRef
        Dim accessRights As String
        Dim dynamic As Boolean
        Dim modifiesOtherVariables As Boolean
        Dim excludedFromDataStorage As Boolean
        Dim Name As s_TextRef
        Dim RecordItemInfo() As s_RecordItemInfo
        Public _IsCondition As Boolean
        Public _ConditionSubindex() As Integer

    End Structure


    ''' <summary>
    ''' Appends "\RecordItemInfo" to a parent path and reads each indexed child's subindex and
    ''' defaultValue. Variables use this form.
    ''' </summary>
    Public Function ReadIODDRecordItemInfos(ByRef sIODD As String, Path As String, ByRef RecordItemInfo() As s_RecordItemInfo) As Boolean
        Dim s As String
        Dim l, i, j As Integer

        s = Path & "\RecordItemInfo"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve RecordItemInfo(i)
            j = i
            s = Path & "\RecordItemInfo(" & i & ")"

            RecordItemInfo(j).subindex = Val(xLib.XmlGetValue(sIODD, s, "subindex"))
            RecordItemInfo(j).defaultValue = xLib.XmlGetValue(sIODD, s, "defaultValue")
        Next

        Return True
    End Function

    ''' <summary>
    ''' Reads the Condition child of Path. When it names a variable, it marks the matching holder,
    ''' searching Variable entries first, then DirectParameterOverlay, then StdVariableRef. A
    ''' nonzero subindex is added once to that holder's _ConditionSubindex list, while subindex 0
    ''' only sets _IsCondition. It always returns True.
    ''' </summary>
    Private Function ReadIODDCondition(ByRef sIODD As String, Path As String, ByRef Condition As s_Condition) As Boolean
        Dim channel As String
        Dim i, j, k, l As Integer
        Dim found As Boolean

        channel = Path & "\Condition"

        Condition.variableId = xLib.XmlGetValue(sIODD, channel, "variableId")
        Condition.subindex = Val(xLib.XmlGetValue(sIODD, channel, "subindex"))
        Condition.value = xLib.XmlGetValue(sIODD, channel, "value")

        ' Without a Condition element, variableId comes back as Nothing and only the three fields
        ' above are filled. No variable is marked in that case.
        If IsNothing(Condition.variableId) Then
            Return True
        End If

        found = False

        ' entweder in variable, direktparameter oder std Variable nachschauen und dort updaten
        If Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For i = 0 To ProfileBody.DeviceFunction.VariableCollection.Variable.Length - 1
                If ProfileBody.DeviceFunction.VariableCollection.Variable(i).id = Condition.variableId Then
                    ProfileBody.DeviceFunction.VariableCollection.Variable(i)._IsCondition = True
                    If IsNothing(ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex) Then
                        ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex = {}
                    End If
                    ' Setting found here when the subindex is already listed prevents a duplicate
                    ' entry and also keeps the overlay and std reference searches from running.
                    For Each j In ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex
                        If j = Condition.subindex Then found = True
                    Next
                    ' Example: two conditions on the same variable with subindex 2. The first call
                    ' appends 2 and leaves the loop through Exit For. The second finds 2 already
                    ' listed and leaves the list unchanged.
                    If found = False And Condition.subindex > 0 Then
                        ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex.Length)
                        ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex.Length - 1) = Condition.subindex
                        found = True
                        Exit For
                    End If
                    ' A whole-variable condition adds nothing to the subindex list. It only
                    ' ensures _IsCondition is set and stops the later searches.
                    If found = False And Condition.subindex = 0 Then
                        ProfileBody.DeviceFunction.VariableCollection.Variable(i)._IsCondition = True
                        found = True
                    End If
                End If
            Next
        End If

        If found = False Then
            ' DirectParameterOverlay is a structure, and IsNothing on a value type is False, so
            ' whether this branch applies depends on the id comparison alone.
            If Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay) Then
                If ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id = Condition.variableId Then
                    ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay._IsCondition = True
                    If IsNothing(ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay._ConditionSubindex) Then
                        ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay._ConditionSubindex = {}
                    End If
                    For Each k In ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay._ConditionSubindex
                        If k = Condition.subindex Then found = True
                    Next
                    If found = False And Condition.subindex > 0 Then
                        ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay._ConditionSubindex.Length)
                        ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay._ConditionSubindex.Length - 1) = Condition.subindex
                        found = True
                    End If
                End If
            End If
        End If

        ' Std variable references are searched only when neither a Variable nor the overlay
        ' matched, using the same duplicate and subindex rules.
        If found = False AndAlso Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
            For i = 0 To ProfileBody.DeviceFunction.VariableCollection.StdVariableRef.Length - 1
                If ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i).id = Condition.variableId Then
                    ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._IsCondition = True
                    If IsNothing(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex) Then
                        ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex = {}
                    End If
                    For Each l In ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex
                        If l = Condition.subindex Then found = True
                    Next
                    If found = False And Condition.subindex > 0 Then
                        ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex.Length)
                        ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex.Length - 1) = Condition.subindex
                        found = True
                        Exit For
                    End If
                    If found = False And Condition.subindex = 0 Then
                        ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._IsCondition = True
                        found = True
                    End If
                End If

            Next
        End If


        Return True
    End Function

    ''' <summary>
    ''' Reads id, bitLength, Name and both a Datatype child and a DatatypeRef child of a
    ''' ProcessDataIn or ProcessDataOut element.
    ''' </summary>
    Private Function ReadIODDProcessDataIO(ByRef sIODD As String, Path As String, ByRef ProcessDataIO As s_ProcessDataIO) As Boolean
        Dim channel As String

        channel = Path
        ProcessDataIO.id = xLib.XmlGetValue(sIODD, channel, "id")
        ReadIODDDatatype(sIODD, channel & "\Datatype", ProcessDataIO.Datatype)
        ReadIODDDatatypeRef(sIODD, channel, ProcessDataIO.DatatypeRef)
        ProcessDataIO.bitLength = Val(xLib.XmlGetValue(sIODD, channel, "bitLength"))
        ProcessDataIO.Name.textId = xLib.XmlGetValue(sIODD, channel & "\Name", "textId")

        Return True
    End Function

    Structure s_UIVariableRef
        Dim gradient As String
        Dim offset As String
        Dim unitCode As String
        Dim accessRightRestriction As String
        Dim displayFormat As String
        Dim buttonValue As String
        Dim variableId As String
    End Structure

    Structure s_UIRecordItemRef
        Dim gradient As String
        Dim offset As String
        Dim unitCode As String
        Dim accessRightRestriction As String
        Dim displayFormat As String
        Dim buttonValue As String
        Dim variableId As String
        Dim subindex As Byte

    End Structure

    Enum e_UIRef
        UIVariableRef = 0
        UIRecordItemRef = 1
        MenuRef = 2
    End Enum

    ''' <summary>
    ''' type selects which of the shared fields are meaningful. Zeile and Spalte are filled from
    ''' xLib.GLC and combined into the sort key in ReadIODDUIRefs.
    ''' </summary>
    Structure s_UIRef
        Dim type As e_UIRef
        'Besser wiäre hier eine Union
        Dim gradient As String
        Dim offset As String
        Dim unitCode As String
        Dim accessRightRestriction As String
        Dim displayFormat As String
        Dim buttonValue As String
        Dim variableId As String
        Dim subindex As Byte      'wenn typ = UIRecordItemRef

        Dim menuId As String     'wenn typ = MenuRef
        Dim Condition As s_Condition

        'für sortierung für schönere darstellung in clsParameter
        Dim Zeile As Integer
        Dim Spalte As Integer
    End Structure

    ''' <summary>
    ''' Condition is filled through ReadIODDCondition, which also marks the referenced variable as a
    ''' condition holder.
    ''' </summary>
    Structure s_MenuRef
        Dim menuId As String
        Dim Condition As s_Condition
    End Structure


    ''' <summary>
    ''' Fills one s_UIVariableRef per VariableRef child, with no position data and in document
    ''' order.
    ''' </summary>
    Private Function ReadIODDVariableRefs(ByRef sIODD As String, Path As String, ByRef UIVariableRef() As s_UIVariableRef) As Boolean
        Dim s As String
        Dim l, j, i As Integer

        s = Path & "\VariableRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve UIVariableRef(i)
            s = Path & "\VariableRef(" & i & ")"
            j = i

            UIVariableRef(j).gradient = xLib.XmlGetValue(sIODD, s, "gradient")
            UIVariableRef(j).offset = xLib.XmlGetValue(sIODD, s, "offset")
            UIVariableRef(j).unitCode = xLib.XmlGetValue(sIODD, s, "unitCode")
            UIVariableRef(j).accessRightRestriction = xLib.XmlGetValue(sIODD, s, "accessRightRestriction")
            UIVariableRef(j).displayFormat = xLib.XmlGetValue(sIODD, s, "displayFormat")
            UIVariableRef(j).buttonValue = xLib.XmlGetValue(sIODD, s, "buttonValue")
            If IsNothing(UIVariableRef(j).buttonValue) Then UIVariableRef(j).buttonValue = xLib.XmlGetValue(sIODD, s & "\Button", "buttonValue") 'wurde auch schon mal mit Button geschrieben
            UIVariableRef(j).variableId = xLib.XmlGetValue(sIODD, s, "variableId")

        Next

        Return True
    End Function

    ''' <summary>
    ''' Reads a single VariableRef through the unindexed child path, with the same Button fallback
    ''' as the list version.
    ''' </summary>
    Private Function ReadIODDVariableRef(ByRef sIODD As String, Path As String, ByRef UIVariableRef As s_UIVariableRef) As Boolean
        Dim s As String

        s = Path & "\VariableRef"

        UIVariableRef.gradient = xLib.XmlGetValue(sIODD, s, "gradient")
        UIVariableRef.offset = xLib.XmlGetValue(sIODD, s, "offset")
        UIVariableRef.unitCode = xLib.XmlGetValue(sIODD, s, "unitCode")
        UIVariableRef.accessRightRestriction = xLib.XmlGetValue(sIODD, s, "accessRightRestriction")
        UIVariableRef.displayFormat = xLib.XmlGetValue(sIODD, s, "displayFormat")
        UIVariableRef.buttonValue = xLib.XmlGetValue(sIODD, s, "buttonValue")
        If IsNothing(UIVariableRef.buttonValue) Then UIVariableRef.buttonValue = xLib.XmlGetValue(sIODD, s & "\Button", "buttonValue")
        UIVariableRef.variableId = xLib.XmlGetValue(sIODD, s, "variableId")

        Return True
    End Function

    ''' <summary>
    ''' Like ReadIODDVariableRefs, but for RecordItemRef children, and it also reads their subindex
    ''' into a Byte.
    ''' </summary>
    Private Function ReadIODDUIRecordItemRefs(ByRef sIODD As String, Path As String, ByRef UIRecordItemRef() As s_UIRecordItemRef) As Boolean
        Dim s As String
        Dim l, i, j As Integer

        s = Path & "\RecordItemRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve UIRecordItemRef(i)
            j = i
            s = Path & "\RecordItemRef(" & i & ")"

            UIRecordItemRef(j).gradient = xLib.XmlGetValue(sIODD, s, "gradient")
            UIRecordItemRef(j).offset = xLib.XmlGetValue(sIODD, s, "offset")
            UIRecordItemRef(j).unitCode = xLib.XmlGetValue(sIODD, s, "unitCode")
            UIRecordItemRef(j).accessRightRestriction = xLib.XmlGetValue(sIODD, s, "accessRightRestriction")
            UIRecordItemRef(j).displayFormat = xLib.XmlGetValue(sIODD, s, "displayFormat")
            UIRecordItemRef(j).buttonValue = xLib.XmlGetValue(sIODD, s, "buttonValue")
            If IsNothing(UIRecordItemRef(j).buttonValue) Then UIRecordItemRef(j).buttonValue = xLib.XmlGetValue(sIODD, s & "\Button", "buttonValue") 'wurde auch schon mal mit Button geschrieben
            UIRecordItemRef(j).variableId = xLib.XmlGetValue(sIODD, s, "variableId")
            UIRecordItemRef(j).subindex = Val(xLib.XmlGetValue(sIODD, s, "subindex"))
        Next

        Return True
    End Function

    ''' <summary>
    ''' Besides menuId, each menu reference reads its Condition, which also marks the named variable
    ''' as a condition holder.
    ''' </summary>
    Private Function ReadIODDMenuRefs(ByRef sIODD As String, Path As String, ByRef MenuRef() As s_MenuRef) As Boolean
        Dim s As String
        Dim l, i, j As Integer

        s = Path & "\MenuRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve MenuRef(i)
            j = i
            s = Path & "\MenuRef(" & i & ")"

            MenuRef(j).menuId = xLib.XmlGetValue(sIODD, s, "menuId")
            ReadIODDCondition(sIODD, s, MenuRef(j).Condition)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Builds the merged reference list of one menu or event: VariableRefs, then RecordItemRefs,
    ''' then MenuRefs are appended, then all are sorted by position. The Boolean result is never
    ''' assigned, so it is False; callers here ignore it.
    ''' </summary>
    Private Function ReadIODDUIRefs(ByRef sIODD As String, Path As String, ByRef UIRef() As s_UIRef) As Boolean
        Dim bRet As Boolean

        ' ReDim to -1 gives an empty but non-Nothing array, so the helpers can grow it through
        ' UIRef.Length. It also discards entries from any earlier call.
        ReDim UIRef(-1)
        ReadIODDUIVariableRefs(sIODD, Path, UIRef)
        ReadIODDUIRecordItemRefs1(sIODD, Path, UIRef)
        ReadIODDMenuRefs1(sIODD, Path, UIRef)


        Dim lSortfaktor() As Long  'sortfaktor ergibt sich aus 7 stellen Zeilennummer gefolgt von 7Stellen Spaltennr.
        If Not IsNothing(UIRef) Then
            ReDim lSortfaktor(UIRef.Length - 1)
            For i As Integer = 0 To UIRef.Length - 1
                ' Example: Zeile 12 and Spalte 5 give "12" & "0000005", which is 120000005. Zeile
                ' 3 and Spalte 40 give 30000040, which sorts first. A Spalte longer than seven
                ' digits is cut by Right.
                lSortfaktor(i) = Val(UIRef(i).Zeile.ToString + Right("0000000" & UIRef(i).Spalte.ToString, 7))
            Next

            ' Array.Sort reorders UIRef to follow the keys. It is not a stable sort, so entries
            ' with equal keys, for example when no position was found for them, need not keep
            ' reading order.
            Array.Sort(lSortfaktor, UIRef)
        End If


        Return bRet
    End Function

    ''' <summary>
    ''' Appends one s_UIRef of type UIVariableRef per VariableRef child. Each entry also gets the
    ''' position values xLib.GLC reports for the matching element.
    ''' </summary>
    Private Function ReadIODDUIVariableRefs(ByRef sIODD As String, Path As String, ByRef UIRef() As s_UIRef) As Boolean
        Dim s As String
        Dim l, i, j, k As Integer
        Dim sZeile As String, lZeile As Integer
        Dim sspalte As String, lspalte As Integer


        s = Path & "\VariableRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ' Grows the shared array by one slot per element. This needs a non-Nothing array,
            ' which ReadIODDUIRefs provides.
            ReDim Preserve UIRef(UIRef.Length)
            s = Path & "\VariableRef(" & i & ")"
            j = UIRef.Length - 1

            UIRef(j).type = e_UIRef.UIVariableRef
            UIRef(j).subindex = 0
            UIRef(j).gradient = xLib.XmlGetValue(sIODD, s, "gradient")
            UIRef(j).offset = xLib.XmlGetValue(sIODD, s, "offset")
            UIRef(j).unitCode = xLib.XmlGetValue(sIODD, s, "unitCode")
            UIRef(j).accessRightRestriction = xLib.XmlGetValue(sIODD, s, "accessRightRestriction")
            UIRef(j).displayFormat = xLib.XmlGetValue(sIODD, s, "displayFormat")
            UIRef(j).buttonValue = xLib.XmlGetValue(sIODD, s, "buttonValue")
            If IsNothing(UIRef(j).buttonValue) Then UIRef(j).buttonValue = xLib.XmlGetValue(sIODD, s & "\Button", "buttonValue")  'wurde auch schon mal mit Button geschrieben
            UIRef(j).variableId = xLib.XmlGetValue(sIODD, s, "variableId")
            UIRef(j).Zeile = 0
            UIRef(j).Spalte = 0
            ' A path that contains MenuCollection is looked up under the menu; any other path is
            ' treated as belonging to an Event element.
            If InStr(s, "MenuCollection") > 0 Then
                ' Example: for "...MenuCollection\Menu(3)\VariableRef(0)", the first "Menu(" is
                ' the one before 3, because "MenuCollection" is followed by "C". Val reads 3 and
                ' stops at ")", and +1 gives 4 because XPath positions start at 1.
                k = Val(Mid(s, InStr(s, "Menu(") + 5)) + 1
                ' The XPath selects the VariableRef with this variableId in that menu. A
                ' buttonValue, or else a unitCode, is passed along with its value as extra GLC
                ' arguments.
                If UIRef(j).buttonValue <> "" Then
                    sZeile = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & k & "]/iodd:VariableRef[@variableId=""" & UIRef(j).variableId & """]", "buttonValue", UIRef(j).buttonValue, "")
                ElseIf UIRef(j).unitCode <> "" Then
                    sZeile = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & k & "]/iodd:VariableRef[@variableId=""" & UIRef(j).variableId & """]", "unitCode", UIRef(j).unitCode, "")
                Else
                    sZeile = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & k & "]/iodd:VariableRef[@variableId=""" & UIRef(j).variableId & """]", "", "", "")
                End If
                ' Zeile is the number Val reads from character 6 onward, and Spalte is the number
                ' read seven characters after the first "column". If "column" is missing, InStr
                ' gives 0 and Spalte is read from character 7.
                UIRef(j).Zeile = Val(Mid(sZeile, 6))
                UIRef(j).Spalte = Val(Mid(sZeile, InStr(sZeile, "column") + 7))
            Else
                ' "Event(" has six characters, so the number right after it is read. Example:
                ' Event(0) becomes XPath position 1.
                k = Val(Mid(s, InStr(s, "Event(") + 6)) + 1
                sZeile = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:EventCollection/iodd:Event[" & k & "]/iodd:VariableRef[@variableId=""" & UIRef(j).variableId & """]", "", "", "")
                UIRef(j).Zeile = Val(Mid(sZeile, 6))
                UIRef(j).Spalte = Val(Mid(sZeile, InStr(sZeile, "column") + 7))

            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Same procedure as ReadIODDUIVariableRefs, but for RecordItemRef children. The XPath
    ''' predicate also matches the subindex, so several items of one record in a menu resolve to
    ''' their own positions.
    ''' </summary>
    Private Function ReadIODDUIRecordItemRefs1(ByRef sIODD As String, Path As String, ByRef UIRef() As s_UIRef) As Boolean
        Dim s As String
        Dim l, i, j, k As Integer
        Dim sZeile As String, lZeile As Integer
        Dim sspalte As String, lspalte As Integer

        s = Path & "\RecordItemRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve UIRef(UIRef.Length)
            s = Path & "\RecordItemRef(" & i & ")"
            j = UIRef.Length - 1

            UIRef(j).type = e_UIRef.UIRecordItemRef
            UIRef(j).gradient = xLib.XmlGetValue(sIODD, s, "gradient")
            UIRef(j).offset = xLib.XmlGetValue(sIODD, s, "offset")
            UIRef(j).unitCode = xLib.XmlGetValue(sIODD, s, "unitCode")
            UIRef(j).accessRightRestriction = xLib.XmlGetValue(sIODD, s, "accessRightRestriction")
            UIRef(j).displayFormat = xLib.XmlGetValue(sIODD, s, "displayFormat")
            UIRef(j).buttonValue = xLib.XmlGetValue(sIODD, s, "buttonValue")
            If IsNothing(UIRef(j).buttonValue) Then UIRef(j).buttonValue = xLib.XmlGetValue(sIODD, s & "\Button", "buttonValue")  'wurde auch schon mal mit Button geschrieben
            UIRef(j).variableId = xLib.XmlGetValue(sIODD, s, "variableId")
            UIRef(j).subindex = Val(xLib.XmlGetValue(sIODD, s, "subindex"))
            UIRef(j).Zeile = 0
            UIRef(j).Spalte = 0
            If InStr(s, "MenuCollection") > 0 Then
                k = Val(Mid(s, InStr(s, "Menu(") + 5)) + 1
                If UIRef(j).buttonValue <> "" Then
                    sZeile = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & k & "]/iodd:RecordItemRef[@variableId=""" & UIRef(j).variableId & """and @subindex=""" & UIRef(j).subindex & """]", "buttonValue", UIRef(j).buttonValue, "")
                ElseIf UIRef(j).unitCode <> "" Then
                    sZeile = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & k & "]/iodd:RecordItemRef[@variableId=""" & UIRef(j).variableId & """and @subindex=""" & UIRef(j).subindex & """]", "unitCode", UIRef(j).unitCode, "")
                Else
                    sZeile = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & k & "]/iodd:RecordItemRef[@variableId=""" & UIRef(j).variableId & """and @subindex=""" & UIRef(j).subindex & """]", "", "", "")
                End If
                UIRef(j).Zeile = Val(Mid(sZeile, 6))
                UIRef(j).Spalte = Val(Mid(sZeile, InStr(sZeile, "column") + 7))
            Else
                k = Val(Mid(s, InStr(s, "Event(") + 6)) + 1
                sZeile = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:EventCollection/iodd:Event[" & k & "]/iodd:RecordItemRef[@variableId=""" & UIRef(j).variableId & """and @subindex=""" & UIRef(j).subindex & """]", "", "", "")
                UIRef(j).Zeile = Val(Mid(sZeile, 6))
                UIRef(j).Spalte = Val(Mid(sZeile, InStr(sZeile, "column") + 7))

            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Appends MenuRef entries with menuId, Condition and position. The menu position is always
    ''' taken from the "Menu(" part of the path.
    ''' </summary>
    Private Function ReadIODDMenuRefs1(ByRef sIODD As String, Path As String, ByRef UIRef() As s_UIRef) As Boolean
        Dim s As String
        Dim l, i, j As Integer
        Dim sZeile As String, lspalte As Integer
        Dim k As Integer


        s = Path & "\MenuRef"
        l = xLib.XmlGetNumberOfElements(sIODD, s)

        For i = 0 To l - 1
            ReDim Preserve UIRef(UIRef.Length)
            s = Path & "\MenuRef(" & i & ")"
            j = UIRef.Length - 1


            UIRef(j).type = e_UIRef.MenuRef
            UIRef(j).menuId = xLib.XmlGetValue(sIODD, s, "menuId")
            ' Reading the condition also marks the referenced variable, so the variable collection
            ' must already be loaded.
            ReadIODDCondition(sIODD, s, UIRef(j).Condition)
            UIRef(j).Zeile = 0
            UIRef(j).Spalte = 0
            k = Val(Mid(s, InStr(s, "Menu(") + 5)) + 1
            sZeile = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & k & "]/iodd:MenuRef[@menuId=""" & UIRef(j).menuId & """]", "", "", "")
            UIRef(j).Zeile = Val(Mid(sZeile, 6))
            UIRef(j).Spalte = Val(Mid(sZeile, InStr(sZeile, "column") + 7))

        Next

        Return True
    End Function

    ''' <summary>
    ''' Appends one entry per call, with no duplicate check, so a file named by several device
    ''' variants appears once per mention. With errorcode ok, the entry's code reflects whether Dir
    ''' finds the name relative to the current directory; otherwise the given code is stored. Every
    ''' call in this class passes ok.
    ''' </summary>
    Private Sub AddToAssociatedFiles(ByVal file As String, ByRef AssociatedFiles() As s_AssociatedFiles, errorcode As clsErr.Code)
        Dim i As Integer        'letzte Position
        ' Visual Basic string comparison treats Nothing as "", so a missing name also leaves here
        ' without adding an entry.
        If file = "" Then Exit Sub
        If IsNothing(AssociatedFiles) Then
            ' ReDim Preserve on a Nothing array simply creates one slot, which is then filled at
            ' index 0.
            ReDim Preserve AssociatedFiles(0)
        Else
            ReDim Preserve AssociatedFiles(AssociatedFiles.Length)
        End If
        i = AssociatedFiles.Length - 1
        AssociatedFiles(i).Name = file
        If errorcode = clsErr.Code.ok Then
            If Not IsNothing(file) Then
                If Dir(file) = "" Or file = "" Then
                    AssociatedFiles(i).errorcode = clsErr.Code.fileNotFound
                Else
                    AssociatedFiles(i).errorcode = clsErr.Code.ok
                End If
            Else
                AssociatedFiles(i).errorcode = clsErr.Code.fileNotFound
            End If
        Else
            AssociatedFiles(i).errorcode = errorcode
        End If

    End Sub

    ''' <summary>
    ''' Finds the language files that sit next to a main document. It returns FileInfo objects for
    ''' files named after it with a dash and seven wildcard characters before ".xml", excluding the
    ''' main file's own path.
    ''' </summary>
    Public Function GetLanguageFiles(IODD_File As String) As System.IO.FileInfo()
        Dim sFilter, sVerzeichnis As String
        Dim Files As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim FI() As FileInfo
        Dim i, j As Integer

        ' Example: "dev.xml" gives the filter "dev-???????.xml". Cutting four characters assumes a
        ' four-character extension such as ".xml".
        sFilter = Left(GetFile(IODD_File), GetFile(IODD_File).Length - 4) & "-???????.xml"
        sVerzeichnis = GetPath(IODD_File)
        If sVerzeichnis = "" Then
            ' A bare file name lies in the current directory.
            sVerzeichnis = CurDir()
        End If
        ' Only the top level of the directory is searched; subdirectories are not scanned.
        Files = My.Computer.FileSystem.GetFiles(sVerzeichnis, FileIO.SearchOption.SearchTopLevelOnly, sFilter)
        ' The array gets one slot per match. With no matches, ReDim to -1 returns an empty array
        ' rather than Nothing.
        ReDim FI(Files.Count - 1)
        j = 0
        For i = 0 To Files.Count - 1
            ' A match equal to IODD_File as a string gets no FileInfo, and its slot stays Nothing,
            ' so callers must skip Nothing entries.
            If Files.Item(i) <> IODD_File Then
                FI(i) = My.Computer.FileSystem.GetFileInfo(Files.Item(i))
                j = j + 1
            End If
        Next
        Return FI
    End Function

End Class
