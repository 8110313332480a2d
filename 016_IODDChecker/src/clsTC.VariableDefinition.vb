' Runs the "Variable Definition" test case over a parsed IO device description, adding to an error
' or warning count and appending a located message for each rule breach it finds. It walks four
' areas in turn: the shared DatatypeCollection, the device's own variables, the
' DirectParameterOverlay, and the references to standard variables, whose definitions come from
' D.IODStdDef. Structural checks go to CheckRecordT, CheckArrayT, CheckVariableDef, CheckDefault
' and CheckStdVariableRef, each given the same result object and an XPath to the element. The
' GetVariableU... functions first turn a variable, overlay, process data or reference into the
' form CheckDefault takes. Counts and messages build up across all four areas, and only then is
' the header line prefixed.
Partial Public Class clsTC
    ''' <summary>
    ''' D carries the parsed description (IOD), the standard definitions (IODStdDef) and the raw XML
    ''' text (XMLstr) used to locate findings. The returned sResult holds the error and warning
    ''' counts and their message texts, with "ok" in the error text when both counts are zero.
    ''' </summary>
    Public Function VariableDefinition(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim myRes As New clsTestCases.sResult
        ' Header placed in front of whichever message text is finalized at the end.
        Dim myMsg As String = "test case : ""Variable Definition"" : "
        Dim myDatatype As clsIODD.s_Datatype
        Dim myVariable As clsIODD.s_Variable
        Dim myVariableU As clsIODD.s_VariableU

        ' Set when a device variable, or a referenced standard variable, has an index above 1; it
        ' drives the ISDU warning for the overlay.
        Dim myVarFound As Boolean
        Dim myVariableFromCollection As clsIODD.s_Variable
        Dim myVariableFromCollectionStd As clsIODD.s_Variable
        Dim mystdVariableRef As clsIODD.s_StdVariableRef
        Dim myVariableU_DirectParameterOverlay As clsIODD.s_VariableU
        Dim mydatatypefromcollection As clsIODD.s_Datatype
        Dim myVariableU_DatatypeRef As clsIODD.s_VariableU
        Dim myRecordItem As clsIODD.s_RecordItem
        Dim myStdVariableRefUnion As clsIODD.s_StdVariableRef
        Dim myVariableUnion As clsIODD.s_Variable
        Dim myProcessData As clsIODD.s_ProcessData
        Dim myVariableU_ProcessData As clsIODD.s_VariableU
        ' Lengths compared with fixedLengthRestriction, one per branch: input union, output union
        ' and other standard variables.
        Dim myLength As Integer
        Dim myProcessDataU As clsIODD.s_ProcessData
        Dim myVariableU_Union As clsIODD.s_VariableU
        Dim myLengthU As Integer
        Dim myVariableU_StdVar As clsIODD.s_VariableU
        Dim myStdVar_Length As Integer

        'Datatype
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
            'Datatypecollection
            For Each myDatatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                'record datatypes: overlapping bitOffset
                CheckRecordT(D, myDatatype, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & myDatatype.id & """]", myDatatype.id, myRes)
                ' The path ends in SimpleDatatype because the array check reports on the element
                ' type of an ArrayT.
                CheckArrayT(D, myDatatype, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & myDatatype.id & """]/iodd:SimpleDatatype", myDatatype.id, myRes)
                ' CheckVariableDef gets the datatype entry itself, plus its id for reporting.
                CheckVariableDef(D, myDatatype, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & myDatatype.id & """]", myDatatype.id, myRes)

                ' Val reads the leading number of fixedLength, so empty or non-numeric text counts
                ' as 0 and passes; 233 is reported, 232 is not.
                If Val(myDatatype.fixedLength) > 232 Then
                    ' Every finding in this function follows the same pattern. It bumps the count,
                    ' starts a new line indented by two spaces, and appends the location text
                    ' xlib.GLC returns for this path and attribute, followed by the message.
                    myRes.myErrors += 1
                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & myDatatype.id & """]", "", "", "fixedLength") & _
                       "error : @fixedLength shall not exceed 232"
                End If
            Next
        End If

        ' Device variables are checked one by one; when the collection is Nothing the whole block
        ' is skipped.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            'Variable definitions
            For Each myVariable In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                ' Mid takes the first four characters and UCase makes the test case-insensitive,
                ' so "std_Temp" and "STD_x" both warn, while an id shorter than four characters
                ' cannot.
                If UCase(Mid(myVariable.id, 1, 4)) = "STD_" Then
                    'warning: std_ is reserved
                    myRes.myWarnings += 1
                    myRes.myWarningsMsg &= vbCrLf & Space(2)
                    ' Warnings use the same layout as errors: count, new indented line, location,
                    ' then text.
                    myRes.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]", "", "", "") & _
                        "warning : prefix 'STD_' should not be used for device specific variables"
                End If

                'record datatypes: overlapping bitOffset
                CheckRecordT(D, myVariable.Datatype, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]/iodd:Datatype", myVariable.id, myRes)
                ' The same three structural checks as for the DatatypeCollection, applied to the
                ' datatype defined inline in the variable.
                CheckArrayT(D, myVariable.Datatype, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]/iodd:Datatype/iodd:SimpleDatatype", myVariable.id, myRes)
                CheckVariableDef(D, myVariable.Datatype, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]/iodd:Datatype", myVariable.id, myRes)

                ' The same 232 limit as above, read from the inline datatype.
                If Val(myVariable.Datatype.fixedLength) > 232 Then
                    myRes.myErrors += 1
                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]/iodd:Datatype", "", "", "fixedLength") & _
                       "error : @fixedLength shall not exceed 232"
                End If

                'reserved indexes
                If (myVariable.index < 48 Or myVariable.index = 255 Or myVariable.index > 20479) And _
                    Not (myVariable.index > 12 And myVariable.index < 16 Or myVariable.index = 25 Or myVariable.index = 26 Or myVariable.index = 27) Then
                    ' VB's And binds tighter than Or, so each "> 12 And < 16" pair forms one
                    ' range. Index 5, 255 or 30000 gives this error. Index 14 is below 48 but
                    ' exempted by the Not clause. Index 20000 is neither below 48 nor above 20479,
                    ' so it is not reported here either.
                    myRes.myErrors += 1
                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]", "", "", "") & _
                        "error : no vendor or device specific variables allowed with index < 64, index = 255 or index >  16383"
                End If
                ' The warning ranges are written as strict comparisons: 13-15, 25-27, 49-63 and
                ' 16384-20479. Index 14 gets only this warning because the error clause above
                ' exempts it; index 50 and index 20000 likewise warn without an error.
                If myVariable.index > 12 And myVariable.index < 16 Or myVariable.index = 25 Or myVariable.index = 26 Or myVariable.index = 27 Or _
                    myVariable.index > 48 And myVariable.index < 64 Or myVariable.index > 16383 And myVariable.index < 20480 Then
                    myRes.myWarnings += 1
                    myRes.myWarningsMsg &= vbCrLf & Space(2)
                    myRes.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]", "", "", "") & _
                        "warning : index 13 to 15, 25 to 27, 49 to 63 and 16384 to 20479 are reserved for profiles. Take care, that the variable@index = '" & myVariable.index & "' is defined within a profile released by the IO-Link Community."
                End If

                'Default value
                myVariableU = GetVariableUFromVariable(D.IOD, myVariable)
                ' GetVariableUFromVariable resolves the variable into the form CheckDefault takes,
                ' so its default value can be checked.
                CheckDefault(D, myVariableU, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable", myRes)

                'only standard variables of type ProcessData..UnionT are allowed
                Select Case myVariable.Datatype.xsitype
                    ' Union process data types are rejected for device-specific variables; the
                    ' StdVariableRef part below handles them for standard variables.
                    Case "ProcessDataOutUnionT", "ProcessDataInUnionT", "ProcessDataUnionT"
                        myRes.myErrors += 1
                        myRes.myErrorsMsg &= vbCrLf & Space(2)
                        myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]", "", "", "") & _
                            "error : ProcessData..UnionT ist only allowed with standard variable V_ProcessDataInput and V_ProcessDataOutput"
                End Select

                'Datatype/@id only allowed in datatypecollection
                If myVariable.Datatype.id <> "" Then
                    ' An empty id means the inline datatype carries none; any other text is an
                    ' error, since ids belong to DatatypeCollection entries.
                    myRes.myErrors += 1
                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]/iodd:Datatype", "", "", "id") & _
                        "error : Datatype @id shall be used only in DatatypeCollection"
                End If

                'variable @modifiesOtherVariables allowed only for writable variables
                If myVariable.modifiesOtherVariables And myVariable.accessRights = "ro" Then
                    ' Only "ro" is rejected here, so a variable with modifiesOtherVariables and
                    ' "wo" or "rw" passes.
                    myRes.myErrors += 1
                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                    ' For attribute findings, the attribute name and its value as text are passed
                    ' to xlib.GLC along with the element path.
                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]", "modifiesOtherVariables", myVariable.modifiesOtherVariables.ToString(), "") & _
                        "error : @modifiesOtherVariables = 'true' only allowed if variable is writable"
                End If

                'variable @dynamic allowed only for readable variables
                If myVariable.dynamic And myVariable.accessRights = "wo" Then
                    ' Only "wo" is rejected; "ro" and "rw" pass.
                    myRes.myErrors += 1
                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]", "dynamic", myVariable.dynamic.ToString(), "") & _
                        "error : @dynamic = 'true' only allowed if variable is readable"
                End If

                'variable @excludedFromDataStorage
                If myVariable.excludedFromDataStorage And Not myVariable.accessRights = "rw" Then
                    ' Any access right other than "rw" is rejected, so both "ro" and "wo" give
                    ' this error.
                    myRes.myErrors += 1
                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & myVariable.id & """]", "excludedFromDataStorage", myVariable.excludedFromDataStorage.ToString(), "") & _
                        "error : @excludedFromDataStorage = 'true' only allowed if Variable/@accessRights = 'rw'"
                End If
            Next

        End If

        'DirectParameterOverlay
        If Not (IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId) And IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype)) Then

            'shall no be used if ISDU is supported....
            myVarFound = False

            'variables
            If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
                ' Index 0 and 1 do not count; a device variable above index 1 sets the flag.
                For Each myVariableFromCollection In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                    If myVariableFromCollection.index > 1 Then
                        myVarFound = True
                    End If
                Next

                'stdvariables
                For Each mystdVariableRef In D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
                    ' Standard references are resolved by id, and an id with no standard
                    ' definition (Nothing) is skipped rather than counted. This loop sits inside
                    ' the Variable check, so it runs only when device variables exist.
                    myVariableFromCollectionStd = D.IODStdDef.GetStdVariable(mystdVariableRef.id)
                    If Not IsNothing(myVariableFromCollectionStd) Then
                        If myVariableFromCollectionStd.index > 1 Then
                            myVarFound = True
                        End If
                    End If
                Next
            End If

            ' Inside this With, members starting with a dot refer to D.IOD.
            With D.IOD
                ' Excluding the overlay from data storage is accepted only when it is read-write;
                ' for example, accessRights "ro" with excludedFromDataStorage true adds one error.
                If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.accessRights <> "rw" And .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.excludedFromDataStorage Then
                    'not allowed
                    myRes.myErrors += 1
                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                    ' The overlay element is located by its own id.
                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay[@id=""" & .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id & """]", "", "", "") & _
                         "error : @excludedFromDataStorage = 'true' only allowed if DirectParameterOverlay/@accessRights = 'rw'"
                End If

                ' Variables above index 1 found earlier give a single warning, however many of
                ' them exist.
                If myVarFound Then
                    'warnings
                    myRes.myWarnings += 1
                    myRes.myWarningsMsg &= vbCrLf & Space(2)
                    myRes.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay[@id=""" & .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id & """]", "", "", "") & _
                         "warning : If ISDU is supported, DirectParameterOverlay should not be used."
                End If

                ' An empty datatypeId means the overlay defines its datatype inline; otherwise the
                ' datatype is looked up in DatatypeCollection by that id.
                If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId = "" Then
                    'datatype is defined within device variable
                    If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype <> "RecordT" Then
                        myRes.myErrors += 1
                        myRes.myErrorsMsg &= vbCrLf & Space(2)
                        myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay[@id=""" & .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id & """]", "", "", "") & _
                            "error : With DirectParameterOverlay datatype RecordT is required"
                    Else
                        ' Checked only once the inline type is RecordT; a non-record type stops at
                        ' the error above.
                        If Not .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.subindexAccessSupported Then
                            myRes.myErrors += 1
                            myRes.myErrorsMsg &= vbCrLf & Space(2)
                            myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:Datatype", "", "", "subindexAccessSupported") & _
                                "error : With DirectParameterOverlay @subindexAccessSupported='false' shall not be used"
                        End If
                        ' Only lengths above 128 are reported here: 136 gives an error, 128
                        ' passes.
                        If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.bitLength > 128 Then
                            myRes.myErrors += 1
                            myRes.myErrorsMsg &= vbCrLf & Space(2)
                            myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:Datatype", "", "", "bitLength") & _
                                "error : With DirectParameterOverlay bitlength = 33..128 required"
                        End If

                        ' Structural checks on the inline record, reported under the overlay's id.
                        CheckVariableDef(D, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:Datatype", .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, myRes)
                        CheckArrayT(D, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:Datatype/iodd:SimpleDatatype", .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, myRes)
                        'record datatypes: overlapping bitOffset
                        CheckRecordT(D, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:Datatype", .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, myRes)

                        'Default value of overlay
                        myVariableU_DirectParameterOverlay = GetVariableUFromDirectParameterOverlay(D.IOD, D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay)
                        ' The overlay's default value is checked only on this RecordT branch.
                        CheckDefault(D, myVariableU_DirectParameterOverlay, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay", myRes)
                    End If

                    ' Runs whether or not the inline type is RecordT, so a non-record inline
                    ' datatype with an id gives two errors.
                    If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.id <> "" Then
                        myRes.myErrors += 1
                        myRes.myErrorsMsg &= vbCrLf & Space(2)
                        myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:Datatype", "", "", "id") & _
                            "error : Datatype @id shall be used only in DatatypeCollection"
                    End If
                Else
                    'datatype is defined by a referenced datatype

                    'get datatype
                    For Each mydatatypefromcollection In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                        ' The first entry whose id equals datatypeId is used; if none matches,
                        ' none of the overlay datatype checks below run.
                        If mydatatypefromcollection.id = .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId Then
                            'Datatype found
                            If mydatatypefromcollection.xsitype <> "RecordT" Then
                                myRes.myErrors += 1
                                myRes.myErrorsMsg &= vbCrLf & Space(2)
                                myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay[@id=""" & .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id & """]", "", "", "") & _
                                    "error : With DirectParameterOverlay datatype RecordT is required"
                            Else
                                ' Findings on a referenced type point at the DatatypeRef element,
                                ' since that is where the overlay names it.
                                If Not mydatatypefromcollection.subindexAccessSupported Then
                                    myRes.myErrors += 1
                                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:DatatypeRef", "", "", "subindexAccessSupported") & _
                                        "error : With DirectParameterOverlay @subindexAccessSupported='false' shall not be used"
                                End If
                                ' The same upper limit as for the inline type.
                                If mydatatypefromcollection.bitLength > 128 Then
                                    myRes.myErrors += 1
                                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:DatatypeRef", "", "", "datatypeId") & _
                                        "error : With DirectParameterOverlay bitlength = 33..128 required"
                                End If
                                'bitoffset>=32
                                For Each myRecordItem In mydatatypefromcollection.RecordItem
                                    ' Each record item below bit 32 adds its own error; for
                                    ' example, items at offsets 0, 16 and 40 give two errors. CInt
                                    ' throws if bitOffset is not numeric text.
                                    If CInt(myRecordItem.bitOffset) < 32 Then
                                        myRes.myErrors += 1
                                        myRes.myErrorsMsg &= vbCrLf & Space(2)
                                        ' The message names the referenced datatype, since the
                                        ' offending items sit in that DatatypeCollection entry
                                        ' rather than under the overlay.
                                        myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:DatatypeRef", "", "", "datatypeId") & _
                                            "error : With DirectParameterOverlay bitOffset >= 32 required, check referenced Datatype '" & mydatatypefromcollection.id & "'"

                                    End If
                                Next

                                'Default value of overlay
                                myVariableU_DatatypeRef = GetVariableUFromDirectParameterOverlay(D.IOD, D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay)
                                ' As on the inline path, the default is checked only when the
                                ' referenced type is RecordT.
                                CheckDefault(D, myVariableU_DatatypeRef, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay", myRes)
                            End If

                            ' Leaves the search after the first matching id, whatever the checks
                            ' found.
                            Exit For
                        End If
                    Next
                End If
            End With
        End If

        ' Standard variable references are checked one by one. The union process data variables
        ' get checks per process data entry, all others a direct check.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
            'StdVariables
            For Each myStdVariableRefUnion In D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
                ' Runs for every reference, even one whose id has no standard definition below.
                CheckStdVariableRef(D, myStdVariableRefUnion, myRes)

                'search corresponding variable in standard variable definition
                For Each myVariableUnion In D.IODStdDef.VariableCollection.Variable
                    ' Each standard definition with the same id is handled; an unmatched reference
                    ' gets no further checks here.
                    If myStdVariableRefUnion.id = myVariableUnion.id Then

                        'Special handling of some standard variables
                        Select Case myVariableUnion.Datatype.xsitype
                            ' The branch is chosen by the standard definition's datatype, not by
                            ' anything on the reference.
                            Case "ProcessDataInUnionT"
                                'V_ProcessDataInunion
                                If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection) Then
                                    ' Every ProcessData entry with an input part is checked, so
                                    ' one StdVariableRef can add one error per entry.
                                    For Each myProcessData In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
                                        ' Val of an empty or missing bitLength is 0, so entries
                                        ' without input data are skipped.
                                        If Val(myProcessData.ProcessDataIn.bitLength) > 0 Then
                                            myVariableU_ProcessData = GetVariableUFromPD(D.IOD, myProcessData.ProcessDataIn)
                                            ' The datatype decides which variable CheckDefault
                                            ' gets. A RecordT keeps the process data variable but
                                            ' must not carry a default value. An ArrayT is
                                            ' replaced by what GetVariableUFromPDArrayElement
                                            ' returns. Other types are rebuilt by the same call as
                                            ' above.
                                            Select Case myVariableU_ProcessData.Datatype.xsitype
                                                Case "RecordT"
                                                    If Not IsNothing(myVariableU_ProcessData.defaultValue) Then
                                                        myRes.myErrors += 1
                                                        myRes.myErrorsMsg &= vbCrLf & Space(2)
                                                        ' Findings from process data are reported at the
                                                        ' StdVariableRef element with that id.
                                                        myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & myStdVariableRefUnion.id & """]", "", "", "") & _
                                                            "error : @defaultValue not allowed with RecordT"
                                                    End If
                                                Case "ArrayT"
                                                    myVariableU_ProcessData = GetVariableUFromPDArrayElement(D.IOD, myProcessData.ProcessDataIn)
                                                Case Else
                                                    myVariableU_ProcessData = GetVariableUFromPD(D.IOD, myProcessData.ProcessDataIn)
                                            End Select
                                            ' Runs for all three cases, including a RecordT that
                                            ' already failed the default-value rule.
                                            CheckDefault(D, myVariableU_ProcessData, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef", myRes)
                                            ' An empty restriction skips the length check. The
                                            ' length is the datatype's count for ArrayT and its
                                            ' fixedLength otherwise; for example, restriction "10"
                                            ' against fixedLength 8 gives an error, and "8"
                                            ' passes.
                                            If myStdVariableRefUnion.fixedLengthRestriction <> "" Then
                                                If myVariableU_ProcessData.Datatype.xsitype = "ArrayT" Then
                                                    myLength = myVariableU_ProcessData.Datatype.count
                                                Else
                                                    myLength = myVariableU_ProcessData.Datatype.fixedLength
                                                End If
                                                ' CInt throws on restriction text that is not
                                                ' numeric.
                                                If CInt(myStdVariableRefUnion.fixedLengthRestriction) > myLength Then
                                                    myRes.myErrors += 1
                                                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                                                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & myStdVariableRefUnion.id & """]", "", "", "") & _
                                                        "error : fixedLengthRestriction shall be <= fixedLength"
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            ' Mirrors the input branch for ProcessDataOut, with its own locals;
                            ' findings still point at the StdVariableRef.
                            Case "ProcessDataOutUnionT"
                                'V_ProcessDataOutUnio
                                If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection) Then
                                    For Each myProcessDataU In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
                                        ' Output parts with zero or missing bitLength are skipped.
                                        If Val(myProcessDataU.ProcessDataOut.bitLength) > 0 Then
                                            myVariableU_Union = GetVariableUFromPD(D.IOD, myProcessDataU.ProcessDataOut)
                                            ' The same selection as for input: a RecordT with a
                                            ' default value is an error, and an ArrayT goes
                                            ' through GetVariableUFromPDArrayElement.
                                            Select Case myVariableU_Union.Datatype.xsitype
                                                Case "RecordT"
                                                    If Not IsNothing(myVariableU_Union.defaultValue) Then
                                                        myRes.myErrors += 1
                                                        myRes.myErrorsMsg &= vbCrLf & Space(2)
                                                        myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & myStdVariableRefUnion.id & """]", "", "", "") & _
                                                            "error : @defaultValue not allowed with RecordT"
                                                    End If
                                                Case "ArrayT"
                                                    myVariableU_Union = GetVariableUFromPDArrayElement(D.IOD, myProcessDataU.ProcessDataOut)
                                                Case Else
                                                    myVariableU_Union = GetVariableUFromPD(D.IOD, myProcessDataU.ProcessDataOut)
                                            End Select
                                            CheckDefault(D, myVariableU_Union, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef", myRes)

                                            ' The same length rule as for input, using count for
                                            ' ArrayT and fixedLength otherwise.
                                            If myStdVariableRefUnion.fixedLengthRestriction <> "" Then
                                                If myVariableU_Union.Datatype.xsitype = "ArrayT" Then
                                                    myLengthU = myVariableU_Union.Datatype.count
                                                Else
                                                    myLengthU = myVariableU_Union.Datatype.fixedLength
                                                End If
                                                If CInt(myStdVariableRefUnion.fixedLengthRestriction) > myLengthU Then
                                                    myRes.myErrors += 1
                                                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                                                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & myStdVariableRefUnion.id & """]", "", "", "") & _
                                                        "error : fixedLengthRestriction shall be <= fixedLength"
                                                End If
                                            End If
                                        End If
                                    Next
                                End If

                            ' For every other standard variable, GetVariableUFromStdVariableRef
                            ' builds the variable from D and the reference before the checks
                            ' below.
                            Case Else
                                'all other standard variables
                                myVariableU_StdVar = GetVariableUFromStdVariableRef(D, myStdVariableRefUnion)
                                CheckDefault(D, myVariableU_StdVar, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef", myRes)

                                ' The same length rule: count for ArrayT, fixedLength otherwise,
                                ' and an empty restriction skips it.
                                If myStdVariableRefUnion.fixedLengthRestriction <> "" Then
                                    If myVariableU_StdVar.Datatype.xsitype = "ArrayT" Then
                                        myStdVar_Length = myVariableU_StdVar.Datatype.count
                                    Else
                                        myStdVar_Length = myVariableU_StdVar.Datatype.fixedLength
                                    End If
                                    If CInt(myStdVariableRefUnion.fixedLengthRestriction) > myStdVar_Length Then
                                        myRes.myErrors += 1
                                        myRes.myErrorsMsg &= vbCrLf & Space(2)
                                        myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & myStdVariableRefUnion.id & """]", "", "", "") & _
                                            "error : fixedLengthRestriction shall be <= fixedLength"
                                    End If
                                End If


                                ' Access rights come from the built variable, not from the
                                ' reference; exclusion from data storage is an error unless they
                                ' are "rw".
                                If myStdVariableRefUnion.excludedFromDataStorage And Not myVariableU_StdVar.accessRights = "rw" Then
                                    myRes.myErrors += 1
                                    myRes.myErrorsMsg &= vbCrLf & Space(2)
                                    myRes.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & myStdVariableRefUnion.id & """]", "", "", "") & _
                                        "error : @excludedFromDataStorage = 'true' only allowed if StdVariable/@accessRights = 'rw'"
                                End If
                                ' With "rw" the exclusion is allowed but still warned about,
                                ' except for V_DirectParameters_1 and V_DirectParameters_2. For
                                ' example, an excluded rw reference with any other id gives one
                                ' warning and no error.
                                If myStdVariableRefUnion.excludedFromDataStorage And myVariableU_StdVar.accessRights = "rw" And _
                                    myStdVariableRefUnion.id <> "V_DirectParameters_1" And myStdVariableRefUnion.id <> "V_DirectParameters_2" Then
                                    myRes.myWarnings += 1
                                    myRes.myWarningsMsg &= vbCrLf & Space(2)
                                    myRes.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & myStdVariableRefUnion.id & """]", "", "", "") & _
                                        "warning : Data Storage is highly recommended to be implemented for this variable"
                                End If
                        End Select

                    End If
                Next
            Next
        End If

        'final mesages
        If myRes.myErrors = 0 And myRes.myWarnings = 0 Then
            ' With no findings, only the error text is set, to the header plus "ok".
            myRes.myErrorsMsg = myMsg & "ok"
        ElseIf myRes.myErrors = 0 Then
            ' Warnings only: the header with "warnings occured" goes in front of the collected
            ' warning lines.
            myRes.myWarningsMsg = myMsg & "warnings occured" & myRes.myWarningsMsg
        Else
            ' Once an error exists, only the error text gets the header; warning lines collected
            ' along the way stay in myWarningsMsg without it.
            myRes.myErrorsMsg = myMsg & "errors occured" & myRes.myErrorsMsg
        End If

        ' Counts and both texts go back to the caller as one sResult.
        Return myRes
    End Function

End Class
