' Describes simple scalar datatypes: their kind, bit length, encoding, fixed length, and the lists
' of named single values and value ranges. clsSimpleDatatypeAtComplexDT wraps the element type
' stored inside a record item or array. clsSimpleDatatype1 wraps a full datatype and appends
' variable-level single values and ranges after the datatype's own; clsStdSimpleDatatypeRef builds
' on it. A Boolean type with no single values gets the built-in false/true pair from clsSVBoolean,
' whose entries have no device and name themselves without any text lookup. clsSingleValue and
' clsValueRange resolve their names through the device on every read.
Partial Public Class clsDeviceType

    ''' <summary>
    ''' Abstract simple type view. SingleValue and ValueRange may return Nothing when nothing is
    ''' defined.
    ''' </summary>
    Public MustInherit Class clsSimpleDatatype

        Public MustOverride ReadOnly Property SimpleDataTypeT() As eSimpleDataTypeT

        Public MustOverride ReadOnly Property bitLength() As Integer


        Public MustOverride ReadOnly Property encoding() As clsIODD.eEncoding


        Public MustOverride ReadOnly Property fixedLength() As Integer


        Public MustOverride ReadOnly Property SingleValue() As clsSingleValue()

        Public MustOverride ReadOnly Property ValueRange() As clsValueRange()

    End Class


    ''' <summary>
    ''' Wraps the element type stored inline in a record item or array. It has no variable-level
    ''' restriction and no extra lists.
    ''' </summary>
    Public Class clsSimpleDatatypeAtComplexDT
        Inherits clsSimpleDatatype

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vSDT As clsIODD.s_SimpleDatatype
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef SDT As clsIODD.s_SimpleDatatype)
            vDT = DeviceT
            vSDT = SDT
        End Sub

        Public Overrides ReadOnly Property SimpleDataTypeT() As eSimpleDataTypeT
            Get
                ' The eight scalar kinds map one to one; any other kind, such as a record or
                ' array, gives none.
                Select Case vSDT.xsitype
                    Case clsIODD.eDataTypeT.BooleanT
                        Return eSimpleDataTypeT.BooleanT
                    Case clsIODD.eDataTypeT.IntegerT
                        Return eSimpleDataTypeT.IntegerT
                    Case clsIODD.eDataTypeT.UIntegerT
                        Return eSimpleDataTypeT.UIntegerT
                    Case clsIODD.eDataTypeT.Float32T
                        Return eSimpleDataTypeT.Float32T
                    Case clsIODD.eDataTypeT.TimeT
                        Return eSimpleDataTypeT.TimeT
                    Case clsIODD.eDataTypeT.TimeSpanT
                        Return eSimpleDataTypeT.TimeSpanT
                    Case clsIODD.eDataTypeT.StringT
                        Return eSimpleDataTypeT.StringT
                    Case clsIODD.eDataTypeT.OctetStringT
                        Return eSimpleDataTypeT.OctetStringT
                    Case Else
                        Return eSimpleDataTypeT.none
                End Select

            End Get
        End Property


        Public Overrides ReadOnly Property bitLength() As Integer
            Get
                Return vSDT.bitLength
            End Get
        End Property


        Public Overrides ReadOnly Property encoding() As clsIODD.eEncoding
            Get
                Return vSDT.encoding
            End Get
        End Property


        ''' <summary>
        ''' No restriction applies here, so the stored fixed length is returned.
        ''' </summary>
        Public Overrides ReadOnly Property fixedLength() As Integer
            Get
                Return vSDT.fixedLength
            End Get
        End Property


        ''' <summary>
        ''' Stored single values take priority. A Boolean without them gets the built-in false/true
        ''' pair, and any other type gets Nothing.
        ''' </summary>
        Public Overrides ReadOnly Property SingleValue() As clsSingleValue()
            Get
                If IsNothing(vSDT.SingleValue) = False Then
                    Dim SVs(vSDT.SingleValue.Length - 1) As clsSingleValue
                    For i As Integer = 0 To vSDT.SingleValue.Length - 1
                        SVs(i) = New clsSingleValue(vDT, vSDT.SingleValue(i))
                    Next
                    Return SVs
                ElseIf vSDT.xsitype = clsIODD.eDataTypeT.BooleanT Then
                    Dim r As New clsSVBoolean
                    Return r.SV
                Else
                    Return Nothing
                End If
            End Get
        End Property


        Public Overrides ReadOnly Property ValueRange() As clsValueRange()
            Get
                ' Returns Nothing when the type defines no ranges; unlike single values, ranges
                ' have no Boolean default.
                If IsNothing(vSDT.ValueRange) = False Then
                    Dim VRs(vSDT.ValueRange.Length - 1) As clsValueRange
                    For i As Integer = 0 To vSDT.ValueRange.Length - 1
                        VRs(i) = New clsValueRange(vDT, vSDT.ValueRange(i))
                    Next
                    Return VRs
                Else
                    Return Nothing
                End If
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps a whole datatype structure and appends the single values and ranges supplied by the
    ''' owning variable after the datatype's own.
    ''' </summary>
    Public Class clsSimpleDatatype1
        Inherits clsSimpleDatatype

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vDaT As clsIODD.s_Datatype
        Private vfixedLengthRestriction As String
        Private vSingleValue() As clsIODD.s_SingleValue
        Private vValueRange() As clsIODD.s_ValueRange
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef DaT As clsIODD.s_Datatype, ByVal fixedLengthRestriction As String, _
                 ByRef SingleValue() As clsIODD.s_SingleValue, ByRef ValueRange() As clsIODD.s_ValueRange)
            vDT = DeviceT
            vDaT = DaT
            vfixedLengthRestriction = fixedLengthRestriction
            vSingleValue = SingleValue
            vValueRange = ValueRange
        End Sub

        Public Overrides ReadOnly Property SimpleDataTypeT() As eSimpleDataTypeT
            Get
                ' The same mapping as clsSimpleDatatypeAtComplexDT, applied to the full datatype's
                ' kind.
                Select Case vDaT.xsitype
                    Case clsIODD.eDataTypeT.BooleanT
                        Return eSimpleDataTypeT.BooleanT
                    Case clsIODD.eDataTypeT.IntegerT
                        Return eSimpleDataTypeT.IntegerT
                    Case clsIODD.eDataTypeT.UIntegerT
                        Return eSimpleDataTypeT.UIntegerT
                    Case clsIODD.eDataTypeT.Float32T
                        Return eSimpleDataTypeT.Float32T
                    Case clsIODD.eDataTypeT.TimeT
                        Return eSimpleDataTypeT.TimeT
                    Case clsIODD.eDataTypeT.TimeSpanT
                        Return eSimpleDataTypeT.TimeSpanT
                    Case clsIODD.eDataTypeT.StringT
                        Return eSimpleDataTypeT.StringT
                    Case clsIODD.eDataTypeT.OctetStringT
                        Return eSimpleDataTypeT.OctetStringT
                    Case Else
                        Return eSimpleDataTypeT.none
                End Select

            End Get
        End Property

        Public Overrides ReadOnly Property bitLength() As Integer
            Get
                Return vDaT.bitLength
            End Get
        End Property

        Public Overrides ReadOnly Property encoding() As clsIODD.eEncoding
            Get
                Return vDaT.encoding
            End Get
        End Property

        Public Overrides ReadOnly Property fixedLength() As Integer
            Get
                ' A restriction string overrides the stored length and is converted implicitly, so
                ' "12" gives 12. Text that is not a number makes that conversion throw.
                If IsNothing(vfixedLengthRestriction) = False Then
                    Return vfixedLengthRestriction
                End If
                Return vDaT.fixedLength
            End Get
        End Property

        ''' <summary>
        ''' The datatype's own values come first, then the variable's. Example: 2 stored values and
        ''' 1 variable value give 3 entries, with the variable's value at index 2.
        ''' </summary>
        Public Overrides ReadOnly Property SingleValue() As clsSingleValue()
            Get
                Dim SVs() As clsSingleValue = Nothing
                Dim cA As Integer

                If IsNothing(vDaT.SingleValue) = False Then
                    ReDim SVs(vDaT.SingleValue.Length - 1)
                    For i As Integer = 0 To vDaT.SingleValue.Length - 1
                        SVs(i) = New clsSingleValue(vDT, vDaT.SingleValue(i))
                    Next
                End If

                If IsNothing(vSingleValue) = False Then
                    If IsNothing(SVs) Then
                        ' ReDim to -1 makes an empty array, so Length reads 0 and ReDim Preserve
                        ' can then extend it.
                        ReDim SVs(-1)
                    End If
                    cA = SVs.Length 'count 1st range
                    ' Preserve keeps the datatype entries already placed at the front.
                    ReDim Preserve SVs(SVs.Length + vSingleValue.Length - 1)
                    For i As Integer = 0 To vSingleValue.Length - 1
                        SVs(i + cA) = New clsSingleValue(vDT, vSingleValue(i))
                    Next
                End If

                ' The Boolean pair applies only when neither list supplied anything.
                If IsNothing(SVs) AndAlso (vDaT.xsitype = clsIODD.eDataTypeT.BooleanT) Then
                    Dim r As New clsSVBoolean
                    Return r.SV
                End If

                Return SVs
            End Get
        End Property

        ''' <summary>
        ''' Uses the same merge as SingleValue; when neither list is present, Nothing is returned.
        ''' </summary>
        Public Overrides ReadOnly Property ValueRange() As clsValueRange()
            Get
                Dim VRs() As clsValueRange = Nothing
                Dim cA As Integer

                If IsNothing(vDaT.ValueRange) = False Then
                    ReDim VRs(vDaT.ValueRange.Length - 1)
                    For i As Integer = 0 To vDaT.ValueRange.Length - 1
                        VRs(i) = New clsValueRange(vDT, vDaT.ValueRange(i))
                    Next
                End If

                If IsNothing(vValueRange) = False Then
                    If IsNothing(VRs) Then
                        ReDim VRs(-1)
                    End If
                    cA = VRs.Length 'count 1st range
                    ReDim Preserve VRs(VRs.Length + vValueRange.Length - 1)
                    For i As Integer = 0 To vValueRange.Length - 1
                        VRs(i + cA) = New clsValueRange(vDT, vValueRange(i))
                    Next
                End If

                Return VRs
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps one named value. vDT is Nothing for the built-in Boolean pair.
    ''' </summary>
    Public Class clsSingleValue

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vSV As clsIODD.s_SingleValue
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef SV As clsIODD.s_SingleValue)
            vDT = DeviceT
            vSV = SV
        End Sub

        '++Fixes isnothing(vdt) problem 18.8.2011
        Public ReadOnly Property Name() As String
            Get
                ' Without a device, only the two built-in text ids are known, giving "false" or
                ' "true"; any other id yields "".
                If IsNothing(vDT) = True Then
                    'used for StdVar boolean
                    Select Case vSV.Name.textId
                        Case "ELNERO_FALSE"
                            Return "false"
                        Case "ELNERO_TRUE"
                            Return "true"
                        Case Else
                            Return ""
                    End Select
                Else
                    Return vDT.GetInternationalText(vSV.Name.textId)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The raw value text. clsStdSimpleDatatypeRef matches standard entries by comparing this
        ''' string.
        ''' </summary>
        Public ReadOnly Property Value() As String
            Get
                Return vSV.value
            End Get
        End Property

    End Class

    Public Class clsValueRange

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vVR As clsIODD.s_ValueRange
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef VR As clsIODD.s_ValueRange)
            vDT = DeviceT
            vVR = VR
        End Sub

        ''' <summary>
        ''' Needs a device, since the name resolves through vDT.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return vDT.GetInternationalText(vVR.Name.textId)
            End Get
        End Property

        ''' <summary>
        ''' Used as the match key when a standard reference selects ranges.
        ''' </summary>
        Public ReadOnly Property LowerValue() As String
            Get
                Return vVR.lowerValue
            End Get
        End Property

        Public ReadOnly Property UpperValue() As String
            Get
                Return vVR.upperValue
            End Get
        End Property

    End Class


    ''' <summary>
    ''' none covers every datatype kind that is not one of the scalar kinds.
    ''' </summary>
    Public Enum eSimpleDataTypeT
        none
        BooleanT
        UIntegerT
        IntegerT
        Float32T
        TimeSpanT
        TimeT
        StringT
        OctetStringT
    End Enum


End Class
