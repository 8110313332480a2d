' Builds one flattened clsIODD.s_VariableU for a variable, or for one subindex of it, from three
' kinds of source element: a standard variable reference, a direct parameter overlay, or a
' process-data input/output entry. Every method starts from a fresh result, copies identity fields
' from the element, then fills the datatype either from an inline definition or by finding the
' first entry whose id equals DatatypeRef.datatypeId in a datatype collection. Standard variables
' are resolved in D.IODStdDef; all other elements are resolved in IOD.ProfileBody.DeviceFunction.
' The methods share no state and do not call one another, so they can be called in any order. A
' failed lookup is not reported: the result keeps defaults, and in some branches subindex 0 marks
' a missing record element.
Partial Public Class clsTC

#Region "GetVariableUFromStdVariableRef"
    ''' <summary>
    ''' Finds the standard variable whose id equals el.id, then its record item at Subindex. The
    ''' datatype and default value come from that variable, and the single values and value range
    ''' come from el's record-item reference for the same subindex. If no variable matches, an empty
    ''' s_VariableU is returned. A variable without record items yields only id and access rights.
    ''' </summary>
    Private Function GetVariableUFromStdVariableRefRecordItem(ByRef D As clsTestCases.s_GD, ByVal el As clsIODD.s_StdVariableRef, _
                                                              ByVal Subindex As Integer) As clsIODD.s_VariableU
        ' Assigning to the function name sets the return value, and every field written below
        ' lands in this result. Any early Exit For therefore returns whatever has been filled so
        ' far.
        GetVariableUFromStdVariableRefRecordItem = New clsIODD.s_VariableU

        Dim stdvariable As clsIODD.s_Variable
        Dim recorditem As clsIODD.s_RecordItem
        Dim singlevalue() As clsIODD.s_SingleValue = Nothing
        Dim datatype As clsIODD.s_Datatype
        Dim recorditeminfo As clsIODD.s_RecordItemInfo
        Dim stdrecorditem As clsIODD.s_StdRecordItemRef
        ' i walks the referenced single values, j the datatype's single values, and k the
        ' reference's own single values.
        Dim i, j, k As Integer

        ' Linear scan. Only the first variable with a matching id is used, because the outer Exit
        ' For at the end stops the search.
        For Each stdvariable In D.IODStdDef.VariableCollection.Variable

            If el.id = stdvariable.id Then
                GetVariableUFromStdVariableRefRecordItem.id = stdvariable.id
                ' Variable-level access rights are only a fallback. When a record item matches,
                ' they are replaced by its accessRightRestriction even if that restriction is
                ' empty.
                GetVariableUFromStdVariableRefRecordItem.accessRights = stdvariable.accessRights

                ' With no record items the loop ends here, so Name, subindex and Datatype stay at
                ' their defaults.
                If IsNothing(stdvariable.Datatype.RecordItem) Then Exit For

                For Each recorditem In stdvariable.Datatype.RecordItem
                    If recorditem.subindex = Subindex Then
                        GetVariableUFromStdVariableRefRecordItem.accessRights = recorditem.accessRightRestriction
                        GetVariableUFromStdVariableRefRecordItem.bitOffset = recorditem.bitOffset
                        GetVariableUFromStdVariableRefRecordItem.Name = recorditem.Name
                        GetVariableUFromStdVariableRefRecordItem.subindex = recorditem.subindex

                        ' singlevalue is reset for each match and is set only in the DatatypeRef
                        ' branch. When the record item uses an inline SimpleDatatype it stays
                        ' Nothing, so StdSingleValueRef entries below find nothing to select.
                        singlevalue = Nothing
                        ' A non-empty datatypeId is looked up in the standard datatype collection.
                        ' The referenced SingleValue list is held in singlevalue rather than
                        ' copied into the result, so the result starts with no single values and
                        ' gets only the ones the reference selects. If the id is not found, the
                        ' Datatype fields stay empty.
                        If recorditem.DatatypeRef.datatypeId <> "" Then
                            For Each datatype In D.IODStdDef.DatatypeCollection
                                If datatype.id = recorditem.DatatypeRef.datatypeId Then
                                    GetVariableUFromStdVariableRefRecordItem.Datatype.xsitype = datatype.xsitype
                                    GetVariableUFromStdVariableRefRecordItem.Datatype.bitLength = datatype.bitLength
                                    GetVariableUFromStdVariableRefRecordItem.Datatype.encoding = datatype.encoding
                                    singlevalue = datatype.SingleValue
                                    GetVariableUFromStdVariableRefRecordItem.Datatype.ValueRange = datatype.ValueRange
                                    Exit For
                                End If
                            Next
                        Else
                            ' An inline simple datatype puts its whole SingleValue list into the
                            ' result, so any single values added from the reference below are
                            ' appended after it.
                            GetVariableUFromStdVariableRefRecordItem.Datatype.xsitype = recorditem.SimpleDatatype.xsitype
                            GetVariableUFromStdVariableRefRecordItem.Datatype.bitLength = recorditem.SimpleDatatype.bitLength
                            GetVariableUFromStdVariableRefRecordItem.Datatype.encoding = recorditem.SimpleDatatype.encoding
                            GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue = recorditem.SimpleDatatype.SingleValue
                            GetVariableUFromStdVariableRefRecordItem.Datatype.ValueRange = recorditem.SimpleDatatype.ValueRange
                        End If

                        ' The default value comes from the variable's RecordItemInfo at the same
                        ' subindex. Only the first match is used.
                        If Not IsNothing(stdvariable.RecordItemInfo) Then
                            For Each recorditeminfo In stdvariable.RecordItemInfo
                                If recorditeminfo.subindex = Subindex Then
                                    GetVariableUFromStdVariableRefRecordItem.defaultValue = recorditeminfo.defaultValue
                                    Exit For
                                End If
                            Next
                        End If

                        ' The reference's StdRecordItemRef for this subindex decides which single
                        ' values and which value range end up in the result.
                        If Not IsNothing(el.StdRecordItemRef) Then
                            For Each stdrecorditem In el.StdRecordItemRef
                                If stdrecorditem.subindex = Subindex Then
                                    If Not IsNothing(stdrecorditem.StdSingleValueRef) Then
                                        ' For each referenced value, the first datatype single
                                        ' value with an equal value is appended. Example: the
                                        ' datatype has values 0, 1, 2 and the references are 2, 0,
                                        ' 7. The result gets the entries for 2 and then 0,
                                        ' following reference order, and 7 is skipped. A value
                                        ' referenced twice is appended twice.
                                        For i = 0 To stdrecorditem.StdSingleValueRef.Length - 1
                                            If Not IsNothing(singlevalue) Then
                                                For j = 0 To singlevalue.Length - 1
                                                    If singlevalue(j).value = stdrecorditem.StdSingleValueRef(i).value Then
                                                        ' The array must exist before its Length is read.
                                                        ' Reading Length on Nothing would throw.
                                                        If IsNothing(GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue) Then _
                                                            GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue = New clsIODD.s_SingleValue() {}

                                                        ' ReDim Preserve with the old Length as the new
                                                        ' upper bound grows the array by one. For example, a
                                                        ' length-2 array becomes length 3 and the new entry
                                                        ' goes to index 2. An empty array becomes length 1.
                                                        ReDim Preserve GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue(GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue.Length)
                                                        GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue(GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue.Length - 1) = _
                                                            singlevalue(j)
                                                        Exit For
                                                    End If
                                                Next
                                            End If

                                        Next
                                    End If


                                    ' The reference's own SingleValue entries are appended after
                                    ' any entries selected above, using the same grow-by-one
                                    ' pattern.
                                    If Not IsNothing(stdrecorditem.SingleValue) Then
                                        For k = 0 To stdrecorditem.SingleValue.Length - 1
                                            If IsNothing(GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue) Then _
                                                GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue = New clsIODD.s_SingleValue() {}

                                            ReDim Preserve GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue(GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue.Length)
                                            GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue(GetVariableUFromStdVariableRefRecordItem.Datatype.SingleValue.Length - 1) = _
                                                stdrecorditem.SingleValue(k)
                                        Next
                                    End If
                                    ' The value range always comes from the reference once a
                                    ' subindex matches, replacing the datatype's range even when
                                    ' the reference sets none.
                                    GetVariableUFromStdVariableRefRecordItem.Datatype.ValueRange = stdrecorditem.ValueRange
                                    Exit For
                                End If
                            Next
                        End If

                        ' Only the first record item with the requested subindex is used.
                        Exit For
                    End If
                Next

                Exit For
            End If
        Next
    End Function
#End Region

#Region "GetVariableUFromDirectParameterOverlay"
    ''' <summary>
    ''' Describes a whole direct parameter overlay. The inline datatype is copied first. If
    ''' DatatypeRef resolves in the device-function collection, the listed fields are then
    ''' overwritten one by one. Fields not in that list, such as Datatype.id and Datatype.Name, keep
    ''' the inline values.
    ''' </summary>
    Private Function GetVariableUFromDirectParameterOverlay(ByRef IOD As clsIODD, ByVal el As clsIODD.s_DirectParameterOverlay) As clsIODD.s_VariableU
        GetVariableUFromDirectParameterOverlay = New clsIODD.s_VariableU
        ' Overlay results always carry index 1. The record-item variant below does the same.
        GetVariableUFromDirectParameterOverlay.index = 1
        GetVariableUFromDirectParameterOverlay.id = el.id
        GetVariableUFromDirectParameterOverlay.Name = el.Name
        GetVariableUFromDirectParameterOverlay.accessRights = el.accessRights
        GetVariableUFromDirectParameterOverlay.Datatype = el.Datatype
        GetVariableUFromDirectParameterOverlay.defaultValue = el.defaultValue

        ' An empty datatypeId, a missing collection or an unmatched id all leave the inline
        ' datatype as copied above.
        If el.DatatypeRef.datatypeId <> "" Then
            If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                For Each d As clsIODD.s_Datatype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                    If d.id = el.DatatypeRef.datatypeId Then
                        ' When the reference resolves, the result's Name becomes the datatype's
                        ' name and replaces the overlay's own name.
                        GetVariableUFromDirectParameterOverlay.Name = d.Name
                        GetVariableUFromDirectParameterOverlay.Datatype.xsitype = d.xsitype
                        GetVariableUFromDirectParameterOverlay.Datatype.SimpleDatatype = d.SimpleDatatype
                        GetVariableUFromDirectParameterOverlay.Datatype.SingleValue = d.SingleValue
                        GetVariableUFromDirectParameterOverlay.Datatype.ValueRange = d.ValueRange
                        GetVariableUFromDirectParameterOverlay.Datatype.bitLength = d.bitLength
                        GetVariableUFromDirectParameterOverlay.Datatype.count = d.count
                        GetVariableUFromDirectParameterOverlay.Datatype.encoding = d.encoding
                        GetVariableUFromDirectParameterOverlay.Datatype.fixedLength = d.fixedLength
                        GetVariableUFromDirectParameterOverlay.Datatype.RecordItem = d.RecordItem
                        GetVariableUFromDirectParameterOverlay.Datatype.subindexAccessSupported = d.subindexAccessSupported
                        Exit For
                    End If
                Next
            End If
        End If

        ' All RecordItemInfo entries are passed through unchanged rather than filtered by
        ' subindex.
        GetVariableUFromDirectParameterOverlay.RecordItemInfo = el.RecordItemInfo
    End Function
#End Region

#Region "GetVariableUFromDirectParameterOverlayRecordItem"
    ''' <summary>
    ''' Describes one record item of a direct parameter overlay. It carries the overlay's id, index
    ''' 1, name and access rights, overridden by the item's values when one matches Subindex. The
    ''' default value comes from RecordItemInfo at that subindex.
    ''' </summary>
    Private Function GetVariableUFromDirectParameterOverlayRecordItem(ByRef IOD As clsIODD, ByVal el As clsIODD.s_DirectParameterOverlay, _
                                                                      ByVal Subindex As Integer) As clsIODD.s_VariableU
        GetVariableUFromDirectParameterOverlayRecordItem = New clsIODD.s_VariableU
        GetVariableUFromDirectParameterOverlayRecordItem.id = el.id
        GetVariableUFromDirectParameterOverlayRecordItem.index = 1
        GetVariableUFromDirectParameterOverlayRecordItem.Name = el.Name
        GetVariableUFromDirectParameterOverlayRecordItem.accessRights = el.accessRights

        ' A referenced datatype's record items are stored into el.Datatype.RecordItem, so the loop
        ' below reads one list whether the record was inline or referenced. If the reference does
        ' not resolve, any inline record items remain in use.
        If el.DatatypeRef.datatypeId <> "" Then
            If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                Dim d As clsIODD.s_Datatype
                For Each d In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                    If d.id = el.DatatypeRef.datatypeId Then
                        el.Datatype.RecordItem = d.RecordItem
                        Exit For
                    End If
                Next
            End If
        End If

        ' Without record items only id, index, Name, access rights and a possible default value
        ' are set, and subindex stays 0.
        If Not IsNothing(el.Datatype.RecordItem) Then
            Dim recorditem As clsIODD.s_RecordItem
            For Each recorditem In el.Datatype.RecordItem
                If Subindex = recorditem.subindex Then
                    GetVariableUFromDirectParameterOverlayRecordItem.subindex = recorditem.subindex
                    ' The restriction overrides the overlay's access rights only when it is
                    ' non-empty.
                    If recorditem.accessRightRestriction <> "" Then _
                        GetVariableUFromDirectParameterOverlayRecordItem.accessRights = recorditem.accessRightRestriction
                    GetVariableUFromDirectParameterOverlayRecordItem.bitOffset = recorditem.bitOffset
                    GetVariableUFromDirectParameterOverlayRecordItem.Name = recorditem.Name
                    If recorditem.DatatypeRef.datatypeId <> "" Then
                        ' This Exit For leaves the record-item loop, because the datatype loop has
                        ' not started yet. With no collection, the result keeps the item's name,
                        ' offset and subindex but has an empty Datatype.
                        If IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then Exit For
                        Dim d As clsIODD.s_Datatype
                        ' Only the first datatype with a matching id is used. If none matches, the
                        ' Datatype fields stay empty.
                        For Each d In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                            If d.id = recorditem.DatatypeRef.datatypeId Then
                                GetVariableUFromDirectParameterOverlayRecordItem.Datatype.bitLength = d.bitLength
                                GetVariableUFromDirectParameterOverlayRecordItem.Datatype.xsitype = d.xsitype
                                GetVariableUFromDirectParameterOverlayRecordItem.Datatype.SingleValue = d.SingleValue
                                GetVariableUFromDirectParameterOverlayRecordItem.Datatype.ValueRange = d.ValueRange
                                GetVariableUFromDirectParameterOverlayRecordItem.Datatype.encoding = d.encoding
                                GetVariableUFromDirectParameterOverlayRecordItem.Datatype.fixedLength = d.fixedLength
                                ' Datatype.id and Datatype.Name come from the referenced datatype.
                                ' In the inline branch they come from the item's SimpleDatatype.
                                GetVariableUFromDirectParameterOverlayRecordItem.Datatype.id = d.id
                                GetVariableUFromDirectParameterOverlayRecordItem.Datatype.Name = d.Name
                                Exit For
                            End If
                        Next
                    Else
                        GetVariableUFromDirectParameterOverlayRecordItem.Datatype.bitLength = recorditem.SimpleDatatype.bitLength
                        GetVariableUFromDirectParameterOverlayRecordItem.Datatype.xsitype = recorditem.SimpleDatatype.xsitype
                        GetVariableUFromDirectParameterOverlayRecordItem.Datatype.SingleValue = recorditem.SimpleDatatype.SingleValue
                        GetVariableUFromDirectParameterOverlayRecordItem.Datatype.ValueRange = recorditem.SimpleDatatype.ValueRange
                        GetVariableUFromDirectParameterOverlayRecordItem.Datatype.encoding = recorditem.SimpleDatatype.encoding
                        GetVariableUFromDirectParameterOverlayRecordItem.Datatype.fixedLength = recorditem.SimpleDatatype.fixedLength
                        GetVariableUFromDirectParameterOverlayRecordItem.Datatype.id = recorditem.SimpleDatatype.id
                        GetVariableUFromDirectParameterOverlayRecordItem.Datatype.Name = recorditem.SimpleDatatype.Name
                    End If
                    ' Only the first record item with the requested subindex is used.
                    Exit For
                End If
            Next
        End If

        ' There is no Exit For here. If several RecordItemInfo entries share the subindex, the
        ' last one's default value is kept.
        If Not IsNothing(el.RecordItemInfo) Then
            Dim recorditeminfo As clsIODD.s_RecordItemInfo
            For Each recorditeminfo In el.RecordItemInfo
                If Subindex = recorditeminfo.subindex Then
                    GetVariableUFromDirectParameterOverlayRecordItem.defaultValue = recorditeminfo.defaultValue
                End If
            Next
        End If
    End Function
#End Region

#Region "GetVariableUFromPD"
    ''' <summary>
    ''' Describes a whole process-data element. A non-empty inline xsitype means the inline datatype
    ''' is copied as a unit and Name stays empty. Otherwise the referenced datatype fills the
    ''' Datatype fields and supplies Name. accessRights, subindex and defaultValue are never set
    ''' here.
    ''' </summary>
    Private Function GetVariableUFromPD(ByRef IOD As clsIODD, ByVal el As clsIODD.s_ProcessDataIO) As clsIODD.s_VariableU
        GetVariableUFromPD = New clsIODD.s_VariableU
        GetVariableUFromPD.id = el.id

        If el.Datatype.xsitype <> "" Then
            GetVariableUFromPD.Datatype = el.Datatype
        Else
            ' If there is neither an inline type nor a resolvable reference, the result holds only
            ' the id.
            If el.DatatypeRef.datatypeId <> "" Then
                If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                    For Each d As clsIODD.s_Datatype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                        If d.id = el.DatatypeRef.datatypeId Then
                            GetVariableUFromPD.Name = d.Name
                            GetVariableUFromPD.Datatype.xsitype = d.xsitype
                            GetVariableUFromPD.Datatype.SimpleDatatype = d.SimpleDatatype
                            GetVariableUFromPD.Datatype.SingleValue = d.SingleValue
                            GetVariableUFromPD.Datatype.ValueRange = d.ValueRange
                            GetVariableUFromPD.Datatype.bitLength = d.bitLength
                            GetVariableUFromPD.Datatype.count = d.count
                            GetVariableUFromPD.Datatype.encoding = d.encoding
                            GetVariableUFromPD.Datatype.fixedLength = d.fixedLength
                            GetVariableUFromPD.Datatype.RecordItem = d.RecordItem
                            GetVariableUFromPD.Datatype.subindexAccessSupported = d.subindexAccessSupported
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

    End Function
#End Region

#Region "GetVariableUFromPDRecordItem"
    ''' <summary>
    ''' Describes one subindex of a process-data element. Four layouts are handled: an inline
    ''' RecordT, an inline ArrayT, and a RecordT or ArrayT reached through DatatypeRef. In every
    ''' other case the result has subindex 0 and, apart from the inline RecordT case, no id.
    ''' </summary>
    Private Function GetVariableUFromPDRecordItem(ByRef IOD As clsIODD, ByVal el As clsIODD.s_ProcessDataIO, ByVal Subindex As Byte) As clsIODD.s_VariableU
        GetVariableUFromPDRecordItem = New clsIODD.s_VariableU
        Dim recorditem As clsIODD.s_RecordItem
        Dim d As clsIODD.s_Datatype

        ' Inline record. The result gets el.id even when no record item matches Subindex, and in
        ' that case subindex stays 0.
        If el.Datatype.xsitype = "RecordT" Then
            GetVariableUFromPDRecordItem.id = el.id
            If Not IsNothing(el.Datatype.RecordItem) Then
                For Each recorditem In el.Datatype.RecordItem
                    If recorditem.subindex = Subindex Then
                        ' A record item with an inline simple type is complete as soon as it
                        ' matches, so the method returns immediately.
                        If recorditem.DatatypeRef.datatypeId = "" Then
                            GetVariableUFromPDRecordItem.subindex = Subindex

                            ' accessRights is never seeded from el, so an empty restriction leaves
                            ' it empty.
                            If recorditem.accessRightRestriction <> "" Then _
                                GetVariableUFromPDRecordItem.accessRights = recorditem.accessRightRestriction
                            GetVariableUFromPDRecordItem.bitOffset = recorditem.bitOffset
                            GetVariableUFromPDRecordItem.Datatype.xsitype = recorditem.SimpleDatatype.xsitype
                            GetVariableUFromPDRecordItem.Datatype.bitLength = recorditem.SimpleDatatype.bitLength
                            GetVariableUFromPDRecordItem.Datatype.fixedLength = recorditem.SimpleDatatype.fixedLength
                            GetVariableUFromPDRecordItem.Datatype.id = recorditem.SimpleDatatype.id
                            GetVariableUFromPDRecordItem.Datatype.SingleValue = recorditem.SimpleDatatype.SingleValue
                            GetVariableUFromPDRecordItem.Datatype.ValueRange = recorditem.SimpleDatatype.ValueRange
                            GetVariableUFromPDRecordItem.Name = recorditem.Name
                            GetVariableUFromPDRecordItem.subindex = recorditem.subindex
                            Exit Function
                        Else
                            ' A record item with a referenced type takes Name and Datatype from
                            ' the referenced datatype, while bitOffset and accessRights are not
                            ' set. There is no Exit Function, so the record-item scan continues
                            ' and a later item with the same subindex would overwrite these
                            ' fields.
                            If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                For Each d In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                    If d.id = recorditem.DatatypeRef.datatypeId Then
                                        GetVariableUFromPDRecordItem.subindex = Subindex
                                        GetVariableUFromPDRecordItem.Name = d.Name
                                        GetVariableUFromPDRecordItem.Datatype.xsitype = d.xsitype
                                        GetVariableUFromPDRecordItem.Datatype.SimpleDatatype = d.SimpleDatatype
                                        GetVariableUFromPDRecordItem.Datatype.SingleValue = d.SingleValue
                                        GetVariableUFromPDRecordItem.Datatype.ValueRange = d.ValueRange
                                        GetVariableUFromPDRecordItem.Datatype.bitLength = d.bitLength
                                        GetVariableUFromPDRecordItem.Datatype.count = d.count
                                        GetVariableUFromPDRecordItem.Datatype.encoding = d.encoding
                                        GetVariableUFromPDRecordItem.Datatype.fixedLength = d.fixedLength
                                        GetVariableUFromPDRecordItem.Datatype.RecordItem = d.RecordItem
                                        GetVariableUFromPDRecordItem.Datatype.subindexAccessSupported = d.subindexAccessSupported
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If
        Else
            ' Inline array. The whole array datatype is copied, and subindex is kept only if it is
            ' within the count. Example: with count 4, Subindex 4 stays 4 and Subindex 5 becomes
            ' 0.
            If el.Datatype.xsitype = "ArrayT" Then
                GetVariableUFromPDRecordItem.id = el.id
                GetVariableUFromPDRecordItem.Datatype = el.Datatype
                If Subindex > el.Datatype.count Then
                    GetVariableUFromPDRecordItem.subindex = 0
                Else
                    GetVariableUFromPDRecordItem.subindex = Subindex
                End If
                Exit Function
            Else
                Dim recitem As clsIODD.s_RecordItem
                Dim dtype As clsIODD.s_Datatype
                ' Reached for any inline xsitype other than RecordT or ArrayT, including empty.
                ' Only a resolvable DatatypeRef can still produce a result.
                If el.DatatypeRef.datatypeId <> "" AndAlso Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                    For Each dtype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                        If dtype.id = el.DatatypeRef.datatypeId Then
                            ' Referenced record, handled like the inline case. One difference:
                            ' accessRights is assigned the restriction even when it is empty.
                            If dtype.xsitype = "RecordT" Then
                                GetVariableUFromPDRecordItem.id = el.id
                                If Not IsNothing(dtype.RecordItem) Then
                                    For Each recitem In dtype.RecordItem
                                        If recitem.subindex = Subindex Then

                                            If recitem.DatatypeRef.datatypeId = "" Then
                                                GetVariableUFromPDRecordItem.subindex = Subindex
                                                GetVariableUFromPDRecordItem.accessRights = recitem.accessRightRestriction
                                                GetVariableUFromPDRecordItem.bitOffset = recitem.bitOffset
                                                GetVariableUFromPDRecordItem.Datatype.xsitype = recitem.SimpleDatatype.xsitype
                                                GetVariableUFromPDRecordItem.Datatype.bitLength = recitem.SimpleDatatype.bitLength
                                                GetVariableUFromPDRecordItem.Datatype.fixedLength = recitem.SimpleDatatype.fixedLength
                                                GetVariableUFromPDRecordItem.Datatype.id = recitem.SimpleDatatype.id
                                                GetVariableUFromPDRecordItem.Datatype.SingleValue = recitem.SimpleDatatype.SingleValue
                                                GetVariableUFromPDRecordItem.Datatype.ValueRange = recitem.SimpleDatatype.ValueRange
                                                GetVariableUFromPDRecordItem.Name = recitem.Name
                                                GetVariableUFromPDRecordItem.subindex = recitem.subindex
                                                Exit Function
                                            Else
                                                ' The record item's own DatatypeRef is resolved in
                                                ' the same collection. There is no Exit For, so if
                                                ' several datatypes share the id the last one wins.
                                                ' bitOffset, Name and accessRights are not set in
                                                ' this path.
                                                Dim d1 As clsIODD.s_Datatype
                                                For Each d1 In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                                    If d1.id = recitem.DatatypeRef.datatypeId Then
                                                        GetVariableUFromPDRecordItem.subindex = Subindex
                                                        GetVariableUFromPDRecordItem.Datatype.xsitype = d1.xsitype
                                                        GetVariableUFromPDRecordItem.Datatype.SimpleDatatype = d1.SimpleDatatype
                                                        GetVariableUFromPDRecordItem.Datatype.SingleValue = d1.SingleValue
                                                        GetVariableUFromPDRecordItem.Datatype.ValueRange = d1.ValueRange
                                                        GetVariableUFromPDRecordItem.Datatype.bitLength = d1.bitLength
                                                        GetVariableUFromPDRecordItem.Datatype.count = d1.count
                                                        GetVariableUFromPDRecordItem.Datatype.encoding = d1.encoding
                                                        GetVariableUFromPDRecordItem.Datatype.fixedLength = d1.fixedLength
                                                        GetVariableUFromPDRecordItem.Datatype.RecordItem = d1.RecordItem
                                                        GetVariableUFromPDRecordItem.Datatype.subindexAccessSupported = d1.subindexAccessSupported
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            Else
                                ' Referenced array, with the same bound rule as the inline array:
                                ' a Subindex above dtype.count becomes 0. A referenced datatype of
                                ' any other xsitype leaves the result at its defaults, with no id.
                                If dtype.xsitype = "ArrayT" Then
                                    GetVariableUFromPDRecordItem.id = el.id
                                    GetVariableUFromPDRecordItem.Datatype = dtype

                                    If Subindex > dtype.count Then
                                        GetVariableUFromPDRecordItem.subindex = 0
                                    Else
                                        GetVariableUFromPDRecordItem.subindex = Subindex
                                    End If
                                    Exit Function
                                End If
                            End If
                        End If
                    Next
                Else
                    ' With neither a RecordT/ArrayT inline type nor a DatatypeRef with a datatype
                    ' collection to resolve it in, the element is reported as missing.
                    GetVariableUFromPDRecordItem.subindex = 0
                End If
            End If
        End If
    End Function
#End Region

#Region "GetVariableUFromPDArrayElement"
    ''' <summary>
    ''' Describes one element of a process-data array. With an inline datatype, the element fields
    ''' come from its SimpleDatatype, while Name and count come from the array itself. With a
    ''' reference, the referenced datatype's own fields are copied instead, including RecordItem,
    ''' without descending to a SimpleDatatype.
    ''' </summary>
    Private Function GetVariableUFromPDArrayElement(ByRef IOD As clsIODD, ByVal el As clsIODD.s_ProcessDataIO) As clsIODD.s_VariableU
        GetVariableUFromPDArrayElement = New clsIODD.s_VariableU
        GetVariableUFromPDArrayElement.id = el.id

        If el.Datatype.xsitype <> "" Then
            GetVariableUFromPDArrayElement.Name = el.Datatype.Name
            GetVariableUFromPDArrayElement.Datatype.xsitype = el.Datatype.SimpleDatatype.xsitype
            GetVariableUFromPDArrayElement.Datatype.SimpleDatatype = el.Datatype.SimpleDatatype
            GetVariableUFromPDArrayElement.Datatype.SingleValue = el.Datatype.SimpleDatatype.SingleValue
            GetVariableUFromPDArrayElement.Datatype.ValueRange = el.Datatype.SimpleDatatype.ValueRange
            GetVariableUFromPDArrayElement.Datatype.bitLength = el.Datatype.SimpleDatatype.bitLength
            ' count is the only array-level datatype field kept in the inline branch. All other
            ' datatype values describe a single element.
            GetVariableUFromPDArrayElement.Datatype.count = el.Datatype.count
            GetVariableUFromPDArrayElement.Datatype.encoding = el.Datatype.SimpleDatatype.encoding
            GetVariableUFromPDArrayElement.Datatype.fixedLength = el.Datatype.SimpleDatatype.fixedLength
        Else
            ' An empty datatypeId, a missing collection or an unmatched id leaves only the id set.
            If el.DatatypeRef.datatypeId <> "" Then
                If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                    For Each d As clsIODD.s_Datatype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                        If d.id = el.DatatypeRef.datatypeId Then
                            GetVariableUFromPDArrayElement.Name = d.Name
                            GetVariableUFromPDArrayElement.Datatype.xsitype = d.xsitype
                            GetVariableUFromPDArrayElement.Datatype.SimpleDatatype = d.SimpleDatatype
                            GetVariableUFromPDArrayElement.Datatype.SingleValue = d.SingleValue
                            GetVariableUFromPDArrayElement.Datatype.ValueRange = d.ValueRange
                            GetVariableUFromPDArrayElement.Datatype.bitLength = d.bitLength
                            GetVariableUFromPDArrayElement.Datatype.count = d.count
                            GetVariableUFromPDArrayElement.Datatype.encoding = d.encoding
                            GetVariableUFromPDArrayElement.Datatype.fixedLength = d.fixedLength
                            GetVariableUFromPDArrayElement.Datatype.RecordItem = d.RecordItem
                            GetVariableUFromPDArrayElement.Datatype.subindexAccessSupported = d.subindexAccessSupported
                            Exit For
                        End If
                    Next
                End If
            End If

        End If

    End Function
#End Region

End Class
