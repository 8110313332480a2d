Partial Public Class clsTC
    Dim xlib As New clsXML
    Const c_MenuDepth As Integer = 3

    ''' <summary>
    ''' Builds the result message from a header naming the test case plus a verdict. Errors take
    ''' precedence over warnings, and any collected message text follows the verdict.
    ''' </summary>
    Public Function Muster(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim rc As New clsTestCases.sResult
        Dim Hdr As String = "test case : """ & "Muster" & """ : "
        If rc.myErrors = 0 And rc.myWarnings = 0 Then
            rc.myErrorsMsg = Hdr & "ok"
        ElseIf rc.myErrors = 0 Then
            rc.myWarningsMsg = Hdr & "warnings occured" & rc.myWarningsMsg
        Else
            rc.myErrorsMsg = Hdr & "errors occured" & rc.myErrorsMsg
        End If
        Return rc
    End Function

#Region "GetVariableU.."
    ''' <summary>
    ''' Resolves an id to a full variable description, searching the sources in a fixed order where
    ''' the first match wins: device variables, then standard variable references, then the direct
    ''' parameter overlay, then process data. Subindex 0 means the whole variable; any other value
    ''' selects one record item. An unknown id returns an empty s_VariableU, so it shows only
    ''' through empty fields.
    ''' </summary>
    Private Function GetVariableUFromRef(ByRef D As clsTestCases.s_GD, ByVal VarId As String, ByVal subindex As Byte) As clsIODD.s_VariableU
        Dim el As clsIODD.s_Variable
        Dim sr As clsIODD.s_StdVariableRef
        Dim pd As clsIODD.s_ProcessData

        Dim VariableU As New clsIODD.s_VariableU

        Dim found As Boolean = False

        ' A device may declare no variables; the collection is then Nothing and this source is
        ' skipped.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For Each el In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                If el.id = VarId Then
                    If subindex = 0 Then
                        VariableU = GetVariableUFromVariable(D.IOD, el)
                    Else
                        VariableU = GetVariableUFromRecordItem(D.IOD, el, subindex)
                    End If
                    found = True
                    Exit For
                End If
            Next
        End If
        If Not found Then
            ' Consulted only when no device variable has this id, so a device variable shadows a
            ' standard reference with the same id.
            If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
                For Each sr In D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
                    If sr.id = VarId Then
                        If subindex = 0 Then
                            VariableU = GetVariableUFromStdVariableRef(D, sr)
                        Else
                            VariableU = GetVariableUFromStdVariableRefRecordItem(D, sr, subindex)
                        End If
                        found = True
                        Exit For
                    End If
                Next
            End If
        End If
        If Not found Then
            If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay) Then
                With D.IOD
                    ' The overlay is a single entry, not a list, so its id is compared directly.
                    If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id = VarId Then
                        If subindex = 0 Then
                            VariableU = GetVariableUFromDirectParameterOverlay(D.IOD, D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay)
                        Else
                            VariableU = GetVariableUFromDirectParameterOverlayRecordItem(D.IOD, D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay, subindex)
                        End If
                        found = True
                    End If
                End With
            End If
        End If

        ' PD
        If Not found Then
            ' Each process data entry has an input and an output part. The input is checked first,
            ' so if both carry the id, the input wins.
            If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection) Then
                For Each pd In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
                    If pd.ProcessDataIn.id = VarId Then
                        If subindex = 0 Then
                            VariableU = GetVariableUFromPD(D.IOD, pd.ProcessDataIn)
                        Else
                            VariableU = GetVariableUFromPDRecordItem(D.IOD, pd.ProcessDataIn, subindex)
                        End If
                        found = True
                        Exit For
                    ElseIf pd.ProcessDataOut.id = VarId Then
                        If subindex = 0 Then
                            VariableU = GetVariableUFromPD(D.IOD, pd.ProcessDataOut)
                        Else
                            VariableU = GetVariableUFromPDRecordItem(D.IOD, pd.ProcessDataOut, subindex)
                        End If
                        found = True
                        Exit For
                    End If
                Next
            End If
        End If

        Return VariableU
    End Function

    ''' <summary>
    ''' Copies a device variable and fills in datatype details that are only given by reference, so
    ''' the result is self-contained. An inline type is used first; a DatatypeRef is followed only
    ''' when no inline type is given.
    ''' </summary>
    Private Function GetVariableUFromVariable(ByRef IOD As clsIODD, ByVal el As clsIODD.s_Variable) As clsIODD.s_VariableU
        Dim VariableU As New clsIODD.s_VariableU
        With VariableU
            .accessRights = el.accessRights
            .defaultValue = el.defaultValue
            .id = el.id
            .Description = el.Description
            .dynamic = el.dynamic
            .index = el.index
            .mandatory = el.mandatory
            .Name = el.Name
            .RecordItemInfo = el.RecordItemInfo

            ' Datatype
            If el.Datatype.xsitype <> "" Then
                .Datatype = el.Datatype
                Select Case el.Datatype.xsitype
                    Case "ArrayT"
                        ' An array whose element type is given by reference has an empty
                        ' SimpleDatatype, which is filled from the datatype collection. There is
                        ' no Exit For, so with duplicate ids the last match is written.
                        If el.Datatype.SimpleDatatype.xsitype = "" Then
                            If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                Dim d As clsIODD.s_Datatype
                                For Each d In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                    If d.id = .Datatype.DatatypeRef.datatypeId Then
                                        .Datatype.SimpleDatatype.xsitype = d.xsitype
                                        .Datatype.SimpleDatatype.bitLength = d.bitLength
                                        .Datatype.SimpleDatatype.encoding = d.encoding
                                        .Datatype.SimpleDatatype.fixedLength = d.fixedLength
                                        .Datatype.SimpleDatatype.SingleValue = d.SingleValue
                                        .Datatype.SimpleDatatype.ValueRange = d.ValueRange
                                        .Datatype.SimpleDatatype.Name = d.Name
                                    End If
                                Next
                            End If
                        End If
                    Case "RecordT"
                        Dim j As Integer
                        ' Only record items that reference a datatype are resolved, and each gets
                        ' the referenced fields in its SimpleDatatype. Items with an inline simple
                        ' type stay as they are.
                        For j = 0 To .Datatype.RecordItem.Length - 1
                            If .Datatype.RecordItem(j).DatatypeRef.datatypeId <> "" Then
                                If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                    Dim r As clsIODD.s_Datatype
                                    For Each r In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                        If r.id = .Datatype.RecordItem(j).DatatypeRef.datatypeId Then
                                            .Datatype.RecordItem(j).SimpleDatatype.xsitype = r.xsitype
                                            .Datatype.RecordItem(j).SimpleDatatype.bitLength = r.bitLength
                                            .Datatype.RecordItem(j).SimpleDatatype.encoding = r.encoding
                                            .Datatype.RecordItem(j).SimpleDatatype.fixedLength = r.fixedLength
                                            .Datatype.RecordItem(j).SimpleDatatype.SingleValue = r.SingleValue
                                            .Datatype.RecordItem(j).SimpleDatatype.ValueRange = r.ValueRange
                                            .Datatype.RecordItem(j).SimpleDatatype.Name = r.Name
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    Case Else
                        .Datatype = el.Datatype
                End Select
            Else
                ' Without an inline type the referenced datatype is copied, and its Name replaces
                ' the Name set above. If the reference matches no entry, Datatype stays at its
                ' defaults.
                If el.DatatypeRef.datatypeId <> "" Then
                    If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                        Dim d As clsIODD.s_Datatype
                        For Each d In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                            If d.id = el.DatatypeRef.datatypeId Then
                                .Name = d.Name
                                .Datatype.xsitype = d.xsitype
                                .Datatype.SimpleDatatype = d.SimpleDatatype
                                .Datatype.SingleValue = d.SingleValue
                                .Datatype.ValueRange = d.ValueRange
                                .Datatype.bitLength = d.bitLength
                                .Datatype.count = d.count
                                .Datatype.encoding = d.encoding
                                .Datatype.fixedLength = d.fixedLength
                                .Datatype.RecordItem = d.RecordItem
                                .Datatype.subindexAccessSupported = d.subindexAccessSupported
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        End With

        Return VariableU
    End Function

    ''' <summary>
    ''' Resolves one subindex of a device variable, which is looked up again by id. Its type decides
    ''' how the subindex is read: inline record, inline array, or a referenced record or array. If
    ''' nothing applies, the empty result comes back with subindex 0.
    ''' </summary>
    Private Function GetVariableUFromRecordItem(ByRef IOD As clsIODD, ByVal el As clsIODD.s_Variable, ByVal Subindex As Byte) As clsIODD.s_VariableU

        Dim VariableU As New clsIODD.s_VariableU

        For Each Var As clsIODD.s_Variable In IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
            If el.id = Var.id Then
                If el.Datatype.xsitype = "RecordT" Then
                    With VariableU
                        .id = Var.id
                        .accessRights = Var.accessRights
                        If Not IsNothing(Var.Datatype.RecordItem) Then
                            For Each RecordItem As clsIODD.s_RecordItem In Var.Datatype.RecordItem
                                ' Returns on the first record item with this subindex. The default
                                ' value comes from the RecordItemInfo with the same subindex, if
                                ' there is one.
                                If RecordItem.subindex = Subindex Then
                                    .subindex = Subindex
                                    ' An item typed by reference takes the whole referenced
                                    ' datatype and its Name. It keeps the variable's access rights
                                    ' and gets no bit offset here.
                                    If RecordItem.DatatypeRef.datatypeId <> "" Then
                                        If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                            For Each d As clsIODD.s_Datatype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                                If d.id = RecordItem.DatatypeRef.datatypeId Then
                                                    .Name = d.Name
                                                    .Datatype.xsitype = d.xsitype
                                                    .Datatype.SimpleDatatype = d.SimpleDatatype
                                                    .Datatype.SingleValue = d.SingleValue
                                                    .Datatype.ValueRange = d.ValueRange
                                                    .Datatype.bitLength = d.bitLength
                                                    .Datatype.count = d.count
                                                    .Datatype.encoding = d.encoding
                                                    .Datatype.fixedLength = d.fixedLength
                                                    .Datatype.RecordItem = d.RecordItem
                                                    .Datatype.subindexAccessSupported = d.subindexAccessSupported
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    Else
                                        ' An empty restriction keeps the variable's access rights;
                                        ' a non-empty one replaces them for this item only.
                                        If RecordItem.accessRightRestriction <> "" Then
                                            .accessRights = RecordItem.accessRightRestriction
                                        End If
                                        .bitOffset = RecordItem.bitOffset
                                        .Datatype.xsitype = RecordItem.SimpleDatatype.xsitype
                                        .Datatype.bitLength = RecordItem.SimpleDatatype.bitLength
                                        .Datatype.fixedLength = RecordItem.SimpleDatatype.fixedLength
                                        .Datatype.id = RecordItem.SimpleDatatype.id
                                        .Datatype.SingleValue = RecordItem.SimpleDatatype.SingleValue
                                        .Datatype.ValueRange = RecordItem.SimpleDatatype.ValueRange
                                        .Name = RecordItem.Name
                                    End If
                                    If Not IsNothing(Var.RecordItemInfo) Then
                                        For Each rii As clsIODD.s_RecordItemInfo In Var.RecordItemInfo
                                            If rii.subindex = Subindex Then
                                                .defaultValue = rii.defaultValue
                                                Return VariableU
                                            End If
                                        Next
                                    End If
                                    Return VariableU
                                End If
                            Next
                        End If
                    End With
                ElseIf el.Datatype.xsitype = "ArrayT" Then
                    With VariableU
                        .id = Var.id
                        .defaultValue = Var.defaultValue
                        .accessRights = Var.accessRights
                        .Datatype = Var.Datatype
                        .Name = Var.Name
                        ' Array elements are not split out. The whole array datatype is returned,
                        ' and the subindex is kept only while it does not exceed count: with count
                        ' 4, subindex 4 is kept and subindex 5 becomes 0.
                        If Subindex > Var.Datatype.count Then
                            .subindex = 0
                        Else
                            .subindex = Subindex
                        End If
                        Return VariableU
                    End With
                ElseIf el.DatatypeRef.datatypeId <> "" Then
                    ' For a variable without an inline type, the referenced datatype decides
                    ' between record and array handling; any other referenced type gives an empty
                    ' result.
                    For Each d As clsIODD.s_Datatype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                        If d.id = el.DatatypeRef.datatypeId Then
                            If d.xsitype = "RecordT" Then
                                With VariableU
                                    .id = Var.id
                                    .accessRights = Var.accessRights
                                    If Not IsNothing(d.RecordItem) Then
                                        For Each RecordItem As clsIODD.s_RecordItem In d.RecordItem
                                            If RecordItem.subindex = Subindex Then
                                                If RecordItem.DatatypeRef.datatypeId = "" Then
                                                    .subindex = Subindex
                                                    .accessRights = RecordItem.accessRightRestriction
                                                    .bitOffset = RecordItem.bitOffset
                                                    .Datatype.xsitype = RecordItem.SimpleDatatype.xsitype
                                                    .Datatype.bitLength = RecordItem.SimpleDatatype.bitLength
                                                    .Datatype.fixedLength = RecordItem.SimpleDatatype.fixedLength
                                                    .Datatype.id = RecordItem.SimpleDatatype.id
                                                    .Datatype.SingleValue = RecordItem.SimpleDatatype.SingleValue
                                                    .Datatype.ValueRange = RecordItem.SimpleDatatype.ValueRange
                                                    .Name = RecordItem.Name
                                                    .subindex = RecordItem.subindex
                                                    If Not IsNothing(Var.RecordItemInfo) Then
                                                        For Each rii As clsIODD.s_RecordItemInfo In Var.RecordItemInfo
                                                            If rii.subindex = Subindex Then
                                                                .defaultValue = rii.defaultValue
                                                                Return VariableU
                                                            End If
                                                        Next
                                                    End If
                                                    Return VariableU
                                                Else
                                                    ' This path does not return, so the search goes on
                                                    ' and the result is whatever is left when the loops
                                                    ' end.
                                                    For Each d2 As clsIODD.s_Datatype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                                        If d2.id = RecordItem.DatatypeRef.datatypeId Then
                                                            .subindex = Subindex
                                                            .Datatype.xsitype = d2.xsitype
                                                            .Datatype.SimpleDatatype = d2.SimpleDatatype
                                                            .Datatype.SingleValue = d2.SingleValue
                                                            .Datatype.ValueRange = d2.ValueRange
                                                            .Datatype.bitLength = d2.bitLength
                                                            .Datatype.count = d2.count
                                                            .Datatype.encoding = d2.encoding
                                                            .Datatype.fixedLength = d2.fixedLength
                                                            .Datatype.RecordItem = d2.RecordItem
                                                            .Datatype.subindexAccessSupported = d2.subindexAccessSupported
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Next
                                    End If
                                End With
                            ElseIf d.xsitype = "ArrayT" Then
                                With VariableU
                                    .id = Var.id
                                    .accessRights = Var.accessRights
                                    .Datatype = d
                                    .Name = Var.Name
                                    ' Same bound as for inline arrays: a subindex above the
                                    ' referenced type's count becomes 0.
                                    If Subindex > d.count Then
                                        .subindex = 0
                                    Else
                                        .subindex = Subindex
                                    End If
                                    Return VariableU
                                End With
                            End If
                        End If
                    Next
                Else
                    ' A variable with neither an inline type nor a reference has no subindexes,
                    ' and 0 marks that.
                    VariableU.subindex = 0
                End If
            End If
        Next
        Return VariableU
    End Function

    ''' <summary>
    ''' Resolves a device reference to a standard variable against the standard definition in
    ''' D.IODStdDef. The standard variable supplies type, access rights and metadata, while the
    ''' reference supplies the default value and may narrow the allowed values and the fixed length.
    ''' </summary>
    Private Function GetVariableUFromStdVariableRef(ByRef D As clsTestCases.s_GD, ByVal el As clsIODD.s_StdVariableRef) As clsIODD.s_VariableU

        Dim VariableU As New clsIODD.s_VariableU

        For Each Var As clsIODD.s_Variable In D.IODStdDef.VariableCollection.Variable
            If el.id = Var.id Then
                With VariableU
                    .id = Var.id
                    .accessRights = Var.accessRights
                    .defaultValue = el.defaultValue
                    ' A standard variable typed by reference gets the referenced type's kind, bit
                    ' length, encoding and allowed values copied into Var, so the code below can
                    ' read Var.Datatype in both cases. Only the first datatype with that id is
                    ' used.
                    If Var.DatatypeRef.datatypeId <> "" Then
                        For Each dt As clsIODD.s_Datatype In D.IODStdDef.DatatypeCollection
                            If dt.id = Var.DatatypeRef.datatypeId Then
                                Var.Datatype.xsitype = dt.xsitype
                                Var.Datatype.bitLength = dt.bitLength
                                Var.Datatype.encoding = dt.encoding
                                Var.Datatype.SingleValue = dt.SingleValue
                                Var.Datatype.ValueRange = dt.ValueRange
                                Exit For
                            End If
                        Next
                    End If
                    ' If any of the four restriction lists is present, the device narrows the
                    ' standard type, and the allowed values are rebuilt from the reference instead
                    ' of taken over from the standard.
                    If Not IsNothing(el.SingleValue) Or Not IsNothing(el.ValueRange) Or Not IsNothing(el.StdSingleValueRef) Or Not IsNothing(el.StdValueRangeRef) Then
                        .Datatype = Var.Datatype
                        ' CInt raises an exception on non-numeric text, so fixedLengthRestriction
                        ' must be empty or an integer. The length only shrinks: a restriction of
                        ' 32 on a fixed length of 16 leaves 16.
                        If el.fixedLengthRestriction = "" Then
                            el.fixedLengthRestriction = "0"
                        Else
                            If CInt(el.fixedLengthRestriction) < .Datatype.fixedLength Then
                                .Datatype.fixedLength = CInt(el.fixedLengthRestriction)
                            End If
                        End If

                        ' Starts from an empty list. Each append grows the array by one with ReDim
                        ' Preserve and writes the new last slot, so the first append goes from
                        ' length 0 to 1 and writes index 0.
                        .Datatype.SingleValue = New clsIODD.s_SingleValue() {}
                        ' StdSingleValueRef
                        If Not IsNothing(el.StdSingleValueRef) Then
                            ' A referenced value is kept only if the standard type defines it, and
                            ' references with no match are dropped. The result follows the order
                            ' of the references: standard values 0, 1, 2 with references 2 and 0
                            ' give the list 2, 0.
                            For Each r As clsIODD.s_StdSingleValueRef In el.StdSingleValueRef
                                If Not IsNothing(Var.Datatype.xsitype) Then
                                    Dim found As Boolean = False
                                    Dim refsv As New clsIODD.s_SingleValue
                                    If Not IsNothing(Var.Datatype.SingleValue) Then
                                        For Each sv As clsIODD.s_SingleValue In Var.Datatype.SingleValue
                                            refsv = sv
                                            If sv.value = r.value Then
                                                found = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    ' refsv is overwritten on every pass, so it is used only when
                                    ' found is set.
                                    If found Then
                                        ReDim Preserve .Datatype.SingleValue(.Datatype.SingleValue.Length)
                                        .Datatype.SingleValue(.Datatype.SingleValue.Length - 1) = refsv
                                    End If


                                Else
                                    'stdVariableRef geht auf einen StdDatatype !
                                    For Each StdDT As clsIODD.s_Datatype In D.IODStdDef.DatatypeCollection
                                        ' With no inline type on Var, the referenced value is
                                        ' looked up directly in the standard datatype named by the
                                        ' variable's DatatypeRef.
                                        If StdDT.id = Var.DatatypeRef.datatypeId Then
                                            Dim found As Boolean = False
                                            Dim refsv As New clsIODD.s_SingleValue
                                            If Not IsNothing(StdDT.SingleValue) Then
                                                For Each sv As clsIODD.s_SingleValue In StdDT.SingleValue
                                                    refsv = sv
                                                    If sv.value = r.value Then
                                                        found = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            If found Then
                                                ReDim Preserve .Datatype.SingleValue(.Datatype.SingleValue.Length)
                                                .Datatype.SingleValue(.Datatype.SingleValue.Length - 1) = refsv
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next
                        End If
                        ' SingleValue aus el kommt immer
                        If Not IsNothing(el.SingleValue) Then
                            ' The device's own single values are appended after the referenced
                            ' ones, without a check against the standard type.
                            For Each sv As clsIODD.s_SingleValue In el.SingleValue
                                ReDim Preserve .Datatype.SingleValue(.Datatype.SingleValue.Length)
                                .Datatype.SingleValue(.Datatype.SingleValue.Length - 1) = sv
                            Next
                        End If

                        .Datatype.ValueRange = New clsIODD.s_ValueRange() {}
                        ' StdValueRangeRef

                        If Not IsNothing(el.StdValueRangeRef) Then
                            ' A referenced range is kept only if a standard range has the same
                            ' lower and the same upper value; a partial overlap does not count.
                            For Each r As clsIODD.s_StdValueRangeRef In el.StdValueRangeRef
                                Dim found As Boolean = False
                                Dim refvr As New clsIODD.s_ValueRange

                                If Not IsNothing(Var.Datatype.ValueRange) Then
                                    For Each vr As clsIODD.s_ValueRange In Var.Datatype.ValueRange
                                        refvr = vr
                                        If vr.lowerValue = r.lowerValue And vr.upperValue = r.upperValue Then
                                            found = True
                                            Exit For
                                        End If
                                    Next
                                End If
                                If found Then
                                    ReDim Preserve .Datatype.ValueRange(.Datatype.ValueRange.Length)
                                    .Datatype.ValueRange(.Datatype.ValueRange.Length - 1) = refvr
                                End If
                            Next
                        End If
                        If Not IsNothing(el.ValueRange) Then
                            ' The device's own ranges are appended after the referenced ones,
                            ' without a check against the standard type.
                            For Each vr As clsIODD.s_ValueRange In el.ValueRange
                                ReDim Preserve .Datatype.ValueRange(.Datatype.ValueRange.Length)
                                .Datatype.ValueRange(.Datatype.ValueRange.Length - 1) = vr
                            Next
                        End If

                    Else
                        Select Case Var.Datatype.xsitype
                            ' Process data unions carry only their type name here. The method
                            ' returns before Description, Name and the other metadata below are
                            ' set.
                            Case "ProcessDataInUnionT", "ProcessDataOutUnionT"
                                .Datatype.xsitype = Var.Datatype.xsitype
                                Return VariableU
                            Case Else
                                .Datatype = Var.Datatype
                                If el.fixedLengthRestriction = "" Then
                                    el.fixedLengthRestriction = "0"
                                Else
                                    ' An equal restriction also assigns here, which leaves the
                                    ' length unchanged; only a smaller value narrows it.
                                    If CInt(el.fixedLengthRestriction) <= .Datatype.fixedLength Then
                                        .Datatype.fixedLength = CInt(el.fixedLengthRestriction)
                                    End If
                                End If
                                .Description = Var.Description
                                .dynamic = Var.dynamic
                                .index = Var.index
                                .mandatory = Var.mandatory
                                .Name = Var.Name
                        End Select
                    End If
                    ' Metadata always comes from the standard variable, never from the device
                    ' reference.
                    .Description = Var.Description
                    .dynamic = Var.dynamic
                    .index = Var.index
                    .mandatory = Var.mandatory
                    .Name = Var.Name
                End With
                ' Only the first standard variable with the id is used; if none matches, the
                ' result stays empty.
                Exit For
            End If
        Next
        Return VariableU
    End Function


#End Region

End Class
