Partial Public Class clsTC

    ''' <summary>
    ''' Adds to r's error count and message instead of returning a result, so a caller can run it
    ''' over many variables into one result. The id predicate is appended to GLC_Pfad here to locate
    ''' the variable. The first two checks exit early, so a record with a defaultValue, or a string
    ''' whose default cannot be encoded, reports only that one error.
    ''' </summary>
    Private Sub CheckDefault(ByRef D As clsTestCases.s_GD, ByVal var As clsIODD.s_VariableU, ByVal GLC_Pfad As String, ByRef r As clsTestCases.sResult)
        Dim myStr As String
        Dim myRecordItemInfo As clsIODD.s_RecordItemInfo
        Dim myVariableU As clsIODD.s_VariableU

        ' A record takes per-item defaults from RecordItemInfo, so a whole-record defaultValue is
        ' rejected; an empty defaultValue passes this check.
        If var.Datatype.xsitype = "RecordT" And var.defaultValue <> "" Then
            r.myErrors += 1
            r.myErrorsMsg += vbCrLf & "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "[@id=""" & var.id & """]", "", "", "") & "error : @defaultValue not allowed with RecordT"
            Exit Sub
        End If

        ' Round-trips the default through a temp file. Any encoding other than exactly "UTF-8"
        ' (case-sensitive) is written as ASCII, where .NET replaces each character it cannot
        ' encode with "?". For example "25°C" reads back as "25?C", no longer equals the original,
        ' and is reported.
        If var.Datatype.xsitype = "StringT" Then
            ' encoding
            If var.Datatype.encoding <> "UTF-8" Then
                My.Computer.FileSystem.WriteAllText(TempPath & "\testencoding.txt", var.defaultValue, False, System.Text.Encoding.ASCII)
            Else
                My.Computer.FileSystem.WriteAllText(TempPath & "\testencoding.txt", var.defaultValue, False, System.Text.Encoding.UTF8)
            End If
            ' ReadAllText recognises the UTF-8 preamble written by the other branch, so plain
            ' UTF-8 text reads back unchanged. The same file name is reused on every call and
            ' deleted right away, so TempPath must be writable.
            myStr = My.Computer.FileSystem.ReadAllText(TempPath & "\testencoding.txt")
            My.Computer.FileSystem.DeleteFile(TempPath & "\testencoding.txt")

            If myStr <> var.defaultValue Then
                r.myErrors += 1
                r.myErrorsMsg += vbCrLf & "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "[@id=""" & var.id & """]", "", "", "") & "error : defaultValue contains characters which do not match to @encoding='" & var.Datatype.encoding & "'"
                Exit Sub
            End If
        End If

        ' Each RecordItemInfo is judged on its own and errors accumulate without exiting, so one
        ' variable can yield one message per bad entry.
        If Not IsNothing(var.RecordItemInfo) Then
            For Each myRecordItemInfo In var.RecordItemInfo

                If var.Datatype.xsitype <> "RecordT" Then
                    r.myErrors += 1
                    ' The location names the RecordItemInfo by its subindex, so the message points
                    ' at the offending entry rather than the variable.
                    r.myErrorsMsg += vbCrLf & "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "[@id=""" & var.id & """]/iodd:RecordItemInfo", "subindex", myRecordItemInfo.subindex.ToString, "defaultValue") & "error : RecordItemInfo only allowed with RecordT"

                Else
                    ' A returned subindex of 0 is taken to mean the reference found no record item
                    ' with that subindex; only a match goes on to the range check.
                    myVariableU = GetVariableUFromRef(D, var.id, myRecordItemInfo.subindex)

                    If myVariableU.subindex = 0 Then
                        r.myErrors += 1
                        r.myErrorsMsg += vbCrLf & "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "[@id=""" & var.id & """]/iodd:RecordItemInfo", "subindex", myRecordItemInfo.subindex.ToString, "defaultValue") & "error : invalid reference subindex=" & myRecordItemInfo.subindex

                    ElseIf Not CheckValueInRange(D, var.id, myRecordItemInfo.subindex, myRecordItemInfo.defaultValue, False) Then
                        r.myErrors += 1
                        r.myErrorsMsg += vbCrLf & "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "[@id=""" & var.id & """]/iodd:RecordItemInfo", "subindex", myRecordItemInfo.subindex.ToString, "defaultValue") & "error : defaultValue out of range"
                    End If
                End If
            Next myRecordItemInfo
        End If

        ' Only Nothing is skipped, so an empty string is still range-checked. For a RecordT this
        ' is reached only with an empty defaultValue, since a non-empty one exited at the top.
        If Not IsNothing(var.defaultValue) Then
            If Not CheckValueInRange(D, var.id, 0, var.defaultValue, False) Then
                r.myErrors += 1
                ' Here the variable is located by its id attribute through GLC's arguments rather
                ' than by a predicate appended to the path.
                r.myErrorsMsg += vbCrLf & "  " & xlib.GLC(D.XMLstr, GLC_Pfad, "id", var.id, "defaultValue") & "error : defaultValue out of range"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a new result of its own, so findings from CheckDefault do not appear in it. The same
    ''' three rules are applied in three passes: the datatype collection, each variable's datatype,
    ''' and the direct parameter overlay's datatype.
    ''' </summary>
    Public Function VariableRecordAndArray(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Dim Prefix As String = "test case : ""Variable Definition Records & Arrays"" : "

        '/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
            For Each DT As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection

                ' An ArrayT count must lie in 1..255: a count of 0 or 256 is reported, while 1 or
                ' 255 passes.
                If DT.xsitype = "ArrayT" AndAlso (DT.count > 255 Or DT.count = 0) Then
                    r.myErrors += 1
                    r.myErrorsMsg += vbNewLine & "  " & _
                        xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype", "id", DT.id, "count") & "error : @count=""" & DT.count & """. " & "@count has to be in a range of 1 to 255"
                End If

                ' Looks up the element datatype by id in the collection. Both branches leave the
                ' loop at the first id match, so only the first datatype with that id is judged.
                ' An id that matches nothing raises no error here.
                If DT.xsitype = "ArrayT" AndAlso DT.DatatypeRef.datatypeId <> "" Then
                    For Each DT2 As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                        If DT2.id = DT.DatatypeRef.datatypeId Then
                            If DT2.xsitype = "RecordT" Or DT2.xsitype = "ArrayT" Then
                                r.myErrors += 1
                                r.myErrorsMsg += vbNewLine & "  " & _
                                    xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & DT.id & """]/iodd:DatatypeRef", "datatypeId", DT.DatatypeRef.datatypeId, "datatypeId") & "error : reference to RecordT or ArrayT is not allowed"
                                Exit For
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Each record item that names a collected datatype must not point at a RecordT or
                ' ArrayT, which keeps records one level deep. Items with an empty datatypeId are
                ' skipped.
                If DT.xsitype = "RecordT" Then
                    For Each RI As clsIODD.s_RecordItem In DT.RecordItem
                        If RI.DatatypeRef.datatypeId <> "" Then
                            For Each DT2 As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                If DT2.id = RI.DatatypeRef.datatypeId Then
                                    If DT2.xsitype = "RecordT" Or DT2.xsitype = "ArrayT" Then
                                        r.myErrors += 1
                                        r.myErrorsMsg += vbNewLine & "  " & _
                                            xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & DT.id & """]/iodd:RecordItem[@subindex=""" & RI.subindex & """]/iodd:DatatypeRef", "", "", "datatypeId") & "error : reference to RecordT or ArrayT is not allowed"
                                        Exit For
                                    Else
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End If


        ' Repeats the three rules for the datatype declared on each variable. Referenced ids are
        ' still resolved against the DatatypeCollection.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For Each var As clsIODD.s_Variable In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable

                If var.Datatype.xsitype = "ArrayT" AndAlso (var.Datatype.count > 255 Or var.Datatype.count = 0) Then
                    r.myErrors += 1
                    r.myErrorsMsg += vbNewLine & "  " & _
                        xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable", "id", var.id, "count") & "error : count=""" & var.Datatype.count & """. " & "@count has to be in a range of 1 to 255"
                End If

                If var.Datatype.xsitype = "ArrayT" AndAlso var.Datatype.DatatypeRef.datatypeId <> "" Then
                    For Each DT2 As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                        If DT2.id = var.Datatype.DatatypeRef.datatypeId Then
                            If DT2.xsitype = "RecordT" Or DT2.xsitype = "ArrayT" Then
                                r.myErrors += 1
                                r.myErrorsMsg += vbNewLine & "  " & _
                                    xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & var.id & """]/iodd:Datatype/iodd:DatatypeRef", "datatypeId", var.Datatype.DatatypeRef.datatypeId, "datatypeId") & "error : reference to RecordT or ArrayT is not allowed"
                                Exit For
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If

                If var.Datatype.xsitype = "RecordT" Then
                    For Each RI As clsIODD.s_RecordItem In var.Datatype.RecordItem
                        If RI.DatatypeRef.datatypeId <> "" Then
                            For Each DT2 As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                If DT2.id = RI.DatatypeRef.datatypeId Then
                                    If DT2.xsitype = "RecordT" Or DT2.xsitype = "ArrayT" Then
                                        r.myErrors += 1
                                        r.myErrorsMsg += vbNewLine & "  " & _
                                            xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & var.id & """]/iodd:Datatype/iodd:RecordItem[@subindex=""" & RI.subindex & """]/iodd:DatatypeRef", "", "", "datatypeId") & "error : reference to RecordT or ArrayT is not allowed"
                                        Exit For
                                    Else
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End If

        '/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:Datatype
        With D.IOD
            ' Goes ahead when either the overlay's DatatypeRef id or its inline datatype type is
            ' set, and skips only when both are Nothing. The checks below read only the inline
            ' Datatype. An overlay given purely by DatatypeRef has a Nothing xsitype, which VB
            ' compares as an empty string, so it produces no findings.
            If Not (IsNothing(.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId) And IsNothing(.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype)) Then

                If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype = "ArrayT" AndAlso (.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.count > 255 Or .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.count = 0) Then
                    r.myErrors += 1
                    r.myErrorsMsg += vbNewLine & "  " & _
                        xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay", "id", .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, "count") & "error : count=""" & .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.count & """. " & "@count has to be in a range of 1 to 255"
                End If

                If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype = "ArrayT" AndAlso .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.DatatypeRef.datatypeId <> "" Then
                    For Each DT2 As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                        If DT2.id = .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.DatatypeRef.datatypeId Then
                            If DT2.xsitype = "RecordT" Or DT2.xsitype = "ArrayT" Then
                                r.myErrors += 1
                                r.myErrorsMsg += vbNewLine & "  " & _
                                    xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay[@id=""" & .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id & """]/iodd:Datatype/iodd:DatatypeRef", "datatypeId", .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.DatatypeRef.datatypeId, "datatypeId") & "error : reference to RecordT or ArrayT is not allowed"
                                Exit For
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If

                If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype = "RecordT" Then
                    For Each RI As clsIODD.s_RecordItem In .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.RecordItem
                        If RI.DatatypeRef.datatypeId <> "" Then
                            For Each DT2 As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                If DT2.id = RI.DatatypeRef.datatypeId Then
                                    If DT2.xsitype = "RecordT" Or DT2.xsitype = "ArrayT" Then
                                        r.myErrors += 1
                                        r.myErrorsMsg += vbNewLine & "  " & _
                                            xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay[@id=""" & .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id & """]/iodd:Datatype/iodd:RecordItem[@subindex=""" & RI.subindex & """]/iodd:DatatypeRef", "", "", "datatypeId") & "error : reference to RecordT or ArrayT is not allowed"
                                        Exit For
                                    Else
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End With


        ' With no errors and no warnings, the error text is replaced by the prefix plus "ok",
        ' discarding nothing since no lines were added. Otherwise the status prefix is put in
        ' front of the accumulated lines, each of which already starts with a line break, so the
        ' first finding appears on its own line under the heading.
        If r.myErrors = 0 And r.myWarnings = 0 Then
            r.myErrorsMsg = Prefix & "ok"
        ElseIf r.myErrors = 0 Then
            r.myWarningsMsg = Prefix & "warnings occured" & r.myWarningsMsg
        Else
            r.myErrorsMsg = Prefix & "errors occured" & r.myErrorsMsg
        End If

        Return r
    End Function


End Class
