' Parses parts of an IODD document held as a string into the class's structures, reading each
' attribute through xLib by a backslash path in which repeated elements carry an index, such as
' VariableRef(0). Simple readers fill one record, or grow an array by one element for each counted
' child. ReadIODDVariableRefs hands each entry's nested RecordItemRef elements to
' ReadIODDUIRecordItemRefs. ReadIODDCondition also writes into the shared ProfileBody: it flags
' the referenced variable as a condition and records its subindex, so only variables already
' present there are marked. ReadIODDUIRefs builds one flat s_UIRef list from variable, record item
' and menu references, looks up a row and column for the first two kinds, and sorts the list by
' them.
Option Strict Off
Option Explicit On

Partial Public Class clsIODD

    ''' <summary>
    ''' Reads the Condition child of Path into Condition. It then searches for the variableId in
    ''' three places in turn: the Variable array, then only StdDirectParameterRef(0), then
    ''' StdVariableRef. A match gets _IsCondition set, and a subindex above 0 is appended to its
    ''' _ConditionSubindex once. The function returns True whether or not anything matched.
    ''' </summary>
    Private Function ReadIODDCondition(ByRef sIODD As String, ByVal Path As String, ByRef Condition As s_Condition) As Boolean

        Dim sPath As String = Path & "\Condition"

        Condition.variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
        ' Val returns 0 for text without a leading number, and a subindex of 0 is never recorded
        ' below.
        Condition.subindex = Val(xLib.XmlGetValue(sIODD, sPath, "subindex"))
        Condition.value = xLib.XmlGetValue(sIODD, sPath, "value")

        ' Set once the subindex is found or added. While it stays False, the later collections are
        ' searched too, so a match with subindex 0 lets the StdDirectParameterRef and
        ' StdVariableRef searches flag further entries with the same id.
        Dim bAlreadyExisted As Boolean = False

        If Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For i As Integer = 0 To ProfileBody.DeviceFunction.VariableCollection.Variable.Length - 1
                If ProfileBody.DeviceFunction.VariableCollection.Variable(i).id = Condition.variableId Then
                    ProfileBody.DeviceFunction.VariableCollection.Variable(i)._IsCondition = True
                    If IsNothing(ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex) Then
                        ' Starts from an empty array so that the For Each and the Length-based
                        ' ReDim below work for a variable that was never a condition before.
                        ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex = New Integer() {}
                    End If
                    ' A duplicate sets the flag but does not leave the outer loop, so later
                    ' Variable entries with the same id are still flagged but get no subindex.
                    For Each Subindex As Integer In ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex
                        If Subindex = Condition.subindex Then
                            bAlreadyExisted = True
                        End If
                    Next
                    If bAlreadyExisted = False And Condition.subindex > 0 Then
                        ' Using the old Length as the new upper bound keeps the old items and adds
                        ' one slot at the end. Example: {2} with subindex 5 becomes {2, 5}.
                        ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex.Length)
                        ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.Variable(i)._ConditionSubindex.Length - 1) = Condition.subindex
                        bAlreadyExisted = True
                        Exit For
                    End If
                End If
            Next
        End If
        ' Only element 0 of StdDirectParameterRef is compared with the variableId.
        If bAlreadyExisted = False AndAlso Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef) Then
            If ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(0).id = Condition.variableId Then
                ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(0)._IsCondition = True
                If IsNothing(ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(0)._ConditionSubindex) Then
                    ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(0)._ConditionSubindex = New Integer() {}
                End If
                For Each Subindex As Integer In ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(0)._ConditionSubindex
                    If Subindex = Condition.subindex Then
                        bAlreadyExisted = True
                    End If
                Next
                If bAlreadyExisted = False And Condition.subindex > 0 Then
                    ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(0)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(0)._ConditionSubindex.Length)
                    ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(0)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(0)._ConditionSubindex.Length - 1) = Condition.subindex
                    bAlreadyExisted = True
                End If
            End If
        End If
        ' Reached only when neither earlier search found or added the subindex. The steps are the
        ' same as in the Variable loop, including the Exit For after an append.
        If bAlreadyExisted = False AndAlso Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
            For i As Integer = 0 To ProfileBody.DeviceFunction.VariableCollection.StdVariableRef.Length - 1
                If ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i).id = Condition.variableId Then
                    ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._IsCondition = True
                    If IsNothing(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex) Then
                        ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex = New Integer() {}
                    End If
                    For Each Subindex As Integer In ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex
                        If Subindex = Condition.subindex Then
                            bAlreadyExisted = True
                        End If
                    Next
                    If bAlreadyExisted = False And Condition.subindex > 0 Then
                        ReDim Preserve ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex.Length)
                        ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i)._ConditionSubindex.Length - 1) = Condition.subindex
                        bAlreadyExisted = True
                        Exit For
                    End If
                End If
            Next
        End If

        Return True

    End Function

    ''' <summary>
    ''' Fills one process data record: the id, an inline Datatype child, the datatype reference read
    ''' through Path itself, the bit length (0 when it has no number) and the textId of its Name.
    ''' </summary>
    Private Function ReadIODDProcessDataIO(ByRef sIODD As String, ByVal Path As String, ByRef ProcessDataIO As s_ProcessDataIO) As Boolean

        ProcessDataIO.id = xLib.XmlGetValue(sIODD, Path, "id")
        ReadIODDDatatype(sIODD, Path & "\Datatype", ProcessDataIO.Datatype)
        ReadIODDDatatypeRef(sIODD, Path, ProcessDataIO.DatatypeRef)
        ProcessDataIO.bitLength = Val(xLib.XmlGetValue(sIODD, Path, "bitLength"))
        ProcessDataIO.Name.textId = xLib.XmlGetValue(sIODD, Path & "\Name", "textId")

        Return True

    End Function


    ''' <summary>
    ''' Builds one s_UIVariableRef for each VariableRef child of Path. ReDim Preserve runs on every
    ''' pass, so the final length equals the counted elements; with no children, the array is left
    ''' as it was passed in. Attributes are kept as raw strings, and each entry's nested
    ''' RecordItemRef elements go into that entry's own UIRecordItemRef array.
    ''' </summary>
    Private Function ReadIODDVariableRefs(ByRef sIODD As String, ByVal Path As String, ByRef UIVariableRef() As s_UIVariableRef) As Boolean

        Dim sPath As String = Path & "\VariableRef"
        Dim iMax As Integer = xLib.XmlGetNumberOfElements(sIODD, sPath)

        For i As Integer = 0 To iMax - 1
            ReDim Preserve UIVariableRef(i)
            ' The loop counter selects the child by index. For example, i = 2 reads
            ' Path\VariableRef(2).
            sPath = Path & "\VariableRef(" & CStr(i) & ")"
            With UIVariableRef(i)
                .gradient = xLib.XmlGetValue(sIODD, sPath, "gradient")
                .offset = xLib.XmlGetValue(sIODD, sPath, "offset")
                .unitCode = xLib.XmlGetValue(sIODD, sPath, "unitCode")
                .accessRightRestriction = xLib.XmlGetValue(sIODD, sPath, "accessRightRestriction")
                .displayFormat = xLib.XmlGetValue(sIODD, sPath, "displayFormat")
                .buttonValue = xLib.XmlGetValue(sIODD, sPath, "buttonValue")
                .variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
                ReadIODDUIRecordItemRefs(sIODD, sPath, .UIRecordItemRef)
            End With
        Next

        Return True

    End Function

    ''' <summary>
    ''' Single-record form of ReadIODDVariableRefs. It reads the unindexed Path\VariableRef and its
    ''' RecordItemRef children, and overwrites only the fields it reads.
    ''' </summary>
    Private Function ReadIODDVariableRef(ByRef sIODD As String, ByVal Path As String, ByRef UIVariableRef As s_UIVariableRef) As Boolean

        Dim sPath As String = Path & "\VariableRef"

        With UIVariableRef
            .gradient = xLib.XmlGetValue(sIODD, sPath, "gradient")
            .offset = xLib.XmlGetValue(sIODD, sPath, "offset")
            .unitCode = xLib.XmlGetValue(sIODD, sPath, "unitCode")
            .accessRightRestriction = xLib.XmlGetValue(sIODD, sPath, "accessRightRestriction")
            .displayFormat = xLib.XmlGetValue(sIODD, sPath, "displayFormat")
            .buttonValue = xLib.XmlGetValue(sIODD, sPath, "buttonValue")
            .variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
            ReadIODDUIRecordItemRefs(sIODD, sPath, .UIRecordItemRef)
        End With

        Return True

    End Function

    ''' <summary>
    ''' Uses the same growth pattern as ReadIODDVariableRefs, for RecordItemRef children. Subindex
    ''' is the only numeric field and becomes 0 when its text has no leading number.
    ''' </summary>
    Private Function ReadIODDUIRecordItemRefs(ByRef sIODD As String, ByVal Path As String, ByRef UIRecordItemRef() As s_UIRecordItemRef) As Boolean

        Dim sPath As String = Path & "\RecordItemRef"
        Dim iMax As Integer = xLib.XmlGetNumberOfElements(sIODD, sPath)

        For i As Integer = 0 To iMax - 1
            ReDim Preserve UIRecordItemRef(i)
            sPath = Path & "\RecordItemRef(" & CStr(i) & ")"
            With UIRecordItemRef(i)
                .gradient = xLib.XmlGetValue(sIODD, sPath, "gradient")
                .offset = xLib.XmlGetValue(sIODD, sPath, "offset")
                .unitCode = xLib.XmlGetValue(sIODD, sPath, "unitCode")
                .accessRightRestriction = xLib.XmlGetValue(sIODD, sPath, "accessRightRestriction")
                .displayFormat = xLib.XmlGetValue(sIODD, sPath, "displayFormat")
                .buttonValue = xLib.XmlGetValue(sIODD, sPath, "buttonValue")
                .variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
                .subindex = Val(xLib.XmlGetValue(sIODD, sPath, "subindex"))
            End With
        Next

        Return True

    End Function


    ''' <summary>
    ''' Reads the unindexed Path\RecordItemRef into a single record with the same fields as
    ''' ReadIODDUIRecordItemRefs.
    ''' </summary>
    Private Function ReadIODDUIRecordItemRef(ByRef sIODD As String, ByVal Path As String, ByRef UIRecordItemRef As s_UIRecordItemRef) As Boolean

        Dim sPath As String = Path & "\RecordItemRef"

        With UIRecordItemRef
            .gradient = xLib.XmlGetValue(sIODD, sPath, "gradient")
            .offset = xLib.XmlGetValue(sIODD, sPath, "offset")
            .unitCode = xLib.XmlGetValue(sIODD, sPath, "unitCode")
            .accessRightRestriction = xLib.XmlGetValue(sIODD, sPath, "accessRightRestriction")
            .displayFormat = xLib.XmlGetValue(sIODD, sPath, "displayFormat")
            .buttonValue = xLib.XmlGetValue(sIODD, sPath, "buttonValue")
            .variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
            .subindex = Val(xLib.XmlGetValue(sIODD, sPath, "subindex"))
        End With

        Return True

    End Function


    ''' <summary>
    ''' Builds one s_MenuRef for each MenuRef child of Path, holding its menuId and its Condition.
    ''' </summary>
    Private Function ReadIODDMenuRefs(ByRef sIODD As String, ByVal Path As String, ByRef MenuRef() As s_MenuRef) As Boolean

        Dim sPath As String = Path & "\MenuRef"
        Dim iMax As Integer = xLib.XmlGetNumberOfElements(sIODD, sPath)

        For i As Integer = 0 To iMax - 1
            ReDim Preserve MenuRef(i)
            sPath = Path & "\MenuRef(" & CStr(i) & ")"
            With MenuRef(i)
                .menuId = xLib.XmlGetValue(sIODD, sPath, "menuId")
                ' These fields are read again from the same Path\MenuRef(i)\Condition by
                ' ReadIODDCondition, which also flags the referenced variable in ProfileBody.
                .Condition.variableId = xLib.XmlGetValue(sIODD, sPath & "\Condition", "variableId")
                .Condition.subindex = Val(xLib.XmlGetValue(sIODD, sPath & "\Condition", "subindex"))
                .Condition.value = xLib.XmlGetValue(sIODD, sPath & "\Condition", "value")
                ' ReadIODDCondition runs only when the variableId lookup returned a value rather
                ' than Nothing.
                If Not IsNothing(MenuRef(i).Condition.variableId) Then
                    ReadIODDCondition(sIODD, sPath, MenuRef(i).Condition)
                End If
            End With
        Next

        Return True

    End Function

    ''' <summary>
    ''' Collects variable, record item and menu references under Path into one array, then orders it
    ''' by row and then by column.
    ''' </summary>
    Private Function ReadIODDUIRefs(ByRef sIODD As String, ByVal Path As String, ByRef UIRef() As s_UIRef) As Boolean

        ' Starts with an empty array that is not Nothing, because the helpers grow it through
        ' UIRef.Length. Any earlier contents are dropped.
        ReDim UIRef(-1)

        'variables
        ReadIODDUIVariableRefs(sIODD, Path, UIRef)

        'recordItems
        ReadIODDUIRecordItemRefs1(sIODD, Path, UIRef)

        'menus
        ReadIODDMenuRefs1(sIODD, Path, UIRef)

        If Not IsNothing(UIRef) Then
            Dim S(UIRef.Length - 1) As Long
            For i As Integer = 0 To UIRef.Length - 1
                ' The key is the row followed by the column padded to seven digits, read back as a
                ' number, so the row decides first. Example: Zeile 3 and Spalte 12 give "3" &
                ' "0000012" = 30000012, which sorts before Zeile 4, Spalte 1 = 40000001. Right$
                ' keeps only the last seven digits of a longer column.
                S(i) = Val(UIRef(i).Zeile & Right$("0000000" & UIRef(i).Spalte, 7))
            Next
            ' Array.Sort moves UIRef elements in step with their keys. It is not a stable sort, so
            ' entries with equal keys may change order.
            Array.Sort(S, UIRef)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Appends one s_UIRef of type UIVariableRef to the end of UIRef for each VariableRef child of
    ''' Path, so UIRef must not be Nothing. It then finds the element in the document to fill Zeile
    ''' and Spalte. Any path containing MenuCollection is treated as a menu, and every other path as
    ''' an event.
    ''' </summary>
    Private Function ReadIODDUIVariableRefs(ByRef sIODD As String, ByVal Path As String, ByRef UIRef() As s_UIRef) As Boolean

        Dim sPath As String = Path & "\VariableRef"
        Dim iMax As Integer = xLib.XmlGetNumberOfElements(sIODD, sPath)
        Dim Ziel As String
        Dim iMenu, iEvent As Integer

        For i As Integer = 0 To iMax - 1
            ' Grows UIRef by one and fills the new last slot, keeping the entries added by earlier
            ' calls.
            ReDim Preserve UIRef(UIRef.Length)
            sPath = Path & "\VariableRef(" & CStr(i) & ")"
            With UIRef(UIRef.Length - 1)

                .type = e_UIRef.UIVariableRef
                .subindex = 0

                .gradient = xLib.XmlGetValue(sIODD, sPath, "gradient")
                .offset = xLib.XmlGetValue(sIODD, sPath, "offset")
                .unitCode = xLib.XmlGetValue(sIODD, sPath, "unitCode")
                .accessRightRestriction = xLib.XmlGetValue(sIODD, sPath, "accessRightRestriction")
                .displayFormat = xLib.XmlGetValue(sIODD, sPath, "displayFormat")
                .buttonValue = xLib.XmlGetValue(sIODD, sPath, "buttonValue")
                .variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")

                .Zeile = 0
                .Spalte = 0

                ' The menu index is the number after the first "Menu(" in the path, plus one: path
                ' indexes count from 0, while XPath positions count from 1. Example:
                ' ...\MenuCollection\Menu(2)\VariableRef(0) gives Val("2)\VariableRef(0)") = 2, so
                ' iMenu = 3.
                If InStr(sPath, "MenuCollection") > 0 Then

                    'VariableRef is referenced by Menu
                    iMenu = Val(Mid$(sPath, InStr(sPath, "Menu(") + 5)) + 1

                    'get element behing the reference
                    If .buttonValue <> "" Then
                        ' Entries that have a buttonValue pass that attribute's name and value to
                        ' GLC as extra arguments. Entries without one pass unitCode instead, and
                        ' entries with neither pass empty strings.
                        Ziel = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & CStr(iMenu) & "]/iodd:VariableRef[@variableId=""" & .variableId & """]", "buttonValue", .buttonValue, "")
                    ElseIf .unitCode <> "" Then
                        Ziel = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & CStr(iMenu) & "]/iodd:VariableRef[@variableId=""" & .variableId & """]", "unitCode", .unitCode, "")
                    Else
                        Ziel = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & CStr(iMenu) & "]/iodd:VariableRef[@variableId=""" & .variableId & """]", "", "", "")
                    End If

                    'get coordinates 
                    .Zeile = Val(Mid$(Ziel, 6))
                    ' Zeile is the number Val reads from the sixth character of GLC's result, and
                    ' Spalte the number starting one character past the word "column". An empty
                    ' result gives 0 for both. Without "column", InStr returns 0 and Spalte is
                    ' read from the seventh character.
                    .Spalte = Val(Mid$(Ziel, InStr(Ziel, "column") + 7))

                Else

                    'VariableRef is referenced by Event
                    iEvent = Val(Mid$(sPath, InStr(sPath, "Event(") + 6)) + 1

                    'get element behing the reference
                    Ziel = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:EventCollection/iodd:Event[" & CStr(iEvent) & "]/iodd:VariableRef[@variableId=""" & .variableId & """]", "", "", "")

                    'get coordinates 
                    .Zeile = Val(Mid$(Ziel, 6))
                    ' In the event branch, the index comes from the number after "Event(" plus
                    ' one. No attribute arguments are passed, and the coordinates are read from
                    ' the result the same way as for menus.
                    .Spalte = Val(Mid$(Ziel, InStr(Ziel, "column") + 7))

                End If

            End With
        Next

        Return True

    End Function

    ''' <summary>
    ''' Record item counterpart of ReadIODDUIVariableRefs. It appends entries of type
    ''' UIRecordItemRef, also reads subindex, and puts it into the XPath predicate beside
    ''' variableId.
    ''' </summary>
    Private Function ReadIODDUIRecordItemRefs1(ByRef sIODD As String, ByVal Path As String, ByRef UIRef() As s_UIRef) As Boolean

        Dim sPath As String = Path & "\RecordItemRef"
        Dim iMax As Integer = xLib.XmlGetNumberOfElements(sIODD, sPath)
        Dim Ziel As String
        Dim iMenu, iEvent As Integer

        For i As Integer = 0 To iMax - 1
            ' Record items are appended after the variables already in UIRef and stay there until
            ' ReadIODDUIRefs sorts the whole array.
            ReDim Preserve UIRef(UIRef.Length)
            sPath = Path & "\RecordItemRef(" & CStr(i) & ")"
            With UIRef(UIRef.Length - 1)

                .type = e_UIRef.UIRecordItemRef

                .gradient = xLib.XmlGetValue(sIODD, sPath, "gradient")
                .offset = xLib.XmlGetValue(sIODD, sPath, "offset")
                .unitCode = xLib.XmlGetValue(sIODD, sPath, "unitCode")
                .accessRightRestriction = xLib.XmlGetValue(sIODD, sPath, "accessRightRestriction")
                .displayFormat = xLib.XmlGetValue(sIODD, sPath, "displayFormat")
                .buttonValue = xLib.XmlGetValue(sIODD, sPath, "buttonValue")
                .variableId = xLib.XmlGetValue(sIODD, sPath, "variableId")
                ' A subindex without a number becomes 0, and that 0 also ends up in the @subindex
                ' predicate.
                .subindex = Val(xLib.XmlGetValue(sIODD, sPath, "subindex"))

                .Zeile = 0
                .Spalte = 0

                ' Menu and event are told apart by the path text, as for variable references. The
                ' menu index is the number after the first "Menu(" plus one.
                If InStr(sPath, "MenuCollection") > 0 Then

                    'RecordItemRef is referenced by Menu
                    iMenu = Val(Mid$(sPath, InStr(sPath, "Menu(") + 5)) + 1

                    'get element behing the reference
                    If .buttonValue <> "" Then
                        ' Example predicate for variableId V1 and subindex 3: [@variableId="V1"and
                        ' @subindex="3"].
                        Ziel = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & CStr(iMenu) & "]/iodd:RecordItemRef[@variableId=""" & .variableId & """and @subindex=""" & .subindex & """]", "buttonValue", .buttonValue, "")
                    ElseIf .unitCode <> "" Then
                        Ziel = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & CStr(iMenu) & "]/iodd:RecordItemRef[@variableId=""" & .variableId & """and @subindex=""" & .subindex & """]", "unitCode", .unitCode, "")
                    Else
                        Ziel = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & CStr(iMenu) & "]/iodd:RecordItemRef[@variableId=""" & .variableId & """and @subindex=""" & .subindex & """]", "", "", "")
                    End If

                    'get coordinates 
                    .Zeile = Val(Mid$(Ziel, 6))
                    ' Coordinates are taken from GLC's result the same way as for variable
                    ' references: Zeile from the sixth character onward, Spalte from one character
                    ' past "column".
                    .Spalte = Val(Mid$(Ziel, InStr(Ziel, "column") + 7))

                Else

                    'RecordItemRef is referenced by Event
                    iEvent = Val(Mid$(sPath, InStr(sPath, "Event(") + 6)) + 1

                    'get element behing the reference
                    Ziel = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:EventCollection/iodd:Event[" & CStr(iEvent) & "]/iodd:RecordItemRef[@variableId=""" & .variableId & """and @subindex=""" & .subindex & """]", "", "", "")

                    'get coordinates 
                    .Zeile = Val(Mid$(Ziel, 6))
                    ' The event path uses the same coordinate reading, with the event index taken
                    ' from the number after "Event(" plus one.
                    .Spalte = Val(Mid$(Ziel, InStr(Ziel, "column") + 7))

                End If

            End With
        Next

        Return True

    End Function


End Class
