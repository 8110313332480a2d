' Defines the value structures that hold a device description in memory, and the private routines
' that write parts of it as XML through an XmlTextWriter. WriteIODDDatatype and
' WriteIODDSimpleDatatype branch on the xsitype string. They hand child collections to the smaller
' writers for single values, value ranges, record items and datatype references.
' WriteIODDProcessDataIO and WriteIODDUIRefs reuse the same writers for process data and
' user-interface references. Each writer emits nothing when its key field (xsitype, id,
' datatypeId, variableId) is empty or its array is Nothing, so an unset structure leaves no trace
' in the output. Each writer closes every element it opens, so the writer is back at the caller's
' level on return.
Imports System
Imports System.IO
Imports System.Linq
Imports System.Xml
Imports System.Xml.Schema
Imports System.Text

#Disable Warning IDE0079 ' Unnötiges Unterdrückungs- bzw. Ausschlusselement entfernen
#Disable Warning IDE1006 ' Benennungsstile
#Disable Warning IDE0049 ' Namen vereinfachen
#Disable Warning IDE0044 ' Schreibgeschützt hinzufügen
#Disable Warning IDE0059 ' Unnötige Zuweisung eines Werts.
#Disable Warning IDE0019 ' Unnötige Prüfung.
#Disable Warning IDE0027 ' Objektinitialisierung vereinfachen.
#Disable Warning IDE0017 ' Objektinitialisierung vereinfachen.

Partial Public Class clsIODD


#Region "IODD File Structure"

#Region "Enum"

    ''' <summary>
    ''' invalid is 0, so an eIODDType field that was never assigned reads as invalid. The other
    ''' members carry explicit numbers, so reordering the lines keeps their stored values.
    ''' </summary>
    Public Enum eIODDType
        invalid = 0
        IODevice = 1
        ExternalTextDocument = 2
        StandardDefinitions = 3
        StandardUnitDefinitions = 4
    End Enum
    ''' <summary>
    ''' Selects which element WriteIODDUIRefs emits for an s_UIRef: VariableRef, RecordItemRef or
    ''' MenuRef. The members are numbered from 0, so an s_UIRef whose type was never set counts as
    ''' UIVariableRef.
    ''' </summary>
    Public Enum e_UIRef
        UIVariableRef
        UIRecordItemRef
        MenuRef
    End Enum

#End Region


    Structure s_AssociatedFiles
        Dim Name As String
        Dim errorcode As clsErr.Code
    End Structure
    Structure s_Checker
        Dim Name As String
        Dim version As String
    End Structure
    Structure s_CommNetworkProfile
        Dim xsitype As String
        Dim iolinkRevision As String
        Dim TransportLayers As s_TransportLayers
    End Structure
    ''' <summary>
    ''' Written by WriteIODDCondition only when variableId is non-empty. A subindex of 0 is treated
    ''' as absent and left out of the output.
    ''' </summary>
    Structure s_Condition
        Dim variableId As String
        Dim subindex As Byte
        Dim value As String
    End Structure

    Structure s_DeviceIdentity
        Dim vendorId As UInt16
        Dim vendorName As String
        Dim deviceId As UInt32
        Dim VendorText As s_TextRef
        Dim VendorUrl As s_TextRef
        Dim VendorLogo As String
        Dim DeviceFamily As s_TextRef
        Dim DeviceVariantCollection() As s_DeviceVariant
    End Structure
    Structure s_DeviceVariant
        Dim productId As String
        Dim hardwareRevision As String
        Dim firmwareRevision As String
        Dim deviceSymbol As String
        Dim deviceIcon As String
        Dim ProductName As s_TextRef
        Dim ProductText As s_TextRef
    End Structure
    ''' <summary>
    ''' One structure serves every datatype kind. xsitype decides which of the fields below
    ''' WriteIODDDatatype reads, and an empty xsitype suppresses the whole element. Fields that
    ''' belong to other kinds are ignored; for example, encoding is read only for StringT.
    ''' </summary>
    Structure s_Datatype
        Dim xsitype As String
        Dim id As String

        'Basetype name element
        Dim Name As s_TextRef

        'ArrayT
        Dim subindexAccessSupported As Boolean
        ''' <summary>
        ''' Written as the count attribute only for ArrayT, converted implicitly to decimal text.
        ''' </summary>
        Dim count As UInt32
        ''' <summary>
        ''' For ArrayT, the element type comes from SimpleDatatype or DatatypeRef. Each is written
        ''' only when its own key field (xsitype or datatypeId) is non-empty.
        ''' </summary>
        Dim SimpleDatatype As s_SimpleDatatype
        Dim DatatypeRef As s_DatatypeRef

        'BooleanT
        Dim SingleValue() As s_SingleValue

        'Float32T
        Dim ValueRange() As s_ValueRange

        ' Integer, UIntErger, OctetString, Stringt
        Dim bitLength As UInt32
        ''' <summary>
        ''' A Byte, so lengths above 255 cannot be held. It is written for OctetStringT and StringT.
        ''' </summary>
        Dim fixedLength As Byte

        'RecordT
        Dim RecordItem() As s_RecordItem

        ' Stringt
        Dim encoding As String
    End Structure
    Structure s_DeviceFunction
        Dim DatatypeCollection() As s_Datatype
        Dim VariableCollection As s_VariableCollection
        Dim ProcessDataCollection() As s_ProcessData
        Dim EventCollection() As s_Event
        Dim UserInterface As s_UserInterface
    End Structure
    Structure s_DatatypeRef
        Dim datatypeId As String
    End Structure
    Structure s_DocumentInfo
        Dim version As String
        Dim releaseDate As Date
        Dim copyright As String
    End Structure
    Structure s_Event
        Dim code As UInt32
        Dim type As String
        Dim mode As String
        Dim Name As s_TextRef
        Dim Description As s_TextRef
        Dim UIRef() As s_UIRef
        Dim VariableRef() As s_UIVariableRef
    End Structure
    Structure s_ExternalTextCollection
        Dim Language() As s_Language
    End Structure
    Structure s_ISO15745Reference
        Dim ISO15745Part As Integer
        Dim ISO15745Edition As Integer
        Dim ProfileTechnology As String
    End Structure
    Structure s_Language
        Dim xmllang As String
        Dim Text() As s_Text
    End Structure
    ''' <summary>
    ''' UIRef carries all three reference kinds in one array, told apart by s_UIRef.type. The three
    ''' arrays after it hold one kind each.
    ''' </summary>
    Structure s_Menu
        Dim id As String

        'Name element of Basetype
        Dim Name As s_TextRef

        'MenuType choice
        Dim UIRef() As s_UIRef
        Dim VariableRef() As s_UIVariableRef
        Dim MenuRef() As s_MenuRef
        Dim RecordItemRef() As s_UIRecordItemRef
    End Structure
    Structure s_MenuRef
        Dim menuId As String
        Dim Condition As s_Condition
    End Structure
    Structure s_MenuSet
        Dim identificationMenuId As String
        Dim parameterMenuId As String
        Dim observationMenuId As String
        Dim diagnosisMenuId As String
    End Structure
    Structure s_PhysicalLayer
        Dim physics As String
        Dim baudrate As String
        Dim minCycleTime As String
        Dim sioSupported As Boolean
    End Structure
    Structure s_ProcessData
        Dim id As String
        Dim Condition As s_Condition
        Dim ProcessDataIn As s_ProcessDataIO
        Dim ProcessDataOut As s_ProcessDataIO
    End Structure
    ''' <summary>
    ''' Serialized by WriteIODDProcessDataIO, which skips the entry when id is empty. For a filled
    ''' entry it always writes bitLength, so an unset length appears as "0".
    ''' </summary>
    Structure s_ProcessDataIO
        Dim id As String
        Dim Datatype As s_Datatype
        Dim DatatypeRef As s_DatatypeRef
        Dim bitLength As Integer
        Dim Name As s_TextRef
    End Structure
    Structure s_ProcessDataRecordItemInfo
        Dim subindex As Byte
        Dim displayFormat As String
        Dim offset As String
        Dim gradient As String
        Dim unitCode As String
    End Structure
    Structure s_ProcessDataRef
        Dim ProcessDataInOutId As String
        Dim ProcessDataRecordItemInfo() As s_ProcessDataRecordItemInfo
    End Structure
    Structure s_ProfileBody
        Dim DeviceIdentity As s_DeviceIdentity
        Dim DeviceFunction As s_DeviceFunction
    End Structure
    Structure s_ProfileHeader
        Dim ProfileIdentification As String
        Dim ProfileRevision As String
        Dim ProfileName As String
        Dim ProfileSource As String
        Dim ProfileClassID As String
        Dim ISO15745Reference As s_ISO15745Reference
    End Structure
    ''' <summary>
    ''' WriteIODDRecordItems always writes subindex, but writes bitOffset and accessRightRestriction
    ''' only when they are non-empty. The underscore fields below are not serialized by
    ''' WriteIODDRecordItems.
    ''' </summary>
    Structure s_RecordItem
        Dim subindex As Byte
        Dim bitOffset As String
        Dim accessRightRestriction As String
        Dim SimpleDatatype As s_SimpleDatatype
        Dim DatatypeRef As s_DatatypeRef
        Dim Name As s_TextRef

        Dim _InstanceValue As String
        Dim _defaultValue As String
        Dim _DeviceValue As String
        Dim _IsCondition As Boolean
    End Structure
    Structure s_RecordItemInfo
        Dim subindex As Byte
        Dim defaultValue As String
    End Structure
    ''' <summary>
    ''' Same layout as s_Datatype but without the ArrayT and RecordT fields, so it has no nested
    ''' type or item list of its own. It is written by WriteIODDSimpleDatatype.
    ''' </summary>
    Structure s_SimpleDatatype
        Dim xsitype As String
        Dim id As String

        'Basetype name element
        Dim Name As s_TextRef

        'BooleanT
        Dim SingleValue() As s_SingleValue

        'Float32T
        Dim ValueRange() As s_ValueRange

        ' Integer, UIntErger, OctetString, Stringt
        Dim bitLength As UInt32
        Dim fixedLength As Byte

        'Stringt
        Dim encoding As String
    End Structure
    Structure s_SingleValue
        Dim Name As s_TextRef
        Dim value As String
    End Structure
    Structure s_Stamp
        Dim crc As UInt32
        Dim Checker As s_Checker
    End Structure
    Structure s_StdDirectParameterRef
        Dim id As String
        Dim defaultValue As String
        Dim xsitype As String
        Dim Datatype As s_Datatype
        Dim DatatypeRef As s_DatatypeRef
        Dim accessRights As String
        Dim dynamic As Boolean
        Dim Name As s_TextRef
        Dim RecordItemInfo() As s_RecordItemInfo

        Dim _IsCondition As Boolean
        Dim _ConditionSubindex() As Int32
    End Structure
    Structure s_StdRecordItemRef
        Dim subindex As Byte
        Dim StdSingleValueRef() As s_StdSingleValueRef
        Dim StdValueRangeRef() As s_StdValueRangeRef
        Dim SingleValue() As s_SingleValue
        Dim ValueRange() As s_ValueRange
    End Structure
    Structure s_StdSingleValueRef
        Dim value As String
    End Structure
    Structure s_StdValueRangeRef
        Dim lowerValue As String
        Dim upperValue As String
    End Structure
    Structure s_StdVariableRef
        Dim id As String
        Dim defaultValue As String
        Dim fixedLengthRestriction As String
        Dim StdSingleValueRef() As s_StdSingleValueRef
        Dim StdValueRangeRef() As s_StdValueRangeRef
        Dim SingleValue() As s_SingleValue
        Dim ValueRange() As s_ValueRange
        Dim StdRecordItemRef() As s_StdRecordItemRef

        Dim _IsCondition As Boolean
        Dim _ConditionSubindex() As Int32
    End Structure
    Structure s_Text
        Dim id As String
        Dim value As String
    End Structure
    Structure s_TextRef
        Dim textId As String
    End Structure
    Structure s_TransportLayers
        Dim PhysicalLayer As s_PhysicalLayer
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
    ''' <summary>
    ''' Flattened union of the three reference kinds: type picks both the element name and which
    ''' fields are read. subindex is used only for RecordItemRef, while menuId and Condition are
    ''' used only for MenuRef.
    ''' </summary>
    Structure s_UIRef
        Dim type As e_UIRef

        'VariabeRef, RecordItemRef
        Dim gradient As String
        Dim offset As String
        Dim unitCode As String
        Dim accessRightRestriction As String
        Dim displayFormat As String
        Dim buttonValue As String
        Dim variableId As String

        ' RecordItemRef zusätzlich
        Dim subindex As Byte

        ' Menue Ref
        Dim menuId As String
        Dim Condition As s_Condition
        ''' <summary>
        ''' Zeile and Spalte are not written by WriteIODDUIRefs.
        ''' </summary>
        Dim Zeile As Integer
        Dim Spalte As Integer

    End Structure
    Structure s_UIVariableRef
        Dim gradient As String
        Dim offset As String
        Dim unitCode As String
        Dim accessRightRestriction As String
        Dim displayFormat As String
        Dim buttonValue As String
        Dim variableId As String
        Dim UIRecordItemRef() As s_UIRecordItemRef
    End Structure
    Structure s_UserInterface
        Dim ProcessDataRefCollection() As s_ProcessDataRef
        Dim MenuCollection() As s_Menu
        Dim ObserverRoleMenuSet As s_MenuSet
        Dim MaintenanceRoleMenuSet As s_MenuSet
        Dim SpecialistRoleMenuSet As s_MenuSet
    End Structure
    Structure s_ValueRange
        Dim Name As s_TextRef
        Dim upperValue As String
        Dim lowerValue As String
    End Structure
    Structure s_Variable
        Dim id As String
        Dim index As UInt16
        Dim accessRights As String
        Dim defaultValue As String
        Dim dynamic As Boolean
        Dim mandatory As Boolean
        Dim Datatype As s_Datatype
        Dim DatatypeRef As s_DatatypeRef
        Dim RecordItemInfo() As s_RecordItemInfo

        'Variable NAME element
        Dim Name As s_TextRef
        Dim Description As s_TextRef

        'conditions
        Dim _InstanceValue() As String
        Dim _DeviceValue() As String
        Dim _IsCondition As Boolean
        Dim _ConditionSubindex() As Integer

    End Structure
    Structure s_VariableCollection
        Dim StdVariableRef() As s_StdVariableRef
        Dim StdDirectParameterRef() As s_StdDirectParameterRef
        Dim Variable() As s_Variable
    End Structure
    Structure s_VariableU
        Dim id As String
        Dim index As UInt16
        Dim subindex As Byte
        Dim accessRights As String
        Dim defaultValue As String
        Dim dynamic As Boolean
        Dim mandatory As Boolean
        Dim Datatype As s_Datatype
        Dim RecordItemInfo() As s_RecordItemInfo

        Dim Name As s_TextRef
        Dim Description As s_TextRef
        Dim bitOffset As String

        'variableResult
        Dim InstanceValue As String
    End Structure

#End Region

#Region "Read IODD File Header only - externes Interface"

    ''' <summary>
    ''' An sIODDType that was never filled has IODDType = eIODDType.invalid, because that member is
    ''' 0.
    ''' </summary>
    Structure sIODDType
        Dim IODDType As eIODDType
        Dim Version As String
        Dim ErrCode As clsErr.Code
    End Structure

#End Region

    ''' <summary>
    ''' Writes one Datatype element when xsitype is set, otherwise nothing. ByRef passes the
    ''' structure without copying, and it is only read here. Within each case, attributes come
    ''' before any child element, because XmlTextWriter rejects an attribute once child content has
    ''' closed the start tag.
    ''' </summary>
    Private Sub WriteIODDDatatype(ByRef X As XmlTextWriter, ByRef Datatype As s_Datatype)
        With Datatype
            If .xsitype <> "" Then
                X.WriteStartElement("Datatype")
                X.WriteAttributeString("xsi:type", .xsitype)
                ' id is optional; inline datatypes can leave it empty and then get no id
                ' attribute.
                If .id <> "" Then X.WriteAttributeString("id", .id)
                Select Case .xsitype
                    Case "ArrayT"
                        ' LCase turns Boolean.ToString's "True"/"False" into the XML boolean forms
                        ' "true"/"false".
                        X.WriteAttributeString("subindexAccessSupported", LCase(.subindexAccessSupported.ToString))
                        ' count is a UInt32 converted implicitly to decimal text; for example, 8
                        ' is written as count="8".
                        X.WriteAttributeString("count", .count)
                        'Name element
                        If .Name.textId <> "" Then xLib.WriteElementWithTextRef(X, "Name", .Name)
                        ' Both writers check their own key field. An ArrayT whose element type is
                        ' given only by DatatypeRef therefore emits just the DatatypeRef child.
                        WriteIODDSimpleDatatype(X, .SimpleDatatype)
                        WriteIODDDatatypeRef(X, .DatatypeRef)


                    Case "BooleanT"
                        If .Name.textId <> "" Then xLib.WriteElementWithTextRef(X, "Name", .Name)
                        WriteIODDSingleValues(X, .SingleValue)

                    ' Float32T has no length attribute, so the optional Name comes straight after
                    ' xsi:type/id and is followed by the value constraints.
                    Case "Float32T"
                        If .Name.textId <> "" Then xLib.WriteElementWithTextRef(X, "Name", .Name)
                        WriteIODDSingleValues(X, .SingleValue)
                        WriteIODDValueRanges(X, .ValueRange)

                    ' bitLength goes in before Name because it is an attribute. For example, a
                    ' UIntegerT with bitLength 16 and one SingleValue yields bitLength="16", then
                    ' Name if set, then one SingleValue child.
                    Case "IntegerT", "UIntegerT"
                        X.WriteAttributeString("bitLength", .bitLength)
                        If .Name.textId <> "" Then xLib.WriteElementWithTextRef(X, "Name", .Name)
                        WriteIODDSingleValues(X, .SingleValue)
                        WriteIODDValueRanges(X, .ValueRange)

                    Case "OctetStringT"
                        X.WriteAttributeString("fixedLength", .fixedLength)
                        If .Name.textId <> "" Then xLib.WriteElementWithTextRef(X, "Name", .Name)

                    ' The record's items are written through WriteIODDRecordItems, which in turn
                    ' calls WriteIODDSimpleDatatype and WriteIODDDatatypeRef for each item.
                    Case "RecordT"
                        X.WriteAttributeString("subindexAccessSupported", LCase(.subindexAccessSupported.ToString))
                        X.WriteAttributeString("bitLength", .bitLength.ToString)
                        If .Name.textId <> "" Then xLib.WriteElementWithTextRef(X, "Name", .Name)
                        WriteIODDRecordItems(X, .RecordItem)

                    ' encoding is written for every StringT, with no emptiness check.
                    Case "StringT"
                        X.WriteAttributeString("fixedLength", .fixedLength)
                        X.WriteAttributeString("encoding", .encoding)
                        If .Name.textId <> "" Then xLib.WriteElementWithTextRef(X, "Name", .Name)

                    ' These kinds get only xsi:type and the optional id; no case body runs, so the
                    ' element is closed empty below.
                    Case "ProcessDataInUnionT"
                    Case "ProcessDataOutUnionT"
                    Case "ProcessDataUnionT"
                    Case "TimeSpanT"
                    Case "TimeT"

                End Select
                ' Closes Datatype for every kind, including those with no case body, so the
                ' writer's nesting stays balanced.
                X.WriteEndElement()
            End If
        End With

    End Sub
    ''' <summary>
    ''' Writes a SimpleDatatype child, as used inside ArrayT and RecordItem, when xsitype is set.
    ''' Unlike WriteIODDDatatype, this routine writes Name after the value constraints, so for
    ''' Float32T the SingleValue and ValueRange children come before Name.
    ''' </summary>
    Private Sub WriteIODDSimpleDatatype(ByRef X As XmlTextWriter, ByRef SimpleDatatype As s_SimpleDatatype)
        With SimpleDatatype
            If .xsitype <> "" Then
                X.WriteStartElement("SimpleDatatype")
                X.WriteAttributeString("xsi:type", .xsitype)
                If .id <> "" Then X.WriteAttributeString("id", .id)
                ' Each case writes its attributes before calling any child writer, so bitLength,
                ' fixedLength and encoding still land on the start tag.
                Select Case .xsitype
                    Case "BooleanT"
                        WriteIODDSingleValues(X, .SingleValue)

                    Case "Float32T"
                        WriteIODDSingleValues(X, .SingleValue)
                        WriteIODDValueRanges(X, .ValueRange)

                    Case "IntegerT", "UIntegerT"
                        X.WriteAttributeString("bitLength", .bitLength)
                        WriteIODDSingleValues(X, .SingleValue)
                        WriteIODDValueRanges(X, .ValueRange)

                    Case "OctetStringT"
                        X.WriteAttributeString("fixedLength", .fixedLength)

                    Case "StringT"
                        X.WriteAttributeString("fixedLength", .fixedLength)
                        X.WriteAttributeString("encoding", .encoding)

                    Case "TimeSpanT"
                    Case "TimeT"

                End Select

                'Name
                If .Name.textId <> "" Then xLib.WriteElementWithTextRef(X, "Name", .Name)
                X.WriteEndElement()
            End If
        End With
    End Sub
    ''' <summary>
    ''' Emits an empty DatatypeRef element that carries only datatypeId, or nothing when datatypeId
    ''' is empty.
    ''' </summary>
    Private Sub WriteIODDDatatypeRef(ByRef X As XmlTextWriter, ByRef DatatypeRef As s_DatatypeRef)
        With DatatypeRef
            If .datatypeId <> "" Then
                X.WriteStartElement("DatatypeRef")
                X.WriteAttributeString("datatypeId", .datatypeId)
                X.WriteEndElement()
            End If
        End With
    End Sub
    ''' <summary>
    ''' Writes one SingleValue element per array entry, in index order. A Nothing array writes
    ''' nothing, and an empty array runs the loop zero times.
    ''' </summary>
    Private Sub WriteIODDSingleValues(ByRef X As XmlTextWriter, ByRef SingleValue() As s_SingleValue)
        If Not IsNothing(SingleValue) Then
            For i = 0 To SingleValue.Length - 1
                X.WriteStartElement("SingleValue")
                With SingleValue(i)
                    X.WriteAttributeString("value", .value)
                    xLib.WriteElementWithTextRef(X, "Name", .Name)
                End With
                X.WriteEndElement()
            Next
        End If
    End Sub
    ''' <summary>
    ''' For each range, lowerValue is written before upperValue, and Name only when its textId is
    ''' set. For example, one range from 0 to 100 yields lowerValue="0" upperValue="100" with no
    ''' child.
    ''' </summary>
    Private Sub WriteIODDValueRanges(ByRef X As XmlTextWriter, ByRef ValueRange() As s_ValueRange)
        If Not IsNothing(ValueRange) Then
            For i = 0 To ValueRange.Length - 1
                X.WriteStartElement("ValueRange")
                With ValueRange(i)
                    X.WriteAttributeString("lowerValue", .lowerValue)
                    X.WriteAttributeString("upperValue", .upperValue)
                    If .Name.textId <> "" Then xLib.WriteElementWithTextRef(X, "Name", .Name)
                End With
                X.WriteEndElement()
            Next
        End If
    End Sub
    ''' <summary>
    ''' For each item, subindex is written first, then the optional bitOffset and
    ''' accessRightRestriction, and only then the type children. This keeps every attribute ahead of
    ''' child elements.
    ''' </summary>
    Private Sub WriteIODDRecordItems(ByRef X As XmlTextWriter, ByRef RecordItem() As s_RecordItem)
        If Not IsNothing(RecordItem) Then
            For i = 0 To RecordItem.Length - 1
                X.WriteStartElement("RecordItem")
                With RecordItem(i)
                    ' subindex is a Byte converted implicitly, so 0 is written here as "0".
                    ' WriteIODDCondition, by contrast, omits 0.
                    X.WriteAttributeString("subindex", .subindex)
                    If .bitOffset <> "" Then X.WriteAttributeString("bitOffset", .bitOffset)
                    If .accessRightRestriction <> "" Then X.WriteAttributeString("accessRightRestriction", .accessRightRestriction)
                    WriteIODDSimpleDatatype(X, .SimpleDatatype)
                    WriteIODDDatatypeRef(X, .DatatypeRef)
                    xLib.WriteElementWithTextRef(X, "Name", .Name)
                End With
                X.WriteEndElement()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Emits one empty StdSingleValueRef element per entry, carrying only value. Nothing or an
    ''' empty array emits none.
    ''' </summary>
    Private Sub WriteIODDStdSingleValueRefs(ByRef X As XmlTextWriter, ByRef StdSingleValueRef() As s_StdSingleValueRef)
        If Not IsNothing(StdSingleValueRef) Then
            For i = 0 To StdSingleValueRef.Length - 1
                X.WriteStartElement("StdSingleValueRef")
                With StdSingleValueRef(i)
                    X.WriteAttributeString("value", .value)
                End With
                X.WriteEndElement()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Emits one StdValueRangeRef per entry, with lowerValue before upperValue and no children.
    ''' </summary>
    Private Sub WriteIODDStdValueRangeRefs(ByRef X As XmlTextWriter, ByRef StdValueRangeRef() As s_StdValueRangeRef)
        If Not IsNothing(StdValueRangeRef) Then
            For i = 0 To StdValueRangeRef.Length - 1
                X.WriteStartElement("StdValueRangeRef")
                With StdValueRangeRef(i)
                    X.WriteAttributeString("lowerValue", .lowerValue)
                    X.WriteAttributeString("upperValue", .upperValue)
                End With
                X.WriteEndElement()
            Next
        End If
    End Sub
    ''' <summary>
    ''' For each entry, subindex comes first, then the four constraint lists in a fixed order:
    ''' standard single values, standard ranges, local single values, local ranges. Each list writer
    ''' accepts Nothing, so absent lists emit nothing.
    ''' </summary>
    Private Sub WriteIODDStdRecordItemRefs(ByRef X As XmlTextWriter, ByRef StdRecordItemRef() As s_StdRecordItemRef)
        If Not IsNothing(StdRecordItemRef) Then
            For i = 0 To StdRecordItemRef.Length - 1
                X.WriteStartElement("StdRecordItemRef")
                With StdRecordItemRef(i)
                    X.WriteAttributeString("subindex", .subindex)
                    WriteIODDStdSingleValueRefs(X, .StdSingleValueRef)
                    WriteIODDStdValueRangeRefs(X, .StdValueRangeRef)
                    WriteIODDSingleValues(X, .SingleValue)
                    WriteIODDValueRanges(X, .ValueRange)
                End With
                X.WriteEndElement()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Emits one RecordItemInfo per entry, with both subindex and defaultValue always present.
    ''' </summary>
    Private Sub WriteIODDRecordItemInfos(ByRef X As XmlTextWriter, ByRef RecordItemInfo() As s_RecordItemInfo)
        If Not IsNothing(RecordItemInfo) Then
            For i = 0 To RecordItemInfo.Length - 1
                X.WriteStartElement("RecordItemInfo")
                With RecordItemInfo(i)
                    X.WriteAttributeString("subindex", .subindex)
                    X.WriteAttributeString("defaultValue", .defaultValue)
                End With
                X.WriteEndElement()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Writes the Condition only when variableId is set. A subindex of 0 is left out: with subindex
    ''' 0 the output has just variableId and value, while subindex 2 adds subindex="2" between them.
    ''' </summary>
    Private Sub WriteIODDCondition(ByRef X As XmlTextWriter, ByRef Condition As s_Condition)
        With Condition
            If .variableId <> "" Then
                X.WriteStartElement("Condition")
                X.WriteAttributeString("variableId", .variableId)
                If .subindex > 0 Then X.WriteAttributeString("subindex", .subindex)
                X.WriteAttributeString("value", .value)
                X.WriteEndElement()
            End If
        End With
    End Sub
    ''' <summary>
    ''' Element supplies the tag name, so one routine can serve both the ProcessDataIn and the
    ''' ProcessDataOut field of s_ProcessData. The routine skips the entry when id is empty.
    ''' Otherwise it writes id and bitLength before any child, so both land on the start tag.
    ''' </summary>
    Private Sub WriteIODDProcessDataIO(ByRef X As XmlTextWriter, ByRef ProcessData As s_ProcessDataIO, ByVal Element As String)
        With ProcessData
            If .id <> "" Then
                X.WriteStartElement(Element)
                X.WriteAttributeString("id", .id)
                X.WriteAttributeString("bitLength", .bitLength)
                ' Datatype and DatatypeRef each appear only when their own key field is set.
                WriteIODDDatatype(X, .Datatype)
                WriteIODDDatatypeRef(X, .DatatypeRef)
                xLib.WriteElementWithTextRef(X, "Name", .Name)
                X.WriteEndElement()
            End If
        End With
    End Sub
    ''' <summary>
    ''' Emits each reference in array order as VariableRef, RecordItemRef or MenuRef, according to
    ''' its type field. For Each yields a copy of each structure, which is only read.
    ''' </summary>
    Private Sub WriteIODDUIRefs(ByRef X As XmlTextWriter, ByRef UIRef() As s_UIRef)
        If Not IsNothing(UIRef) Then
            For Each UIRefCollection As s_UIRef In UIRef
                With UIRefCollection
                    Select Case .type
                        Case e_UIRef.UIVariableRef
                            X.WriteStartElement("VariableRef")
                            ' The display and scaling attributes are written only when non-empty,
                            ' but variableId is always written.
                            If .gradient <> "" Then X.WriteAttributeString("gradient", .gradient)
                            If .offset <> "" Then X.WriteAttributeString("offset", .offset)
                            If .unitCode <> "" Then X.WriteAttributeString("unitCode", .unitCode)
                            If .accessRightRestriction <> "" Then X.WriteAttributeString("accessRightRestriction", .accessRightRestriction)
                            If .displayFormat <> "" Then X.WriteAttributeString("displayFormat", .displayFormat)
                            If .buttonValue <> "" Then X.WriteAttributeString("buttonValue", .buttonValue)
                            X.WriteAttributeString("variableId", .variableId)
                            X.WriteEndElement()

                        Case e_UIRef.UIRecordItemRef
                            X.WriteStartElement("RecordItemRef")
                            If .gradient <> "" Then X.WriteAttributeString("gradient", .gradient)
                            If .offset <> "" Then X.WriteAttributeString("offset", .offset)
                            If .unitCode <> "" Then X.WriteAttributeString("unitCode", .unitCode)
                            If .accessRightRestriction <> "" Then X.WriteAttributeString("accessRightRestriction", .accessRightRestriction)
                            If .displayFormat <> "" Then X.WriteAttributeString("displayFormat", .displayFormat)
                            If .buttonValue <> "" Then X.WriteAttributeString("buttonValue", .buttonValue)
                            X.WriteAttributeString("variableId", .variableId)
                            ' subindex is always written for RecordItemRef, including 0.
                            X.WriteAttributeString("subindex", .subindex)
                            X.WriteEndElement()

                        Case e_UIRef.MenuRef
                            X.WriteStartElement("MenuRef")
                            ' menuId is written before the Condition child because attributes must
                            ' precede child content. A Condition with an empty variableId adds
                            ' nothing, which leaves MenuRef empty.
                            X.WriteAttributeString("menuId", .menuId)
                            WriteIODDCondition(X, .Condition)
                            X.WriteEndElement()
                    End Select
                End With
            Next
        End If
    End Sub

End Class
