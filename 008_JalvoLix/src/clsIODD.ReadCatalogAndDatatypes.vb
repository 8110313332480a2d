' Reads an IODD device description, passed in as the XML text sIODD, into this class's
' DocumentInfo, ProfileBody, CommNetworkProfile and ExternalTextCollection fields, and into
' caller-supplied datatype structures, using modCommon.xLib path queries. Each repeated element is
' read the same way: XmlGetNumberOfElements gives the count, then each occurrence is addressed as
' "Name(i)" with a zero-based i and written into an array grown by ReDim Preserve.
' ReadIODDDatatype branches on the xsi:type attribute and delegates to the private readers for
' single values, value ranges, record items, the nested SimpleDatatype and the DatatypeRef. The
' catalog and import readers hand every logo, symbol and icon name they read to
' AddToAssociatedFiles.
Option Strict Off
Option Explicit On
Partial Public Class clsIODD


    '**************************************************************************************
    '* Name: ReadIODDAsElementCatalog(ByRef sIODD As String, ByRef AssociatedFiles() As s_AssociatedFiles) As clsErr.Code
    '**************************************************************************************
    Public Function ReadIODDAsElementCatalog(ByRef sIODD As String, ByRef AssociatedFiles() As s_AssociatedFiles) As clsErr.Code
        ' Fills the document, identity, communication and text parts of the class in one pass over
        ' sIODD; each section overwrites its fields, so calling it twice on different IODDs leaves
        ' only the second one's data where the second IODD has elements.
        Dim Path As String
        Dim nrOfElements As Integer
        Dim index As Integer
        Dim subindex As Integer
        Dim LanguageIndex As Integer
        Dim TextIndex As Integer
        Dim ReleaseDateStr As String

        'Fills DocumentInfo object of the IODD,
        'DocumentInfo is the object with release info of the device
        Path = "IODevice\DocumentInfo"
        ' XmlGetValue takes a backslash-separated element path plus an attribute name and returns
        ' that attribute's text; every field below is read this way.
        DocumentInfo.version = modCommon.xLib.XmlGetValue(sIODD, Path, "version")
        ReleaseDateStr = modCommon.xLib.XmlGetValue(sIODD, Path, "releaseDate") 'ISO8601 dateTime string
        ' A missing or empty releaseDate attribute makes ReleaseDateStr empty, and a fixed default
        ' string is parsed instead, so DocumentInfo.releaseDate is set in either case.
        If ReleaseDateStr <> "" Then
            DocumentInfo.releaseDate = modCommon.GetDateAndTimeFromString(ReleaseDateStr)
        Else  'necessary for compatibility reasons for devices using old element "releaseData"
            DocumentInfo.releaseDate = modCommon.GetDateAndTimeFromString("1.1.2000") 'default data
        End If
        DocumentInfo.copyright = modCommon.xLib.XmlGetValue(sIODD, Path, "copyright")


        'Fills DeviceIdentity object of the IODD
        Path = "IODevice\ProfileBody\DeviceIdentity"
        ' Val reads only the leading numeric part and gives 0 for empty text, so a missing
        ' vendorId or deviceId becomes 0 instead of raising; "12abc" would give 12. CUShort still
        ' raises OverflowException for values outside 0 to 65535.
        ProfileBody.DeviceIdentity.vendorId = CUShort(Val(modCommon.xLib.XmlGetValue(sIODD, Path, "vendorId")))
        ProfileBody.DeviceIdentity.vendorName = modCommon.xLib.XmlGetValue(sIODD, Path, "vendorName")
        ProfileBody.DeviceIdentity.deviceId = CUInt(Val(modCommon.xLib.XmlGetValue(sIODD, Path, "deviceId")))
        ProfileBody.DeviceIdentity.VendorText.textId = modCommon.xLib.XmlGetValue(sIODD, Path & "\VendorText", "textId")
        ProfileBody.DeviceIdentity.VendorUrl.textId = modCommon.xLib.XmlGetValue(sIODD, Path & "\VendorUrl", "textId")
        ProfileBody.DeviceIdentity.VendorLogo = modCommon.xLib.XmlGetValue(sIODD, Path & "\VendorLogo", "name")
        ' The logo file name is passed to AddToAssociatedFiles along with the caller's
        ' AssociatedFiles array, which this method only forwards.
        AddToAssociatedFiles(ProfileBody.DeviceIdentity.VendorLogo, AssociatedFiles, clsErr.Code.ok)
        ProfileBody.DeviceIdentity.DeviceFamily.textId = modCommon.xLib.XmlGetValue(sIODD, Path & "\DeviceFamily", "textId")


        Path = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant"
        ' With zero DeviceVariant elements the loop body never runs and DeviceVariantCollection
        ' keeps whatever it held before.
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, Path)
        For index = 0 To nrOfElements - 1
            ' The array grows by one slot per pass; the last pass sets the upper bound to
            ' nrOfElements - 1, so with three variants the bounds go 0, 1, 2 and extra entries
            ' left by an earlier, longer read are cut off.
            ReDim Preserve ProfileBody.DeviceIdentity.DeviceVariantCollection(index)
            subindex = index
            ' The "(index)" suffix selects the index-th DeviceVariant, counting from 0, matching
            ' the array slot being filled.
            Path = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant(" & CStr(index) & ")"
            ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).productId = modCommon.xLib.XmlGetValue(sIODD, Path, "productId")
            ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).hardwareRevision = modCommon.xLib.XmlGetValue(sIODD, Path, "hardwareRevision")
            ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).firmwareRevision = modCommon.xLib.XmlGetValue(sIODD, Path, "firmwareRevision")
            ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).deviceSymbol = modCommon.xLib.XmlGetValue(sIODD, Path, "deviceSymbol")
            ' Both the symbol and the icon of each variant are handed to AddToAssociatedFiles, so
            ' one IODD can contribute two file names per variant plus the vendor logo.
            AddToAssociatedFiles(ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).deviceSymbol, AssociatedFiles, clsErr.Code.ok)
            ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).deviceIcon = modCommon.xLib.XmlGetValue(sIODD, Path, "deviceIcon")
            AddToAssociatedFiles(ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).deviceIcon, AssociatedFiles, clsErr.Code.ok)
            ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).ProductName.textId = modCommon.xLib.XmlGetValue(sIODD, Path & "\ProductName", "textId")
            ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).ProductText.textId = modCommon.xLib.XmlGetValue(sIODD, Path & "\ProductText", "textId")
        Next index


        'Fills CommNetworkProfile object of the IODD
        Path = "IODevice\CommNetworkProfile"
        CommNetworkProfile.xsitype = modCommon.xLib.XmlGetValue(sIODD, Path, "xsi:type")
        ' Only the IO-Link profile type is read; for any other xsi:type value the iolinkRevision
        ' and TransportLayers fields keep their earlier contents.
        Select Case CommNetworkProfile.xsitype
            Case "IOLinkCommNetworkProfileT"
                CommNetworkProfile.iolinkRevision = modCommon.xLib.XmlGetValue(sIODD, Path, "iolinkRevision")
                Path = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer"
                ' CStr(Val(...)) normalises the numeric text, so "02" is stored as "2" and an
                ' empty attribute as "0"; baudrate is kept exactly as read.
                CommNetworkProfile.TransportLayers.PhysicalLayer.physics = CStr(Val(modCommon.xLib.XmlGetValue(sIODD, Path, "physics")))
                CommNetworkProfile.TransportLayers.PhysicalLayer.baudrate = modCommon.xLib.XmlGetValue(sIODD, Path, "baudrate")
                CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime = CStr(Val(modCommon.xLib.XmlGetValue(sIODD, Path, "minCycleTime")))
                CommNetworkProfile.TransportLayers.PhysicalLayer.sioSupported = modCommon.xLib.StrToBool(modCommon.xLib.XmlGetValue(sIODD, Path, "sioSupported"), True)
        End Select


        'Fills ExternalTextCollection object of the IODD
        '(Vendor texts retrieved from within ProfileBody will already be saved in it, after users edit)
        '----- First add texts of primary language in ExternalTextCollection(0).
        Path = "IODevice\ExternalTextCollection\PrimaryLanguage"
        'Fills lang attribute of the language object
        ReDim Preserve ExternalTextCollection.Language(0)
        ' The ReDim above trims Language to a single slot, so languages from an earlier read are
        ' dropped and slot 0 always holds the primary language.
        ExternalTextCollection.Language(0).xmllang = modCommon.xLib.XmlGetValue(sIODD, Path, "xml:lang")
        Path = "IODevice\ExternalTextCollection\PrimaryLanguage\Text"
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, Path)
        ' Text entries are grown one at a time as for variants; if PrimaryLanguage has no Text
        ' children, Language(0).Text is left unchanged from any earlier read.
        For subindex = 0 To nrOfElements - 1
            ReDim Preserve ExternalTextCollection.Language(0).Text(subindex)
            Path = "IODevice\ExternalTextCollection\PrimaryLanguage\Text(" & CStr(subindex) & ")"
            With ExternalTextCollection.Language(0).Text(subindex)
                .id = modCommon.xLib.XmlGetValue(sIODD, Path, "id")
                .value = modCommon.xLib.XmlGetValue(sIODD, Path, "value")
            End With
        Next subindex
        '----- Add texts of other languages
        Path = "IODevice\ExternalTextCollection\Language"
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, Path)
        ' Slot 0 is taken by the primary language, so array slot LanguageIndex maps to XML element
        ' Language(LanguageIndex - 1): with two Language elements, slots 1 and 2 read Language(0)
        ' and Language(1). The loop's end value is evaluated once at entry, so reusing
        ' nrOfElements for the inner text count does not change how many languages are read.
        For LanguageIndex = 1 To nrOfElements
            ReDim Preserve ExternalTextCollection.Language(LanguageIndex)
            Path = "IODevice\ExternalTextCollection\Language(" & CStr(LanguageIndex - 1) & ")"
            'Fills lang attribute of the language object
            ExternalTextCollection.Language(LanguageIndex).xmllang = modCommon.xLib.XmlGetValue(sIODD, Path, "xml:lang")
            Path = "IODevice\ExternalTextCollection\Language(" & CStr(LanguageIndex - 1) & ")\Text"
            'Fills the text array
            nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, Path)
            ' nrOfElements now holds this language's text count; the outer loop bound was fixed
            ' when that loop started.
            For TextIndex = 0 To nrOfElements - 1
                ReDim Preserve ExternalTextCollection.Language(LanguageIndex).Text(TextIndex)
                Path = "IODevice\ExternalTextCollection\Language(" & CStr(LanguageIndex - 1) & ")\Text(" & CStr(TextIndex) & ")"
                With ExternalTextCollection.Language(LanguageIndex).Text(TextIndex)
                    .id = modCommon.xLib.XmlGetValue(sIODD, Path, "id")
                    .value = modCommon.xLib.XmlGetValue(sIODD, Path, "value")
                End With
            Next TextIndex
        Next LanguageIndex


        ' Always returns ok; a conversion that cannot be done above surfaces as an exception
        ' rather than as an error code.
        Return clsErr.Code.ok

    End Function


    ''' <summary>
    ''' Import reader filling only the identity numbers and the image file names, the same fields
    ''' the catalog reader writes. Here CUShort and CUInt convert the raw text without Val, so an
    ''' empty or non-numeric vendorId or deviceId raises InvalidCastException instead of becoming 0.
    ''' </summary>
    Public Function ReadIODDAsElementForImport(ByRef sIODD As String, ByRef AssociatedFiles() As s_AssociatedFiles) As clsErr.Code
        Dim Path As String
        Dim nrOfElements As Integer
        Dim index As Integer
        Dim subindex As Integer

        'Fills DeviceIdentity object of the IODD
        Path = "IODevice\ProfileBody\DeviceIdentity"
        ProfileBody.DeviceIdentity.vendorId = CUShort(modCommon.xLib.XmlGetValue(sIODD, Path, "vendorId"))
        ProfileBody.DeviceIdentity.deviceId = CUInt(modCommon.xLib.XmlGetValue(sIODD, Path, "deviceId"))
        ProfileBody.DeviceIdentity.VendorLogo = modCommon.xLib.XmlGetValue(sIODD, Path & "\VendorLogo", "name")
        AddToAssociatedFiles(ProfileBody.DeviceIdentity.VendorLogo, AssociatedFiles, clsErr.Code.ok)


        Path = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant"
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, Path)
        For index = 0 To nrOfElements - 1
            ' Same grow-per-pass pattern as the catalog reader; product, revision and text fields
            ' of existing variants are not touched here.
            ReDim Preserve ProfileBody.DeviceIdentity.DeviceVariantCollection(index)
            subindex = index
            Path = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant(" & CStr(index) & ")"
            ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).deviceSymbol = modCommon.xLib.XmlGetValue(sIODD, Path, "deviceSymbol")
            AddToAssociatedFiles(ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).deviceSymbol, AssociatedFiles, clsErr.Code.ok)
            ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).deviceIcon = modCommon.xLib.XmlGetValue(sIODD, Path, "deviceIcon")
            AddToAssociatedFiles(ProfileBody.DeviceIdentity.DeviceVariantCollection(subindex).deviceIcon, AssociatedFiles, clsErr.Code.ok)
        Next index

        ' Always returns ok once every variant has been visited.
        Return clsErr.Code.ok

    End Function

    '----------------------------------------------------------------------------------------------------------
    '                                                               DATATYPE / RECORD ITEM
    '----------------------------------------------------------------------------------------------------------
    Public Function ReadIODDDatatype(ByRef sIODD As String, ByVal Path As String, ByRef Datatype As s_Datatype) As Boolean

        'Path must be "IODevice\ProfileBody\<Datatype>Collection\Datatype(x)"
        Dim DatatypePath As String

        DatatypePath = Path
        ' xsi:type, id and Name are read for every datatype first; the Select below then adds only
        ' the attributes and children that belong to that type.
        Datatype.xsitype = modCommon.xLib.XmlGetValue(sIODD, Path, "xsi:type")
        Datatype.id = modCommon.xLib.XmlGetValue(sIODD, Path, "id")
        Datatype.Name.textId = modCommon.xLib.XmlGetValue(sIODD, Path & "\Name", "textId")
        Select Case Datatype.xsitype
            Case "ArrayT"
                ' An array reads both its SimpleDatatype and DatatypeRef children without checking
                ' which one is present, and the helpers' return values are ignored.
                Datatype.subindexAccessSupported = modCommon.xLib.StrToBool(modCommon.xLib.XmlGetValue(sIODD, Path, "subindexAccessSupported"), True)
                ' Val gives 0 for a missing count; a negative value makes CUInt raise
                ' OverflowException.
                Datatype.count = CUInt(Val(modCommon.xLib.XmlGetValue(sIODD, Path, "count")))
                ReadIODDSimpleDatatype(sIODD, Path, Datatype.SimpleDatatype)
                ReadIODDDatatypeRef(sIODD, Path, Datatype.DatatypeRef)
            Case "BooleanT"
                ReadIODDSingleValues(sIODD, Path, Datatype.SingleValue)
            Case "Float32T"
                ReadIODDSingleValues(sIODD, Path, Datatype.SingleValue)
                ReadIODDValueRanges(sIODD, Path, Datatype.ValueRange)
            Case "IntegerT", "UIntegerT"
                Datatype.bitLength = CUInt(Val(modCommon.xLib.XmlGetValue(sIODD, Path, "bitLength")))
                ReadIODDSingleValues(sIODD, Path, Datatype.SingleValue)
                ReadIODDValueRanges(sIODD, Path, Datatype.ValueRange)
            Case "OctetStringT"
                ' CByte limits fixedLength to 0 to 255; a larger value raises OverflowException.
                Datatype.fixedLength = CByte(Val(modCommon.xLib.XmlGetValue(sIODD, Path, "fixedLength")))
            Case "RecordT"
                Datatype.subindexAccessSupported = modCommon.xLib.StrToBool(modCommon.xLib.XmlGetValue(sIODD, Path, "subindexAccessSupported"), True)
                ' CType to UInt32 is the same conversion as the CUInt used for bitLength in the
                ' integer case.
                Datatype.bitLength = CType(Val(modCommon.xLib.XmlGetValue(sIODD, Path, "bitLength")), UInt32)
                ' Each record item's own SimpleDatatype goes through ReadIODDSimpleDatatype, which
                ' has no ArrayT or RecordT branch, so nested reading stops one level below the
                ' record.
                ReadIODDRecordItems(sIODD, Path, Datatype.RecordItem)
            Case "StringT"
                Datatype.fixedLength = CByte(Val(modCommon.xLib.XmlGetValue(sIODD, Path, "fixedLength")))
                Datatype.encoding = modCommon.xLib.XmlGetValue(sIODD, Path, "encoding")
            Case "ProcessDataInUnionT", "ProcessDataOutUnionT", "ProcessDataUnionT"
                'not yet supported...
            Case "TimeSpanT", "TimeT"
                'not yet supported...
            Case "" 'Not yet supported...
            ' Unlike ReadIODDSimpleDatatype, an unrecognised type here still ends in True, so only
            ' xsitype, id and Name.textId are filled for it.
            Case Else ' not be checked/tested
                'assumes or it is SimpleDatatype
        End Select

        ' Always returns True, whatever branch was taken.
        Return True

    End Function


    '**************************************************************************************
    '* Name: ReadIODDRecordItemInfo(ByRef sIODD As String) As Boolean
    '* Description: Bind 
    '**************************************************************************************
    Public Function ReadIODDRecordItemInfo(ByRef sIODD As String, ByVal Path As String, ByRef RecordItemInfo() As s_RecordItemInfo) As Boolean
        Dim index As Integer
        Dim nrOfElements As Integer

        ' Path must already name the repeated element itself, because "(index)" is appended to it
        ' directly; ReadIODDRecordItemInfos appends "\RecordItemInfo" on its own, so this method
        ' with "X\RecordItemInfo" reads the same entries as that one with "X".
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, Path)
        For index = 0 To nrOfElements - 1
            ReDim Preserve RecordItemInfo(index)
            With RecordItemInfo(index)
                ' CByte on the raw attribute text raises InvalidCastException for an empty or
                ' non-numeric subindex and OverflowException above 255.
                .subindex = CByte(modCommon.xLib.XmlGetValue(sIODD, Path & "(" & CStr(index) & ")", "subindex"))
                .defaultValue = modCommon.xLib.XmlGetValue(sIODD, Path & "(" & CStr(index) & ")", "defaultValue")
            End With
        Next index
        Return True

    End Function

    Private Function ReadIODDSimpleDatatype(ByRef sIODD As String, ByVal Path As String, ByRef SimpleDatatype As s_SimpleDatatype) As Boolean
        Dim SimpleDatatypePath As String

        ' The simple type is read from the SimpleDatatype child of the given element, so Path is
        ' the parent array or record item.
        SimpleDatatypePath = Path & "\SimpleDatatype"

        SimpleDatatype.xsitype = modCommon.xLib.XmlGetValue(sIODD, SimpleDatatypePath, "xsi:type")
        SimpleDatatype.id = modCommon.xLib.XmlGetValue(sIODD, SimpleDatatypePath, "id")
        SimpleDatatype.Name.textId = modCommon.xLib.XmlGetValue(sIODD, SimpleDatatypePath & "\Name", "textId")
        ' The branches mirror ReadIODDDatatype without the array, record and process-data cases.
        Select Case SimpleDatatype.xsitype
            Case "BooleanT"
                ReadIODDSingleValues(sIODD, SimpleDatatypePath, SimpleDatatype.SingleValue)
            Case "Float32T"
                ReadIODDSingleValues(sIODD, SimpleDatatypePath, SimpleDatatype.SingleValue)
                ReadIODDValueRanges(sIODD, SimpleDatatypePath, SimpleDatatype.ValueRange)
            Case "IntegerT", "UIntegerT"
                SimpleDatatype.bitLength = CUInt(Val(modCommon.xLib.XmlGetValue(sIODD, SimpleDatatypePath, "bitLength")))
                ReadIODDSingleValues(sIODD, SimpleDatatypePath, SimpleDatatype.SingleValue)
                ReadIODDValueRanges(sIODD, SimpleDatatypePath, SimpleDatatype.ValueRange)
            Case "OctetStringT"
                SimpleDatatype.fixedLength = CByte(Val(modCommon.xLib.XmlGetValue(sIODD, SimpleDatatypePath, "fixedLength")))
            Case "StringT"
                SimpleDatatype.fixedLength = CByte(Val(modCommon.xLib.XmlGetValue(sIODD, SimpleDatatypePath, "fixedLength")))
                SimpleDatatype.encoding = modCommon.xLib.XmlGetValue(sIODD, SimpleDatatypePath, "encoding")
            Case "TimeSpanT", "TimeT"
                'not yet supported...
            Case "" 'Not yet supported...
            Case Else
                ' Any other type returns False; the callers in this class do not check the result.
                Return False
        End Select

        Return True

    End Function


    Public Function ReadIODDDatatypeRef(ByRef sIODD As String, ByVal Path As String, ByRef iodev As s_DatatypeRef) As Boolean
        Dim DatatypeRefPath As String

        DatatypeRefPath = Path & "\DatatypeRef"
        ' Only the datatypeId attribute of the DatatypeRef child is read into iodev.
        iodev.datatypeId = modCommon.xLib.XmlGetValue(sIODD, DatatypeRefPath, "datatypeId")

        Return True

    End Function

    Private Function ReadIODDSingleValues(ByRef sIODD As String, ByVal Path As String, ByRef SingleValue() As s_SingleValue) As Boolean
        Dim DatatypePath As String
        Dim Index As Integer
        Dim nrOfElements As Integer

        DatatypePath = Path & "\SingleValue"
        ' Zero SingleValue children skip the loop and leave the passed array as it was.
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, DatatypePath)
        For Index = 0 To nrOfElements - 1
            ReDim Preserve SingleValue(Index)
            DatatypePath = Path & "\SingleValue(" & CStr(Index) & ")"
            SingleValue(Index).value = modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "value")
            ' Each value's display name is read as a textId from its Name child.
            SingleValue(Index).Name.textId = modCommon.xLib.XmlGetValue(sIODD, DatatypePath & "\Name", "textId")
        Next Index
        Return True

    End Function

    Private Function ReadIODDValueRanges(ByRef sIODD As String, ByVal Path As String, ByRef ValueRange() As s_ValueRange) As Boolean
        Dim DatatypePath As String
        Dim Index As Integer
        Dim nrOfElements As Integer

        DatatypePath = Path & "\ValueRange"
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, DatatypePath)
        For Index = 0 To nrOfElements - 1
            ReDim Preserve ValueRange(Index)
            DatatypePath = Path & "\ValueRange(" & CStr(Index) & ")"
            ' lowerValue and upperValue are taken as XmlGetValue returns them, with no numeric
            ' conversion or ordering check between them.
            ValueRange(Index).lowerValue = modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "lowerValue")
            ValueRange(Index).upperValue = modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "upperValue")
            ValueRange(Index).Name.textId = modCommon.xLib.XmlGetValue(sIODD, DatatypePath & "\Name", "textId")
        Next Index
        Return True

    End Function


    Private Function ReadIODDRecordItems(ByRef sIODD As String, ByVal Path As String, ByRef RecordItem() As s_RecordItem) As Boolean
        Dim DatatypePath As String
        Dim index As Integer
        Dim nrOfElements As Integer

        ' Record items are read in document order; array slot index corresponds to
        ' RecordItem(index) in the XML, not to the subindex attribute.
        DatatypePath = Path & "\RecordItem"
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, DatatypePath)
        For index = 0 To nrOfElements - 1
            ReDim Preserve RecordItem(index)
            DatatypePath = Path & "\RecordItem(" & CStr(index) & ")"
            With RecordItem(index)
                ' subindex goes through CByte without Val, so an empty attribute raises
                ' InvalidCastException and a value above 255 raises OverflowException.
                .subindex = CByte(modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "subindex"))
                .bitOffset = modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "bitOffset")
                .accessRightRestriction = modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "accessRightRestriction")
                .Name.textId = modCommon.xLib.XmlGetValue(sIODD, DatatypePath & "\Name", "textId")
                ' Both the inline SimpleDatatype and the DatatypeRef are read for every item; the
                ' SimpleDatatype return value is not checked.
                ReadIODDSimpleDatatype(sIODD, DatatypePath, .SimpleDatatype)
                ReadIODDDatatypeRef(sIODD, DatatypePath, .DatatypeRef)
            End With
        Next index
        Return True

    End Function

    Private Function ReadIODDStdSingleValueRefs(ByRef sIODD As String, ByVal Path As String, ByRef StdSingleValueRef() As s_StdSingleValueRef) As Boolean
        Dim DatatypePath As String
        Dim Index As Integer
        Dim nrOfElements As Integer

        DatatypePath = Path & "\StdSingleValueRef"
        ' Reads only the value attribute of each StdSingleValueRef child, using the same
        ' count-then-index pattern.
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, DatatypePath)
        For Index = 0 To nrOfElements - 1
            ReDim Preserve StdSingleValueRef(Index)
            DatatypePath = Path & "\StdSingleValueRef(" & CStr(Index) & ")"
            StdSingleValueRef(Index).value = modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "value")
        Next Index
        Return True

    End Function

    Private Function ReadIODDStdValueRangeRefs(ByRef sIODD As String, ByVal Path As String, ByRef StdValueRangeRef() As s_StdValueRangeRef) As Boolean
        Dim DatatypePath As String
        Dim Index As Integer
        Dim nrOfElements As Integer

        DatatypePath = Path & "\StdValueRangeRef"
        ' Only lowerValue and upperValue are read for each StdValueRangeRef.
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, DatatypePath)
        For Index = 0 To nrOfElements - 1
            ReDim Preserve StdValueRangeRef(Index)
            DatatypePath = Path & "\StdValueRangeRef(" & CStr(Index) & ")"
            StdValueRangeRef(Index).lowerValue = modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "lowerValue")
            StdValueRangeRef(Index).upperValue = modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "upperValue")
        Next Index
        Return True

    End Function

    Private Function ReadIODDStdRecordItemRefs(ByRef sIODD As String, ByVal Path As String, ByRef StdRecordItemRef() As s_StdRecordItemRef) As Boolean
        Dim DatatypePath As String
        Dim index As Integer
        Dim nrOfElements As Integer

        DatatypePath = Path & "\StdRecordItemRef"
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, DatatypePath)
        For index = 0 To nrOfElements - 1
            ReDim Preserve StdRecordItemRef(index)
            DatatypePath = Path & "\StdRecordItemRef(" & CStr(index) & ")"
            With StdRecordItemRef(index)
                ' Same CByte rule for subindex as in ReadIODDRecordItems.
                .subindex = CByte(modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "subindex"))
                ' Each reference collects four lists from its own element: standard single values,
                ' standard ranges, plain single values and plain ranges; an empty list leaves that
                ' field as it was.
                ReadIODDStdSingleValueRefs(sIODD, DatatypePath, .StdSingleValueRef)
                ReadIODDStdValueRangeRefs(sIODD, DatatypePath, .StdValueRangeRef)
                ReadIODDSingleValues(sIODD, DatatypePath, .SingleValue)
                ReadIODDValueRanges(sIODD, DatatypePath, .ValueRange)
            End With
        Next index
        Return True

    End Function

    '**************************************************************************************
    '* Name: ReadIODDRecordItemInfos(ByRef sIODD As String) As Boolean
    '* Description: subindex / defaultValue
    '**************************************************************************************
    Public Function ReadIODDRecordItemInfos(ByRef sIODD As String, ByVal Path As String, ByRef RecordItemInfo() As s_RecordItemInfo) As Boolean
        Dim DatatypePath As String
        Dim Index As Integer
        Dim nrOfElements As Integer

        ' The child name RecordItemInfo is appended here, so Path is the parent element;
        ' ReadIODDRecordItemInfo instead expects that name already in Path.
        DatatypePath = Path & "\RecordItemInfo"
        nrOfElements = modCommon.xLib.XmlGetNumberOfElements(sIODD, DatatypePath)
        For Index = 0 To nrOfElements - 1
            ReDim Preserve RecordItemInfo(Index)
            DatatypePath = Path & "\RecordItemInfo(" & CStr(Index) & ")"
            ' CByte on the raw text raises for an empty or non-numeric subindex and for values
            ' above 255.
            RecordItemInfo(Index).subindex = CByte(modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "subindex"))
            RecordItemInfo(Index).defaultValue = modCommon.xLib.XmlGetValue(sIODD, DatatypePath, "defaultValue")
        Next Index
        ' Always returns True once every RecordItemInfo child has been read.
        Return True

    End Function

End Class
