' Describes the device's parameters, or variables, and their record items. clsVariable1 wraps a
' variable defined in the device description. clsStdVariableRef and clsVProcessData derive from it
' for standard variables referenced by id, overriding the default value, storage flag, condition
' flag and datatype with data from the reference. Datatype is the main path: it picks an inline
' datatype or a datatype reference and passes along the variable's name, description, default
' value, record item info and condition subindices, so that array elements and record items can be
' labelled and flagged. clsRecordItem1 wraps a stored record item, while clsRecordItemArray makes
' up one array element with a computed bit offset.
Imports IOLDT_C

Partial Public Class clsDeviceType

    ''' <summary>
    ''' Abstract variable. index is the ISDU index that GetSimpleDataType searches, and Datatype is
    ''' where the variable's extras are combined with its type.
    ''' </summary>
    Public MustInherit Class clsVariable

        Public MustOverride ReadOnly Property id() As String


        Public MustOverride ReadOnly Property index() As UInt16


        Public MustOverride ReadOnly Property accessRights() As clsIODD.eAccessRights


        Public MustOverride ReadOnly Property defaultValue() As String


        Public MustOverride ReadOnly Property [dynamic]() As Boolean


        Public MustOverride ReadOnly Property modifiesOtherVariables() As Boolean


        Public MustOverride ReadOnly Property excludedFromDataStorage() As Boolean


        Public MustOverride ReadOnly Property Datatype() As clsDatatype


        Public MustOverride ReadOnly Property Name() As String


        Public MustOverride ReadOnly Property Description() As String

        Public MustOverride ReadOnly Property IsCondition() As Boolean

    End Class


    ''' <summary>
    ''' Builds the default false/true single values without a device, so their names come from the
    ''' branch of clsSingleValue.Name that handles a missing device.
    ''' </summary>
    Private Class clsSVBoolean
        ''' <summary>
        ''' An upper bound of 1 gives two entries: SV(0) is false and SV(1) is true.
        ''' </summary>
        Public SV(1) As clsSingleValue
        Public Sub New()
            Dim SV1 As New clsIODD.s_SingleValue
            SV1.value = "false"
            SV1.Name = New clsIODD.s_TextRef
            SV1.Name.textId = "ELNERO_FALSE"
            SV(0) = New clsSingleValue(Nothing, SV1)
            SV1.value = "true"
            SV1.Name = New clsIODD.s_TextRef
            SV1.Name.textId = "ELNERO_TRUE"
            SV(1) = New clsSingleValue(Nothing, SV1)
        End Sub
    End Class

    ''' <summary>
    ''' Wraps a variable defined in the device description. Standard variable refs and process data
    ''' derive from it and override the parts a reference changes.
    ''' </summary>
    Public Class clsVariable1
        Inherits clsVariable

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vVar As clsIODD.s_Variable
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef Var As clsIODD.s_Variable)
            vDT = DeviceT
            vVar = Var
        End Sub

        Public Overrides ReadOnly Property accessRights() As clsIODD.eAccessRights
            Get
                Return vVar.accessRights
            End Get
        End Property

        ''' <summary>
        ''' Resolves name and description first so that array elements can be labelled with them. It
        ''' then picks the inline datatype when its xsitype is set, otherwise the referenced one.
        ''' </summary>
        Public Overrides ReadOnly Property Datatype() As clsDatatype
            Get
                Dim VarName As String = vDT.GetInternationalText(vVar.Name.textId)
                Dim VarDescription As String = vDT.GetInternationalText(vVar.Description.textId)
                Dim IsDirectParameters1 As Boolean
                ' Example: a variable at index 1 whose id is not V_DirectParameters_2, such as the
                ' overlay, gets True. Its datatype then reports subindex access as unsupported.
                If (vVar.index = 1) And (vVar.id <> "V_DirectParameters_2") Then
                    IsDirectParameters1 = True
                End If
                If vVar.Datatype.xsitype <> clsIODD.eDataTypeT.none Then
                    ' The inline branch passes the variable's condition subindices. The reference
                    ' branch passes Nothing for them, so record items reached by reference are not
                    ' flagged as conditions.
                    Return New clsDatatype1(vDT, vVar.Datatype, vVar.defaultValue, Nothing, vVar.RecordItemInfo, vVar._ConditionSubindex, Nothing, Nothing, Nothing, VarName, VarDescription, IsDirectParameters1)
                Else
                    Return New clsDatatypeRef(vDT, vVar.DatatypeRef, vVar.defaultValue, vVar.RecordItemInfo, Nothing, VarName, VarDescription, IsDirectParameters1)
                End If
            End Get
        End Property


        Public Overrides ReadOnly Property defaultValue() As String
            Get
                Return vVar.defaultValue
            End Get
        End Property


        Public Overrides ReadOnly Property Description() As String
            Get
                Return vDT.GetInternationalText(vVar.Description.textId)
            End Get
        End Property

        Public Overrides ReadOnly Property [dynamic]() As Boolean
            Get
                Return vVar.dynamic
            End Get
        End Property

        Public Overrides ReadOnly Property excludedFromDataStorage() As Boolean
            Get
                Return vVar.excludedFromDataStorage
            End Get
        End Property


        Public Overrides ReadOnly Property id() As String
            Get
                Return vVar.id
            End Get
        End Property

        Public Overrides ReadOnly Property index() As UInt16
            Get
                Return vVar.index
            End Get
        End Property

        Public Overrides ReadOnly Property IsCondition() As Boolean
            Get
                ' The condition flag stored on the variable itself.
                Return vVar._IsCondition
            End Get
        End Property

        Public Overrides ReadOnly Property modifiesOtherVariables() As Boolean
            Get
                Return vVar.modifiesOtherVariables
            End Get
        End Property


        Public Overrides ReadOnly Property Name() As String
            Get
                Return vDT.GetInternationalText(vVar.Name.textId)
            End Get
        End Property

    End Class

    Partial Public Class clsStdVariableRef
        Inherits clsVariable1

        ''' <summary>
        ''' These fields shadow the base class's private fields of the same names. The constructor
        ''' fills both sets, and the getters here read these.
        ''' </summary>
        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vSVR As clsIODD.s_StdVariableRef
        Private vSV As clsIODD.s_Variable
        ''' <summary>
        ''' The reference's default value replaces the standard variable's.
        ''' </summary>
        Public Overrides ReadOnly Property defaultValue() As String
            Get
                Return vSVR.defaultValue
            End Get
        End Property


        Public Overrides ReadOnly Property excludedFromDataStorage() As Boolean
            Get
                Return vSVR.excludedFromDataStorage
            End Get
        End Property

        Public Overrides ReadOnly Property IsCondition() As Boolean
            Get
                Return vSVR._IsCondition
            End Get
        End Property

        Public Overrides ReadOnly Property Datatype() As clsDatatype
            Get
                ' With an inline standard datatype, the reference's data goes along: the default
                ' value, fixed length restriction, condition subindices, referenced record items,
                ' and extra single values and ranges. Otherwise a clsStdDatatypeRef wraps the
                ' reference.
                If vSV.Datatype.xsitype <> clsIODD.eDataTypeT.none Then
                    Dim VarName As String = vDT.GetInternationalText(vSV.Name.textId)
                    Dim VarDescription As String = vDT.GetInternationalText(vSV.Description.textId)
                    Dim RIfromStd() As clsIODD.s_RecordItemInfo = Nothing
                    ' Record item info comes from the standard variable when it has any; otherwise
                    ' it is built from the reference's record item refs. Example: refs for
                    ' subindex 1 with default "0" and subindex 3 with default "5" give two infos
                    ' with those subindices and defaults, and both flags False.
                    If IsNothing(vSV.RecordItemInfo) = True Then
                        If IsNothing(vSVR.StdRecordItemRef) = False Then
                            ReDim RIfromStd(vSVR.StdRecordItemRef.Length - 1)
                            For i As Integer = 0 To vSVR.StdRecordItemRef.Length - 1
                                RIfromStd(i).subindex = vSVR.StdRecordItemRef(i).subindex
                                RIfromStd(i).defaultValue = vSVR.StdRecordItemRef(i).defaultValue
                                RIfromStd(i).excludedFromDataStorage = False
                                RIfromStd(i).modifiesOtherVariables = False
                            Next
                        End If
                    Else
                        RIfromStd = vSV.RecordItemInfo
                    End If

                    ' Standard references are never treated as the overlay, so the last argument
                    ' is False.
                    Return New clsDatatype1(vDT, vSV.Datatype, vSVR.defaultValue, vSVR.fixedLengthRestriction, RIfromStd, vSVR._ConditionSubindex, vSVR.StdRecordItemRef, vSVR.SingleValue, vSVR.ValueRange, VarName, VarDescription, False)
                Else
                    Return New clsStdDatatypeRef(vDT, vSVR, vSVR.fixedLengthRestriction)
                End If
            End Get
        End Property

    End Class

    Partial Public Class clsVProcessData
        Inherits clsVariable1

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vSVR As clsIODD.s_StdVariableRef
        Private vSV As clsIODD.s_Variable
        ''' <summary>
        ''' Index into ProcessDataCollection, captured when DeviceFunction built this variable. It
        ''' must lie within that collection for Name and Datatype to work.
        ''' </summary>
        Private vActivePDIndex As Integer

        Public Overrides ReadOnly Property Name() As String
            Get
                ' Example: the id "V_ProcessDataIn" or "V_ProcessDataInput" reads the input half
                ' of the selected entry. Any other id, the output ids included, reads the output
                ' half.
                If (vSVR.id = "V_ProcessDataInput") Or (vSVR.id = "V_ProcessDataIn") Then
                    With vDT.IODD
                        Return vDT.GetInternationalText(.ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataIn.Name.textId)
                    End With
                Else
                    With vDT.IODD
                        Return vDT.GetInternationalText(.ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataOut.Name.textId)
                    End With
                End If
            End Get
        End Property

        ''' <summary>
        ''' Process data carries no default value, so Nothing is returned.
        ''' </summary>
        Public Overrides ReadOnly Property defaultValue() As String
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property excludedFromDataStorage() As Boolean
            Get
                Return vSVR.excludedFromDataStorage
            End Get
        End Property

        Public Overrides ReadOnly Property IsCondition() As Boolean
            Get
                Return vSVR._IsCondition
            End Get
        End Property

        ''' <summary>
        ''' Makes the same input/output choice as Name. The datatype gets only the half's name, so
        ''' array elements are labelled with it and have no description.
        ''' </summary>
        Public Overrides ReadOnly Property Datatype() As clsDatatype
            Get

                Dim VarName As String
                If (vSVR.id = "V_ProcessDataInput") Or (vSVR.id = "V_ProcessDataIn") Then
                    With vDT.IODD
                        If .ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataIn.Datatype.xsitype <> clsIODD.eDataTypeT.none Then
                            VarName = vDT.GetInternationalText(.ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataIn.Name.textId)
                            Return New clsDatatype1(vDT, .ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataIn.Datatype, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, VarName, Nothing, False)
                        Else
                            VarName = vDT.GetInternationalText(.ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataIn.Name.textId)
                            Return New clsDatatypeRef(vDT, .ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataIn.DatatypeRef, Nothing, Nothing, Nothing, VarName, Nothing, False)
                        End If
                    End With
                Else
                    With vDT.IODD
                        If .ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataOut.Datatype.xsitype <> clsIODD.eDataTypeT.none Then
                            VarName = vDT.GetInternationalText(.ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataOut.Name.textId)
                            Return New clsDatatype1(vDT, .ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataOut.Datatype, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, VarName, Nothing, False)
                        Else
                            VarName = vDT.GetInternationalText(.ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataOut.Name.textId)
                            Return New clsDatatypeRef(vDT, .ProfileBody.DeviceFunction.ProcessDataCollection(vActivePDIndex).ProcessDataOut.DatatypeRef, Nothing, Nothing, Nothing, VarName, Nothing, False)
                        End If
                    End With
                End If

            End Get
        End Property


    End Class

    ''' <summary>
    ''' Abstract record item or array element; subindex identifies it within its variable.
    ''' </summary>
    Public MustInherit Class clsRecordItem

        Public MustOverride ReadOnly Property subindex() As Byte

        Public MustOverride ReadOnly Property Name() As String

        Public MustOverride ReadOnly Property TextId() As String

        Public MustOverride ReadOnly Property Description() As String


        Public MustOverride ReadOnly Property accessRightRestriction() As clsIODD.eAccessRights


        Public MustOverride ReadOnly Property bitOffset() As String


        Public MustOverride ReadOnly Property SimpleDatatype() As clsSimpleDatatype


        Public MustOverride ReadOnly Property defaultValue() As String

        Public MustOverride ReadOnly Property IsCondition() As Boolean


        Public MustOverride ReadOnly Property modifiesOtherVariables() As Boolean


        Public MustOverride ReadOnly Property excludedFromDataStorage() As Boolean


        Public MustOverride ReadOnly Property safeItem() As Boolean


    End Class

    ''' <summary>
    ''' Wraps a stored record item together with the matching record item info and the condition
    ''' flag worked out by clsDatatype1.RecordItem.
    ''' </summary>
    Public Class clsRecordItem1
        Inherits clsRecordItem

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vRI As clsIODD.s_RecordItem
        ''' <summary>
        ''' May be a default structure when no info matched; defaultValue and the two flags then
        ''' read its defaults.
        ''' </summary>
        Private vRII As clsIODD.s_RecordItemInfo
        Private vIsCondition As Boolean
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef RI As clsIODD.s_RecordItem, ByRef RII As clsIODD.s_RecordItemInfo, ByVal IsCondition As Boolean)
            vDT = DeviceT
            vRI = RI
            vRII = RII
            vIsCondition = IsCondition
        End Sub

        Public Overrides ReadOnly Property accessRightRestriction() As clsIODD.eAccessRights
            Get
                Return vRI.accessRightRestriction
            End Get
        End Property


        Public Overrides ReadOnly Property bitOffset() As String
            Get
                Return vRI.bitOffset
            End Get
        End Property


        Public Overrides ReadOnly Property SimpleDatatype() As clsSimpleDatatype
            Get
                ' Uses the inline element type when its xsitype is set, otherwise the referenced
                ' datatype.
                If vRI.SimpleDatatype.xsitype <> clsIODD.eDataTypeT.none Then
                    Return New clsSimpleDatatypeAtComplexDT(vDT, vRI.SimpleDatatype)
                Else
                    Return New clsSimpleDatatypeRefT(vDT, vRI.DatatypeRef)
                End If
            End Get
        End Property


        Public Overrides ReadOnly Property defaultValue() As String
            Get
                Return vRII.defaultValue
            End Get
        End Property

        Public Overrides ReadOnly Property IsCondition() As Boolean
            Get
                Return vIsCondition
            End Get
        End Property


        Public Overrides ReadOnly Property Name() As String
            Get
                Return vDT.GetInternationalText(vRI.Name.textId)
            End Get
        End Property

        ''' <summary>
        ''' The raw text id, unlike Name, which resolves it.
        ''' </summary>
        Public Overrides ReadOnly Property TextId() As String
            Get
                Return vRI.Name.textId
            End Get
        End Property


        Public Overrides ReadOnly Property Description() As String
            Get
                Return vDT.GetInternationalText(vRI.Description.textId)
            End Get
        End Property


        Public Overrides ReadOnly Property subindex() As Byte
            Get
                Return vRI.subindex
            End Get
        End Property


        Public Overrides ReadOnly Property modifiesOtherVariables() As Boolean
            Get
                Return vRII.modifiesOtherVariables
            End Get
        End Property


        Public Overrides ReadOnly Property excludedFromDataStorage() As Boolean
            Get
                Return vRII.excludedFromDataStorage
            End Get
        End Property


        Public Overrides ReadOnly Property safeItem() As Boolean
            Get
                Return vRI.safeItem
            End Get
        End Property

    End Class


    ''' <summary>
    ''' An array element made up from the array's datatype. All elements share the same type, name,
    ''' description and default.
    ''' </summary>
    Public Class clsRecordItemArray
        Inherits clsRecordItem

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vDaT As clsIODD.s_Datatype
        Private vSubindex As Byte   'starting with 1
        Private vCount As Integer   'DaT.count
        Private vDefaultValue As String
        Private vVarName, vVarDescription As String
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef DaT As clsIODD.s_Datatype, ByVal subindex As Byte, ByVal count As Integer, ByVal VarName As String, ByVal VarDescription As String, ByVal defaultValue As String)
            vDT = DeviceT
            vDaT = DaT
            vSubindex = subindex
            vCount = count
            vDefaultValue = defaultValue
            vVarName = VarName
            vVarDescription = VarDescription
        End Sub


        Public Overrides ReadOnly Property accessRightRestriction() As clsIODD.eAccessRights
            Get
                ' Elements carry no access restriction of their own.
                Return clsIODD.eAccessRights.none
            End Get
        End Property

        Public Overrides ReadOnly Property bitOffset() As String
            Get
                ' The first element sits at the highest offset. Example: with 4 elements of 16
                ' bits, subindex 1 gets offset 48 and subindex 4 gets offset 0.
                Return ((vCount - vSubindex) * GetBitLength(SimpleDatatype)).ToString
            End Get
        End Property

        ''' <summary>
        ''' The bit size of one element is fixed for Boolean (1), Float32 (32) and the two time
        ''' kinds (64). Integers use their stored bit length, and strings use fixedLength bytes
        ''' times 8, so fixedLength 10 gives 80. Unknown kinds give 0, which puts every element at
        ''' offset 0.
        ''' </summary>
        Private Function GetBitLength(ByRef SDT As clsSimpleDatatype) As Integer

            With SDT

                Select Case .SimpleDataTypeT

                    Case eSimpleDataTypeT.BooleanT
                        Return 1

                    Case eSimpleDataTypeT.IntegerT
                        Return .bitLength

                    Case eSimpleDataTypeT.UIntegerT
                        Return .bitLength

                    Case eSimpleDataTypeT.Float32T
                        Return 32

                    Case eSimpleDataTypeT.OctetStringT
                        Return .fixedLength * 8

                    Case eSimpleDataTypeT.StringT
                        Return .fixedLength * 8

                    Case eSimpleDataTypeT.TimeT
                        Return 64

                    Case eSimpleDataTypeT.TimeSpanT
                        Return 64

                    Case Else
                        Return 0

                End Select
            End With
        End Function

        ''' <summary>
        ''' Every element has the array's element type, whether inline or referenced.
        ''' </summary>
        Public Overrides ReadOnly Property SimpleDatatype() As clsSimpleDatatype
            Get
                If vDaT.SimpleDatatype.xsitype <> clsIODD.eDataTypeT.none Then
                    Return New clsSimpleDatatypeAtComplexDT(vDT, vDaT.SimpleDatatype)
                Else
                    Return New clsSimpleDatatypeRefT(vDT, vDaT.DatatypeRef)
                End If
            End Get
        End Property


        Public Overrides ReadOnly Property defaultValue() As String
            Get
                Return vDefaultValue
            End Get
        End Property

        Public Overrides ReadOnly Property IsCondition() As Boolean
            Get
                Return False
            End Get
        End Property


        Public Overrides ReadOnly Property Name() As String
            Get
                ' Example: the variable name "Speed" with subindex 3 gives "Speed [3]".
                Return vVarName & " [" & vSubindex.ToString & "]"
            End Get
        End Property

        Public Overrides ReadOnly Property TextId() As String
            Get
                ' Elements have no text id, because Name is built rather than looked up.
                Return ""
            End Get
        End Property


        Public Overrides ReadOnly Property Description() As String
            Get
                Return vVarDescription
            End Get
        End Property


        Public Overrides ReadOnly Property subindex() As Byte
            Get
                Return vSubindex
            End Get
        End Property


        ''' <summary>
        ''' Elements report both data flags as False, since there is no record item info to read
        ''' them from.
        ''' </summary>
        Public Overrides ReadOnly Property modifiesOtherVariables() As Boolean
            Get
                Return False
            End Get
        End Property


        Public Overrides ReadOnly Property excludedFromDataStorage() As Boolean
            Get
                Return False
            End Get
        End Property


        Public Overrides ReadOnly Property safeItem() As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

End Class
