' Gives each datatype of a variable one abstract shape: callers read ComplexDataTypeT first, then
' SimpleDataType for simple types or RecordItem for records and arrays. clsDatatype1 wraps an
' inline or looked-up datatype and merges in what a variable adds on top, such as a fixed length
' restriction, record item info, condition subindices, referenced standard record items and extra
' single values or ranges. clsStdDatatypeRef is used when a standard variable reference has no
' inline datatype. Its SimpleDataType leads to clsStdSimpleDatatypeRef, which merges the standard
' single values and ranges the reference selects with the reference's own. No getter caches
' anything: each read builds new wrapper objects from the stored structures.
Partial Public Class clsDeviceType

    ''' <summary>
    ''' Both implementations in this file answer SimpleDataType with Nothing for anything not
    ''' simple, and RecordItem with Nothing for simple datatypes that carry no record items.
    ''' </summary>
    Public MustInherit Class clsDatatype

        Public MustOverride ReadOnly Property ComplexDataTypeT() As eComplexDataType


        Public MustOverride ReadOnly Property subindexAccessSupported() As Boolean


        Public MustOverride ReadOnly Property bitlength() As Integer


        Public MustOverride ReadOnly Property RecordItem() As clsDeviceType.clsRecordItem()


        Public MustOverride ReadOnly Property SimpleDataType() As clsDeviceType.clsSimpleDatatype 'if ComplexDataTypeT = eComplexDataType.SimpleDataTypeT

    End Class


    ''' <summary>
    ''' Used for a standard variable reference whose standard variable names its datatype by
    ''' reference rather than inline. It always reports a simple datatype and answers the record and
    ''' size queries with defaults.
    ''' </summary>
    Public Class clsStdDatatypeRef
        Inherits clsDatatype

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vSVR As clsIODD.s_StdVariableRef
        Private vfixedLengthRestriction As String
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef SVR As clsIODD.s_StdVariableRef, ByVal fixedLengthRestriction As String)
            vDT = DeviceT
            vSVR = SVR
            vfixedLengthRestriction = fixedLengthRestriction
        End Sub

        Public Overrides ReadOnly Property ComplexDataTypeT() As clsDeviceType.eComplexDataType
            Get
                Return eComplexDataType.SimpleDataTypeT
            End Get
        End Property

        Public Overrides ReadOnly Property RecordItem() As clsRecordItem()
            Get
                Return Nothing
            End Get
        End Property


        Public Overrides ReadOnly Property SimpleDataType() As clsSimpleDatatype
            Get
                ' The standard variable is looked up by the reference id on every read, and the
                ' returned wrapper picks its datatype from that variable.
                Dim StdVar As clsIODD.s_Variable = vDT.StdDef.GetStdVariable(vSVR.id)
                Return New clsStdSimpleDatatypeRef(vDT, vSVR, StdVar)
            End Get
        End Property


        Public Overrides ReadOnly Property subindexAccessSupported() As Boolean
            Get
                ' Nothing converted to Boolean is False, so subindex access is reported as
                ' unsupported.
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property bitlength() As Integer
            Get
                ' Nothing converted to Integer is 0, so callers get a bit length of 0 here rather
                ' than the size of the referenced type.
                Return Nothing
            End Get
        End Property

    End Class

    Partial Public Class clsStdSimpleDatatypeRef
        Inherits clsSimpleDatatype1

        ''' <summary>
        ''' Filled by the constructor. The reference's lists decide which standard entries
        ''' SingleValue and ValueRange keep.
        ''' </summary>
        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vSVR As clsIODD.s_StdVariableRef
        Private vSV As clsIODD.s_Variable

        Public Overrides ReadOnly Property fixedLength() As Integer
            Get
                ' A restriction on the reference wins over the base value. Its text is converted
                ' implicitly to Integer, so "16" gives 16.
                If IsNothing(vSVR.fixedLengthRestriction) = False Then
                    Return vSVR.fixedLengthRestriction
                Else
                    Return MyBase.fixedLength
                End If
            End Get
        End Property

        ''' <summary>
        ''' The result has one slot for each standard single value the reference selects, followed
        ''' by the reference's own single values; selected entries are found in the base list by
        ''' equal Value text. Example: refs "0" and "2" plus one own value "7" give three entries:
        ''' the base entries valued "0" and "2", then a new entry for "7". A reference value with no
        ''' base match leaves its slot Nothing.
        ''' </summary>
        Public Overrides ReadOnly Property SingleValue() As clsSingleValue()
            Get
                Dim StdSVcnt As Integer = 0
                If IsNothing(vSVR.StdSingleValueRef) = False Then
                    StdSVcnt = vSVR.StdSingleValueRef.Length
                End If
                Dim SVcnt As Integer = 0
                If IsNothing(vSVR.SingleValue) = False Then
                    SVcnt = vSVR.SingleValue.Length
                End If

                ' With neither list present, the full base list is returned unchanged, including
                ' the Boolean false/true default.
                If StdSVcnt + SVcnt = 0 Then
                    Return MyBase.SingleValue
                End If

                Dim SVs(StdSVcnt + SVcnt - 1) As clsSingleValue

                ' The order follows the reference's list, not the base list, and the first base
                ' entry with an equal value wins.
                For i As Integer = 0 To StdSVcnt - 1
                    For k As Integer = 0 To MyBase.SingleValue.Length - 1
                        If MyBase.SingleValue(k).Value = vSVR.StdSingleValueRef(i).value Then
                            SVs(i) = MyBase.SingleValue(k)
                            Exit For
                        End If
                    Next
                Next

                For i As Integer = StdSVcnt To StdSVcnt + SVcnt - 1
                    SVs(i) = New clsSingleValue(vDT, vSVR.SingleValue(i - StdSVcnt))
                Next
                Return SVs

            End Get
        End Property

        ''' <summary>
        ''' Uses the same merge as SingleValue, but standard ranges are matched by LowerValue alone,
        ''' so two base ranges sharing a lower bound both resolve to the first. Example: one range
        ''' ref with lower value "0" plus one own range give two entries.
        ''' </summary>
        Public Overrides ReadOnly Property ValueRange() As clsValueRange()
            Get

                Dim StdVRcnt As Integer = 0
                If IsNothing(vSVR.StdValueRangeRef) = False Then
                    StdVRcnt = vSVR.StdValueRangeRef.Length
                End If
                Dim VRcnt As Integer = 0
                If IsNothing(vSVR.ValueRange) = False Then
                    VRcnt = vSVR.ValueRange.Length
                End If

                If StdVRcnt + VRcnt = 0 Then
                    ' With nothing selected and nothing added, the base ranges are returned as
                    ' they are.
                    Return MyBase.ValueRange
                End If

                Dim VR(StdVRcnt + VRcnt - 1) As clsValueRange

                For i As Integer = 0 To StdVRcnt - 1
                    For k As Integer = 0 To MyBase.ValueRange.Length - 1
                        If MyBase.ValueRange(k).LowerValue = vSVR.StdValueRangeRef(i).lowerValue Then
                            VR(i) = MyBase.ValueRange(k)
                            Exit For
                        End If
                    Next
                Next

                For i As Integer = StdVRcnt To StdVRcnt + VRcnt - 1
                    VR(i) = New clsValueRange(vDT, vSVR.ValueRange(i - StdVRcnt))
                Next

                Return VR

            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps one datatype structure together with what the owning variable adds. The constructor
    ''' only stores its arguments, and each getter combines them on read. vIsDirParOverlay marks the
    ''' direct parameter overlay variable.
    ''' </summary>
    Public Class clsDatatype1
        Inherits clsDatatype

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vDaT As clsIODD.s_Datatype
        Private vDefaultValue As String
        Private vfixedLengthRestriction As String
        Private vrecordItemInfo() As clsIODD.s_RecordItemInfo
        Private vconditionSubindex() As Integer
        Private vstdRecordItemRef() As clsIODD.s_StdRecordItemRef
        Private vSingleValue() As clsIODD.s_SingleValue
        Private vValueRange() As clsIODD.s_ValueRange
        Private vVarName, vVarDescription As String
        Private vIsDirParOverlay As Boolean
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef DaT As clsIODD.s_Datatype, ByVal defaultValue As String, ByVal fixedLengthRestriction As String, ByRef recordItemInfo() As clsIODD.s_RecordItemInfo, ByRef conditionSubindex() As Integer, _
                ByRef stdRecordItemRef() As clsIODD.s_StdRecordItemRef, ByRef singleValue() As clsIODD.s_SingleValue, ByRef valueRange() As clsIODD.s_ValueRange, ByVal VarName As String, ByVal VarDescription As String, ByVal IsDirParOverlay As Boolean)
            vDT = DeviceT
            vDaT = DaT
            vDefaultValue = defaultValue
            vfixedLengthRestriction = fixedLengthRestriction
            vrecordItemInfo = recordItemInfo
            vconditionSubindex = conditionSubindex
            vstdRecordItemRef = stdRecordItemRef
            vSingleValue = singleValue
            vValueRange = valueRange
            vVarName = VarName
            vVarDescription = VarDescription
            vIsDirParOverlay = IsDirParOverlay
        End Sub

        Public Overrides ReadOnly Property ComplexDataTypeT() As clsDeviceType.eComplexDataType
            Get
                ' Records and arrays map directly. The three union kinds hit empty cases, which do
                ' not fall through in Visual Basic, so the getter ends without Return and yields
                ' the enum default none. Every other kind, including the scalar ones, counts as
                ' simple.
                Select Case vDaT.xsitype
                    Case clsIODD.eDataTypeT.RecordT
                        Return eComplexDataType.RecordT
                    Case clsIODD.eDataTypeT.ArrayT
                        Return eComplexDataType.ArrayT
                    Case clsIODD.eDataTypeT.ProcessDataUnionT
                    Case clsIODD.eDataTypeT.ProcessDataInUnionT
                    Case clsIODD.eDataTypeT.ProcessDataOutUnionT
                    Case Else
                        Return eComplexDataType.SimpleDataTypeT
                End Select
            End Get
        End Property


        Public Overrides ReadOnly Property subindexAccessSupported() As Boolean
            Get
                ' For the overlay the result is Nothing, which reads as False; for any other
                ' variable the datatype's own flag is passed through.
                If vIsDirParOverlay = True Then
                    Return Nothing
                Else
                    Return vDaT.subindexAccessSupported
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property bitlength() As Integer
            Get
                If vDaT.xsitype = clsIODD.eDataTypeT.ArrayT Then
                    ' The bit length of an array is the element count times the element length,
                    ' where a fixed length restriction overrides count. Example: 4
                    ' elements of 16 bits give 64.
                    If vfixedLengthRestriction <> "" Then
                        ' Val reads the leading number of the restriction text, so "8" counts as 8
                        ' elements and text without a leading number counts as 0.
                        Return CInt(Val(vfixedLengthRestriction)) * vDaT.SimpleDatatype.bitLength
                    End If
                    Return vDaT.count * vDaT.SimpleDatatype.bitLength
                Else
                    ' Records and simple types report the bit length stored in the description,
                    ' not a sum over their items.
                    Return vDaT.bitLength
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property RecordItem() As clsRecordItem()
            Get
                Dim RIT() As clsRecordItem = Nothing

                ' Arrays yield made-up elements, one per position, instead of stored record items.
                If vDaT.xsitype = clsIODD.eDataTypeT.ArrayT Then
                    'array
                    If vfixedLengthRestriction <> "" Then
                        ' Example: restriction "3" gives RIT(2), which has three elements, while
                        ' "0" gives RIT(-1), an empty array.
                        ReDim RIT(CInt(Val(vfixedLengthRestriction)) - 1)
                    Else
                        ReDim RIT(vDaT.count - 1)
                    End If

                    For i As Integer = 0 To RIT.Length - 1
                        ' Subindices run from 1 to the element count and are passed as Byte, so an
                        ' array of more than 255 elements overflows that conversion. All elements
                        ' share the variable's name, description and default value.
                        RIT(i) = New clsRecordItemArray(vDT, vDaT, i + 1, RIT.Length, vVarName, vVarDescription, vDefaultValue)
                    Next
                    Return RIT
                End If

                'record
                If IsNothing(vstdRecordItemRef) = False Then
                    'StdVar with own ref
                    ReDim RIT(vstdRecordItemRef.Length - 1)
                    ' When standard record item refs exist, only the referenced items appear, in
                    ' the order of the refs. Each ref is matched to the datatype's record item by
                    ' subindex, and a ref with no match leaves its slot Nothing.
                    For i As Integer = 0 To vstdRecordItemRef.Length - 1
                        For k As Integer = 0 To vDaT.RecordItem.Length - 1
                            If vstdRecordItemRef(i).subindex = vDaT.RecordItem(k).subindex Then
                                ' A default structure is used when no record item info has this
                                ' subindex, so defaultValue and the flags read their defaults.
                                Dim RII As New clsIODD.s_RecordItemInfo
                                If IsNothing(vrecordItemInfo) = False Then
                                    For m As Integer = 0 To vrecordItemInfo.Length - 1
                                        If vrecordItemInfo(m).subindex = vDaT.RecordItem(k).subindex Then
                                            RII = vrecordItemInfo(m)
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' An item is flagged as a condition when its subindex appears in
                                ' the condition subindices. Example: the list {2} flags subindex 2
                                ' only.
                                Dim IsCondition As Boolean = False
                                'con sub
                                If IsNothing(vconditionSubindex) = False Then
                                    For c As Integer = 0 To vconditionSubindex.Length - 1
                                        If vconditionSubindex(c) = vstdRecordItemRef(i).subindex Then
                                            IsCondition = True
                                            Exit For
                                        End If
                                    Next
                                End If

                                RIT(i) = New clsRecordItem1(vDT, vDaT.RecordItem(k), RII, IsCondition)
                                Exit For
                            End If
                        Next
                    Next
                    Return RIT
                End If

                ' Without refs, every record item of the datatype is wrapped, in its stored order.
                ' If the datatype has none, RIT stays Nothing and Nothing is returned.
                If IsNothing(vDaT.RecordItem) = False Then
                    ReDim RIT(vDaT.RecordItem.Length - 1)
                    For i As Integer = 0 To vDaT.RecordItem.Length - 1
                        Dim RII As New clsIODD.s_RecordItemInfo
                        If IsNothing(vrecordItemInfo) = False Then
                            For k As Integer = 0 To vrecordItemInfo.Length - 1
                                If vrecordItemInfo(k).subindex = vDaT.RecordItem(i).subindex Then
                                    RII = vrecordItemInfo(k)
                                    Exit For
                                End If
                            Next
                        End If
                        Dim IsCondition As Boolean = False
                        'con sub
                        If IsNothing(vconditionSubindex) = False Then
                            For c As Integer = 0 To vconditionSubindex.Length - 1
                                If vconditionSubindex(c) = vDaT.RecordItem(i).subindex Then
                                    IsCondition = True
                                    Exit For
                                End If
                            Next
                        End If

                        RIT(i) = New clsRecordItem1(vDT, vDaT.RecordItem(i), RII, IsCondition)
                    Next
                End If
                Return RIT
            End Get

        End Property

        Public Overrides ReadOnly Property SimpleDataType() As clsSimpleDatatype
            Get
                ' Only simple datatypes get a wrapper, which carries the restriction and the
                ' variable's extra single values and ranges. Records, arrays and the union kinds
                ' give Nothing.
                Select Case ComplexDataTypeT
                    Case eComplexDataType.SimpleDataTypeT
                        Return New clsSimpleDatatype1(vDT, vDaT, vfixedLengthRestriction, vSingleValue, vValueRange)
                    Case Else
                        Return Nothing
                End Select
            End Get
        End Property

    End Class

End Class
