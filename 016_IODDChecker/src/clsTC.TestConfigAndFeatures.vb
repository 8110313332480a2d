' Runs five independent rule checks over a parsed device description (D.IOD) and its raw XML text
' (D.XMLstr). Each check returns its own sResult that counts errors and warnings. Each finding
' adds a new line to the message text, starting with whatever xlib.GLC returns for an XPath into
' D.XMLstr, followed by the error or warning text. At the end of each check a header is written:
' "ok" when both counts are zero, otherwise "warnings occured" or "errors occured". The checks
' share no state. TestConfig also calls CheckISDU, and Features and StampComments also read
' D.IODStdDef.
Option Strict On
Option Explicit On

Imports System

Partial Public Class clsTC

#Region " Testcases rule & recommendations checks"

    ''' <summary>
    ''' Reports every menu in MenuCollection that is neither the target of another menu's MenuRef
    ''' nor the root menu of any of the three role menu sets. Each menu is compared with every other
    ''' menu, so the work grows with the square of the collection size.
    ''' </summary>
    Public Function NotUsedMenus(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

        Dim TCresult As New clsTestCases.sResult
        Dim s As String
        Dim Menu1 As clsIODD.s_Menu
        Dim Menu2 As clsIODD.s_Menu
        Dim MenuRef As clsIODD.s_MenuRef
        Dim WasUsed As Boolean

        s = "test case : ""Not used menus"" : "

        ' Without a MenuCollection there is nothing to check, so no errors are counted and the
        ' result falls through to "ok".
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection) Then

            For Each Menu1 In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection

                WasUsed = False

                For Each Menu2 In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
                    ' Menus with the same id are skipped, so a menu that refers only to itself
                    ' still counts as unused.
                    If Menu2.id <> Menu1.id Then
                        If Not IsNothing(Menu2.MenuRef) Then
                            For Each MenuRef In Menu2.MenuRef
                                If MenuRef.menuId = Menu1.id Then
                                    WasUsed = True
                                    ' This Exit For leaves only the MenuRef loop. The check on
                                    ' WasUsed below is what stops the scan over Menu2 as well.
                                    Exit For
                                End If
                            Next MenuRef
                        End If
                    End If
                    If WasUsed Then Exit For
                Next Menu2

                ' These twelve comparisons run even when a MenuRef has already marked the menu as
                ' used. A menu reached only as a role-set entry, for example the maintenance
                ' diagnosis menu, is therefore not reported.
                If D.IOD.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.diagnosisMenuId = Menu1.id _
                Then WasUsed = True
                If D.IOD.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.identificationMenuId = Menu1.id _
                Then WasUsed = True
                If D.IOD.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.observationMenuId = Menu1.id _
                Then WasUsed = True
                If D.IOD.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.parameterMenuId = Menu1.id _
                Then WasUsed = True

                If D.IOD.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.diagnosisMenuId = Menu1.id _
                Then WasUsed = True
                If D.IOD.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.identificationMenuId = Menu1.id _
                Then WasUsed = True
                If D.IOD.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.observationMenuId = Menu1.id _
                Then WasUsed = True
                If D.IOD.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.parameterMenuId = Menu1.id _
                Then WasUsed = True

                If D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.diagnosisMenuId = Menu1.id _
                Then WasUsed = True
                If D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.identificationMenuId = Menu1.id _
                Then WasUsed = True
                If D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.observationMenuId = Menu1.id _
                Then WasUsed = True
                If D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.parameterMenuId = Menu1.id _
                Then WasUsed = True

                ' There is one error per unused menu, and each message ends with the menu id.
                If Not WasUsed Then
                    TCresult.myErrors += 1
                    TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
                        "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/" & _
                        "iodd:Menu[@id=""" & Menu1.id & """]") & _
                        "error : Menu '" & Menu1.id & "' is not used anywhere"
                End If

            Next Menu1

        End If

        ' Both counts are zero, so the "ok" header replaces myErrorsMsg. When there are errors,
        ' only myErrorsMsg gets a header, and any warning lines stay in myWarningsMsg without one.
        If TCresult.myErrors = 0 And TCresult.myWarnings = 0 Then
            TCresult.myErrorsMsg = s & "ok"
        Else
            If TCresult.myErrors = 0 Then
                TCresult.myWarningsMsg = s & "warnings occured" & TCresult.myWarningsMsg
            Else
                TCresult.myErrorsMsg = s & "errors occured" & TCresult.myErrorsMsg
            End If
        End If

        Return TCresult

    End Function

    ''' <summary>
    ''' Accepts minCycleTime only on a stepped grid. The step is 100 up to 6300, 400 from 6400 to
    ''' 31600, and 1600 from 32000 to 132800. Every other value is one error.
    ''' </summary>
    Public Function MinCycleTime(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

        Dim TCresult As New clsTestCases.sResult
        Dim s As String
        Dim c As Integer
        Dim t As Boolean

        s = "test case : ""MinCycleTime"" : "

        ' The value is converted with CInt before the range test, so the Select below works on a
        ' whole number.
        c = CInt(D.IOD.CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime)
        t = True


        ' Traced examples: 6300 mod 100 = 0 passes, and 6350 fails. 10000 mod 400 = 0 passes, and
        ' 10100 fails. 33600 mod 1600 = 0 passes. 0 passes because 0 mod 100 = 0. Values in the
        ' gaps between ranges, such as 6350 or 32000 minus 1, fall into Case Else. So do negative
        ' values and anything above 537600.
        Select Case c
            Case 0 To 6300 : If c Mod 100 > 0 Then t = False
            Case 6400 To 31600 : If c Mod 400 > 0 Then t = False
            Case 32000 To 132800 : If c Mod 1600 > 0 Then t = False
            ' The range 134400 to 537600 is listed by itself but is rejected exactly like Case
            ' Else.
            Case 134400 To 537600 : t = False
            Case Else : t = False
        End Select

        If Not t Then
            TCresult.myErrors += 1
            ' The XPath selects the PhysicalLayer by the attribute text CStr(c), so it only
            ' matches when the attribute text in the XML equals that integer string.
            TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
                "/iodd:IODevice/iodd:CommNetworkProfile/iodd:TransportLayers/iodd:PhysicalLayer[@minCycleTime=""" & _
                 CStr(c) & """]") & _
            "error : minCycleTime out of range"
        End If


        If TCresult.myErrors = 0 And TCresult.myWarnings = 0 Then
            TCresult.myErrorsMsg = s & "ok"
        Else
            If TCresult.myErrors = 0 Then
                TCresult.myWarningsMsg = s & "warnings occured" & TCresult.myWarningsMsg
            Else
                TCresult.myErrorsMsg = s & "errors occured" & TCresult.myErrorsMsg
            End If
        End If

        Return TCresult

    End Function

    ''' <summary>
    ''' Fails when the Stamp element holds a comment or is followed by one. The element is looked
    ''' for under IODevice or ExternalTextDocument, depending on the kind of file.
    ''' </summary>
    Public Function StampComments(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

        Dim TCresult As New clsTestCases.sResult
        Dim s As String
        Dim isDeviceFile As Boolean
        Dim StampPath As String

        s = "test case : ""Comments in and after Stamp element"" : "

        ' A loaded standard definition is taken to mean a device file. Otherwise the input is
        ' treated as an external text document.
        isDeviceFile = Not IsNothing(D.IODStdDef)
        ' XmlCheckNoCommentsAfterElementStart receives a backslash-separated element path, while
        ' GLC below is given the matching namespaced XPath.
        If isDeviceFile Then StampPath = "IODevice\Stamp" Else StampPath = "ExternalTextDocument\Stamp"

        If Not xlib.XmlCheckNoCommentsAfterElementStart(D.XMLstr, StampPath) Then
            TCresult.myErrors += 1
            TCresult.myErrorsMsg &= vbCrLf & "  "
            If isDeviceFile Then TCresult.myErrorsMsg &= xlib.GLC(D.XMLstr, _
                "/iodd:IODevice/iodd:Stamp") Else TCresult.myErrorsMsg &= _
                xlib.GLC(D.XMLstr, "/iodd:ExternalTextDocument/iodd:Stamp")
            TCresult.myErrorsMsg &= "error : Comments shall " & _
                "not be included in or after the Stamp element."
        End If

        If TCresult.myErrors = 0 And TCresult.myWarnings = 0 Then
            TCresult.myErrorsMsg = s & "ok"
        Else
            If TCresult.myErrors = 0 Then
                TCresult.myWarningsMsg = s & "warnings occured" & TCresult.myWarningsMsg
            Else
                TCresult.myErrorsMsg = s & "errors occured" & TCresult.myErrorsMsg
            End If
        End If

        Return TCresult

    End Function

    ''' <summary>
    ''' Checks the Test section of CommNetworkProfile. Config1 and Config2 are required when ISDU is
    ''' supported, and Config2 then needs an index above 255. Config3 is required when a large
    ''' variable exists, and its testValue must list more than 12 bytes. Config7 event triggers must
    ''' agree with the EventCollection.
    ''' </summary>
    Public Function TestConfig(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

        Dim TCresult As New clsTestCases.sResult
        Dim s As String
        Dim x As Boolean                  'true -> ISDU supported  

        Dim VarRef As clsIODD.s_StdVariableRef
        Dim VarStdIO As clsIODD.s_Variable
        Dim DT As clsIODD.s_Datatype
        Dim vtbl As Boolean
        Dim bitlength As Integer
        Dim TestVal As String
        Dim TestByteCount As Integer
        Dim TestBytePtr As Integer

        s = "test case : ""Test Configuration"" : "

        ' CheckISDU decides whether the ISDU-dependent rules below apply at all.
        x = CheckISDU(D)

        ' An index of 0 is treated as "Config not defined".
        If x And D.IOD.CommNetworkProfile.Test.Config1.index = 0 Then
            TCresult.myErrors += 1
            TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
                "/iodd:IODevice/iodd:CommNetworkProfile/iodd:Test") & _
            "error : with ISDU supported Test/Config1 is mandatory"
        End If

        If x And D.IOD.CommNetworkProfile.Test.Config2.index = 0 Then
            TCresult.myErrors += 1
            TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
                "/iodd:IODevice/iodd:CommNetworkProfile/iodd:Test") & _
            "error : with ISDU supported Test/Config2 is mandatory"
        End If

        ' Index 0 is left out here because the check above already reports a missing Config2.
        ' Indices 1 to 255 give this error.
        If x And (D.IOD.CommNetworkProfile.Test.Config2.index < 256) And _
                 (D.IOD.CommNetworkProfile.Test.Config2.index > 0) Then
            TCresult.myErrors += 1
            TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
                "/iodd:IODevice/iodd:CommNetworkProfile/iodd:Test/iodd:Config2") & _
            "error : Test/Config2 index shall be > 255"
        End If


        ' vtbl becomes True when something requires Config3: a reference to
        ' V_ApplicationSpecificTag, or any variable whose data exceeds 12 bytes.
        vtbl = False

        If x Then

            ' Only the presence of the V_ApplicationSpecificTag reference matters here, not its
            ' size.
            For Each VarRef In D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
                If VarRef.id = "V_ApplicationSpecificTag" Then vtbl = True
            Next VarRef

            If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then

                For Each VarStdIO In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable

                    ' Resolves the variable's datatype reference by id and stores the match in the
                    ' loop variable's Datatype, so the Select below sees the referenced type. If
                    ' several entries share the id, the last one wins. If none matches, Datatype
                    ' keeps its previous content.
                    If VarStdIO.DatatypeRef.datatypeId <> "" Then
                        For Each DT In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                            If VarStdIO.DatatypeRef.datatypeId = DT.id Then
                                VarStdIO.Datatype = DT
                            End If
                        Next DT
                    End If

                    Select Case VarStdIO.Datatype.xsitype
                        ' 96 bits equals 12 bytes, so a record of 97 bits or more requires
                        ' Config3.
                        Case "RecordT" : If VarStdIO.Datatype.bitLength > 96 Then vtbl = True
                        Case "ArrayT"
                            ' Finds the bit length of one array element. String-based elements use
                            ' fixedLength, counted in bytes, times 8.
                            Select Case VarStdIO.Datatype.SimpleDatatype.xsitype
                                Case "BooleanT" : bitlength = 1
                                Case "IntegerT" : bitlength = VarStdIO.Datatype.SimpleDatatype.bitLength
                                Case "UIntegerT" : bitlength = VarStdIO.Datatype.SimpleDatatype.bitLength
                                Case "Float32T" : bitlength = 32
                                Case "StringT" : bitlength = VarStdIO.Datatype.SimpleDatatype.fixedLength * 8 'd21
                                Case "OctetStringT" : bitlength = VarStdIO.Datatype.SimpleDatatype.fixedLength * 8
                                Case "TimeT" : bitlength = 64
                                Case "TimeSpanT" : bitlength = 64
                            End Select
                            ' The total bit count is rounded up to whole bytes. Example: 7
                            ' UIntegerT elements of 16 bits give (112+7)\8 = 14, which is over 12.
                            ' Six of them give (96+7)\8 = 12, which is not. 100 BooleanT elements
                            ' give (100+7)\8 = 13, which is over 12.
                            If (bitlength * VarStdIO.Datatype.count + 7) \ 8 > 12 Then vtbl = True
                        ' fixedLength is already a byte count, so it is compared with 12 directly.
                        Case "StringT" : If VarStdIO.Datatype.fixedLength > 12 Then vtbl = True 'd21
                        Case "OctetStringT" : If VarStdIO.Datatype.fixedLength > 12 Then vtbl = True
                    End Select

                Next VarStdIO

            End If

            ' A missing Config3 is reported only inside the ISDU branch.
            If vtbl And D.IOD.CommNetworkProfile.Test.Config3.index = 0 Then
                TCresult.myErrors += 1
                TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC( _
                    D.XMLstr, _
                    "/iodd:IODevice/iodd:CommNetworkProfile/iodd:Test") & _
                    "error : variable with length > 12 bytes is found. " & _
                    "Test/Config3 shall be defined"
            End If

        End If


        'check Config3/TestValue
        If D.IOD.CommNetworkProfile.Test.Config3.index > 0 Then
            ' This runs whenever Config3 has a nonzero index, whether or not ISDU is supported.
            ' The byte count is the number of commas plus one, so "1,2,...,13" with 12 commas
            ' gives 13 and passes, while 12 values fail. An empty testValue still counts as 1
            ' byte.
            TestVal = D.IOD.CommNetworkProfile.Test.Config3.testValue
            TestByteCount = 1
            For TestBytePtr = 1 To TestVal.Length
                If Mid(TestVal, TestBytePtr, 1) = "," Then TestByteCount += 1
            Next TestBytePtr
            If TestByteCount < 13 Then
                TCresult.myErrors += 1
                TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC( _
                D.XMLstr, _
                "/iodd:IODevice/iodd:CommNetworkProfile/iodd:Test/iodd:Config3", , , "testValue") & _
                "error : testValue of Config3 shall consist of more than 12 bytes"
            End If
        End If


        ' If the device declares any standard or device-specific event but has no Config7
        ' EventTrigger, only a warning is given, since events may be stimulated by hand instead.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.EventCollection.StdEventRef) Or _
                Not IsNothing(D.IOD.ProfileBody.DeviceFunction.EventCollection._Event) Then
            If IsNothing(D.IOD.CommNetworkProfile.Test.Config7.EventTrigger) Then
                TCresult.myWarnings += 1
                TCresult.myWarningsMsg &= vbCrLf & "  " & xlib.GLC( _
                D.XMLstr, _
                "/iodd:IODevice/iodd:CommNetworkProfile/iodd:Test") & _
                "warning : Config7 should be defined, " & _
                "if the events can not be stimulated manually"
            End If
        End If

        ' This is the reverse case: event triggers in Config7 with no events declared at all are
        ' an error.
        If Not IsNothing(D.IOD.CommNetworkProfile.Test.Config7.EventTrigger) Then
            If IsNothing(D.IOD.ProfileBody.DeviceFunction.EventCollection.StdEventRef) And _
                IsNothing(D.IOD.ProfileBody.DeviceFunction.EventCollection._Event) Then
                TCresult.myErrors += 1
                TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC( _
                D.XMLstr, _
                "/iodd:IODevice/iodd:CommNetworkProfile/iodd:Test/iodd:Config7") & _
                "error : All events shall be defined in EventCollection"
            End If
        End If


        ' Unlike the other checks, this one can end with warnings only. In that case the header
        ' goes into myWarningsMsg and myErrorsMsg stays empty.
        If TCresult.myErrors = 0 And TCresult.myWarnings = 0 Then
            TCresult.myErrorsMsg = s & "ok"
        Else
            If TCresult.myErrors = 0 Then
                TCresult.myWarningsMsg = s & "warnings occured" & TCresult.myWarningsMsg
            Else
                TCresult.myErrorsMsg = s & "errors occured" & TCresult.myErrorsMsg
            End If
        End If

        Return TCresult

    End Function


    ''' <summary>
    ''' Cross-checks the SupportedAccessLocks flags against the V_DeviceAccessLocks variable
    ''' reference and its record items. It also checks them against the dataStorage feature, then
    ''' scans the variables for read-write entries included in data storage.
    ''' </summary>
    Public Function Features(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

        Dim TCresult As New clsTestCases.sResult
        Dim s As String
        Dim p As Integer
        Dim q As Boolean
        Dim AccessLocksRef As clsIODD.s_StdVariableRef
        Dim LockVarRef As clsIODD.s_StdVariableRef
        Dim RecordItemRef As clsIODD.s_StdRecordItemRef
        Dim StdVarRef As clsIODD.s_StdVariableRef
        Dim StdVar As clsIODD.s_Variable
        Dim DevVar As clsIODD.s_Variable
        Dim r As Boolean

        s = "test case : ""Features"" : "

        ' p is the number of lock kinds declared as supported, from 0 to 4. Only whether it is
        ' zero matters below.
        p = 0
        If D.IOD.ProfileBody.DeviceFunction.Features.SupportedAccessLocks.dataStorage Then p += 1
        If D.IOD.ProfileBody.DeviceFunction.Features.SupportedAccessLocks.localParameterization Then p += 1
        If D.IOD.ProfileBody.DeviceFunction.Features.SupportedAccessLocks.localUserInterface Then p += 1
        If D.IOD.ProfileBody.DeviceFunction.Features.SupportedAccessLocks.parameter Then p += 1


        ' q records whether V_DeviceAccessLocks is referenced. AccessLocksRef keeps the first such
        ' reference, so its record items can be read.
        q = False
        AccessLocksRef = Nothing
        For Each LockVarRef In D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
            If LockVarRef.id = "V_DeviceAccessLocks" Then
                AccessLocksRef = LockVarRef
                q = True
                Exit For
            End If
        Next LockVarRef

        ' Declared locks without the variable give a single error. With the variable present, each
        ' referenced subindex is checked against its matching flag instead.
        If p > 0 Then
            If Not q Then
                TCresult.myErrors += 1
                TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
                "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:Features/iodd:SupportedAccessLocks") & _
                "error : if DeviceAccessLocks supported, V_DeviceAccessLocks shall be defined"
            Else
                If Not IsNothing(AccessLocksRef.StdRecordItemRef) Then
                    For Each RecordItemRef In AccessLocksRef.StdRecordItemRef
                        ' Mapping used: subindex 1 is parameter, 2 is dataStorage, 3 is
                        ' localParameterization and 4 is localUserInterface. Any other subindex is
                        ' ignored.
                        Select Case RecordItemRef.subindex
                            Case 1
                                If Not D.IOD.ProfileBody.DeviceFunction.Features.SupportedAccessLocks.parameter Then
                                    TCresult.myErrors += 1
                                    TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
                                    "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:Features/iodd:SupportedAccessLocks") & _
                                    "error : with DeviceAccessLocks/@parameter='false' subindex='1' can't be referenced"
                                End If
                            Case 2
                                If Not D.IOD.ProfileBody.DeviceFunction.Features.SupportedAccessLocks.dataStorage Then
                                    TCresult.myErrors += 1
                                    TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
                                    "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:Features/iodd:SupportedAccessLocks") & _
                                    "error : with DeviceAccessLocks/@dataStorage='false' subindex='2' can't be referenced"
                                End If
                            Case 3
                                If Not D.IOD.ProfileBody.DeviceFunction.Features.SupportedAccessLocks.localParameterization Then
                                    TCresult.myErrors += 1
                                    TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
                                    "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:Features/iodd:SupportedAccessLocks") & _
                                    "error : with DeviceAccessLocks/@localParamterization='false' subindex='3' can't be referenced"
                                End If
                            Case 4
                                If Not D.IOD.ProfileBody.DeviceFunction.Features.SupportedAccessLocks.localUserInterface Then
                                    TCresult.myErrors += 1
                                    TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
                                    "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:Features/iodd:SupportedAccessLocks") & _
                                    "error : with DeviceAccessLocks/@localUserInterface='false' subindex='4' can't be referenced"
                                End If
                        End Select
                    Next RecordItemRef
                End If
            End If
        End If

        ' This is the reverse of the check above: the variable is referenced but no lock kind is
        ' declared.
        If q And p = 0 Then
            TCresult.myErrors += 1
            TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
            "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef", "id", "V_DeviceAccessLocks") & _
            "error : if V_DeviceAccessLocks is implemented, Features/SupportedAccessLocks shall be defined"
        End If

        ' With dataStorage set, both this rule and the next apply. One file can therefore get two
        ' errors for the same feature.
        If D.IOD.ProfileBody.DeviceFunction.Features.dataStorage And _
            Not D.IOD.ProfileBody.DeviceFunction.Features.SupportedAccessLocks.dataStorage Then
            TCresult.myErrors += 1
            TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
            "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:Features", "dataStorage", "true") & _
            "error : if dataStorage is supported Features/SupportedAccessLocks/@dataStorage shall be true"
        End If

        If D.IOD.ProfileBody.DeviceFunction.Features.dataStorage And Not q Then
            TCresult.myErrors += 1
            TCresult.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, _
            "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:Features", "dataStorage", "true") & _
            "error : if dataStorage is supported V_DeviceAccessLocks shall be defined"
        End If

        ' r becomes True if any referenced standard variable with index above 1 is read-write and
        ' not excluded from data storage. Access rights and index come from the matching entry in
        ' D.IODStdDef, while the exclusion flag comes from the reference.
        r = False
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
            For Each StdVarRef In D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
                For Each StdVar In D.IODStdDef.VariableCollection.Variable
                    If StdVar.id = StdVarRef.id And StdVar.index > 1 And StdVar.accessRights = "rw" And Not StdVarRef.excludedFromDataStorage Then
                        r = True
                    End If
                Next StdVar
            Next StdVarRef
        End If

        ' Device-specific variables carry their own access rights, so only "rw" and the exclusion
        ' flag decide whether r is set.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For Each DevVar In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                If DevVar.accessRights = "rw" And Not DevVar.excludedFromDataStorage Then
                    r = True
                End If
            Next DevVar
        End If


        ' This uses the same summary rule as the other checks. Nothing in this check adds
        ' warnings, so the result is either "ok" or "errors occured".
        If TCresult.myErrors = 0 And TCresult.myWarnings = 0 Then
            TCresult.myErrorsMsg = s & "ok"
        Else
            If TCresult.myErrors = 0 Then
                TCresult.myWarningsMsg = s & "warnings occured" & TCresult.myWarningsMsg
            Else
                TCresult.myErrorsMsg = s & "errors occured" & TCresult.myErrorsMsg
            End If
        End If

        Return TCresult

    End Function


#End Region 'testfälle

End Class
