' Reads an XML hand-off file into a tree of plain objects (invocation interface, subsystems,
' devices, modules, submodules) and decodes hex record data into bytes. Set StoreTPF and
' DebugTPFPath before calling TPF_Read if a copy of the input should be kept. TPF_Read fills IIF
' through xLib path lookups, sorts each device's modules by slot and then deletes the input.
' EngineeringTool only gives a useful answer after a read, because it inspects the DisplayNameES
' value that the read stores.
Imports IOLDT_C.modCommon
Imports IOLDT_C
Imports IOLDT_DC.ClsConstDeclarations

Public Class ClsTPF
    Public Const c_Buscategory_DP = "036D1499-387B-11D4-86E1-00E0987270B9"
    Public Const c_Buscategory_PN = "DFC98364-DAB8-493B-BB92-23B3F92FEBCD"

    ''' <summary>
    ''' When True, TPF_Read copies its input into vDebugTPFPath and keeps that copy instead of
    ''' deleting it.
    ''' </summary>
    Private vStoreTPF As Boolean = False
    Private vDebugTPFPath As String = ""

    ''' <summary>
    ''' Holds the result of the last TPF_Read on this instance. The arrays are rebuilt on each read,
    ''' but the two feature flags are only ever set to True, so a flag stays True on later reads of
    ''' files that lack the feature.
    ''' </summary>
    Public IIF As New clsInvocationInterface

    Public Class clsInvocationInterface
        Public xmlns As String = "" : Public xmlns_xsi As String = "" : Public xmlns_prim As String = "" : Public xsi_schemaLocation As String = ""

        Public DocumentInfoVersion As String = ""

        Public CC_Name As String = "" : Public CC_CsSupportsRouting As Boolean = False '// only P1-V1.0
        Public CsSupportsStandAloneMode As Boolean = False '// only P1-V1.0

        Public CurrentLanguage As String = "" : Public SelectedEntryPoint As String = "" : Public CommServerProgID As String = "" : Public DisplayNameES As String = "" : Public ProjectRelatedPath As String = "" : Public PlcID As String = "" : Public PlcName As String = "" : Public CS_SchemaPath As String = "" '// only P1-V2.0

        ''' <summary>
        ''' A bound of -1 makes a zero-length array, so callers can loop over it before any read
        ''' without checking for Nothing.
        ''' </summary>
        Public SubsystemItem(-1) As clsSubsystemItem
    End Class
    Public Class clsSubsystemItem
        Public ID As String = "" : Public Name As String = "" : Public BusCategory As String = ""

        Public DeviceItem(-1) As clsDeviceItem
    End Class
    Public Class clsDeviceItem
        Public Name As String = "" : Public DeviceReference As String = "" : Public DeviceCommReference As String = "" : Public IsSelected As Boolean = False : Public IdentNumber As String = "" : Public VendorID As String = "" : Public UsedConfigFile As String = "" : Public Bitmap As String = "" '// only P1-V2.0
        Public PrmTelegram As String = "" : Public ConfigTelegram As String = "" : Public UserComment As String = "" '// only P1-V1.0

        ''' <summary>
        ''' TPF_Read stores both the IPAddress parameter and the BusAddress parameter here, so
        ''' whichever of the two comes later in the parameter list wins.
        ''' </summary>
        Public IPAddress As String = "" : Public SubnetMask As String = "" : Public DeviceNumber As Integer = 0 '// P1-V1.0/P1-V2.0 as DeviceNumber, P1-V2.1 as StationNumber
        Public NameOfStation As String = "" '// P2-V1.0
        Public ObjectUUID_LocalIndex As String = "" '// P2-V1.0
        Public DefaultGateway As String = "" '// P2-V2.0
        Public StationNumber As String = ""

        Public ModuleItem(-1) As clsModuleItem
    End Class

    Public Class clsModuleItem
        ''' <summary>
        ''' Slot is the sort key TPF_Read uses to reorder a device's modules. RecordDataObject gets
        ''' one entry for each RecordDataObject parameter, in document order.
        ''' </summary>
        Public Name As String = "" : Public ModuleReference As String = "" : Public IsSelected As Boolean = False : Public IdentNumber As String = "" : Public Slot As Integer = 0 : Public API As Integer = 0 : Public RecordDataObject(-1) As clsRecordDataObject : Public UserComment As String = ""

        Public GSDinfo As clsBaseGSD.s_Module

        Public SubmoduleItem(-1) As clsSubmoduleItem
    End Class
    Public Class clsSubmoduleItem
        Public Name As String = "" : Public SubmoduleReference As String = "" : Public IsSelected As Boolean = False : Public IdentNumber As String = "" : Public Subslot As Integer = 0 : Public API As Integer = 0 : Public RecordDataObject(-1) As clsRecordDataObject : Public UserComment As String = ""
    End Class

    Public Class clsRecordDataObject
        Public Data() As Byte = {}
        ''' <summary>
        ''' Appends to Data rather than replacing it, taking two hex characters per byte from the
        ''' left. For example, "0A1F" adds &amp;H0A and then &amp;H1F. With an odd length, the last
        ''' single character becomes a byte of its own, so "ABC" gives &amp;HAB and &amp;H0C. A pair
        ''' that is not hex reads as 0.
        ''' </summary>
        Public Sub GetData(ByVal HexString As String)
            Do While HexString.Length > 0
                ' Setting the upper bound to the old length grows the array by exactly one slot
                ' while keeping the existing bytes.
                ReDim Preserve Me.Data(Me.Data.Length)
                Me.Data(Me.Data.Length - 1) = Val("&H" & Mid(HexString, 1, 2))
                HexString = Mid(HexString, 3)
            Loop
        End Sub
    End Class
    Public Enum eEngineeringTool
        Standard = 0
        STEP7 = 1
        TIAPortal = 2
    End Enum
    ''' <summary>
    ''' Returns "" on success and a message only when the file is missing. Read or parse failures
    ''' from the file system or xLib are not caught and reach the caller. Paths given to xLib are
    ''' element names joined by backslashes, with "(n)" selecting the nth sibling.
    ''' </summary>
    Public Function TPF_Read(ByVal TPF_File As String) As String
        Dim TPF As String, SubPath As String

        Dim subEntries As Integer, i As Integer, j As Integer, ListPath As String, NumberOfEntries As Integer
        Dim k As Integer, l As Integer, m As Integer, n As Integer, NumberOfParams As Integer
        Dim Num As Integer
        Dim a As Integer

        ' Returns before IIF is touched, so the previous result stays in place.
        If Not My.Computer.FileSystem.FileExists(TPF_File) Then TPF_Read = "TPF File not found" : Exit Function

        If Me.StoreTPF Then
            Try
                ' Skips the copy when the input already is the file in the debug folder, which
                ' would otherwise be copied onto itself. Copy errors are swallowed, so parsing
                ' goes ahead even if the debug copy fails.
                If Not TPF_File = Me.vDebugTPFPath & "\" & IOLDT_C.modCommon.GetFile(TPF_File) Then
                    My.Computer.FileSystem.CopyFile(TPF_File, Me.vDebugTPFPath & "\" & IOLDT_C.modCommon.GetFile(TPF_File), True)
                End If
            Catch ex As Exception

            End Try
        End If

        TPF = My.Computer.FileSystem.ReadAllText(TPF_File)
        SubPath = "InvocationInterface"
        Me.IIF.xmlns = xLib.XmlGetValue(TPF, SubPath, "xmlns")
        Me.IIF.xmlns_xsi = xLib.XmlGetValue(TPF, SubPath, "xmlns:xsi")
        Me.IIF.xmlns_prim = xLib.XmlGetValue(TPF, SubPath, "xmlns:prim")
        Me.IIF.xsi_schemaLocation = xLib.XmlGetValue(TPF, SubPath, "xsi:schemaLocation")

        SubPath = "InvocationInterface\prim:DocumentInfo"
        Me.IIF.DocumentInfoVersion = xLib.XmlGetValue(TPF, SubPath, "Version")

        SubPath = "InvocationInterface\ConformanceClass"
        Me.IIF.CC_Name = xLib.XmlGetValue(TPF, SubPath, "Name")
        SubPath = "InvocationInterface\ConformanceClass\OptionalFeature"
        ' Only the listed feature names are recognised. Any other OptionalFeature is ignored.
        NumberOfEntries = xLib.XmlGetNumberOfElements(TPF, SubPath)

        For j = 0 To NumberOfEntries - 1
            Select Case xLib.XmlGetValue(TPF, SubPath & "(" & j & ")", "Name")
                Case "CsSupportsStandAloneMode"
                    Me.IIF.CsSupportsStandAloneMode = True
                Case "CsSupportsRouting"
                    Me.IIF.CC_CsSupportsRouting = True
            End Select
        Next

        SubPath = "InvocationInterface\General"
        Me.IIF.CurrentLanguage = xLib.XmlGetValue(TPF, SubPath, "CurrentLanguage")
        Me.IIF.SelectedEntryPoint = xLib.XmlGetValue(TPF, SubPath, "SelectedEntryPoint")
        Me.IIF.CommServerProgID = xLib.XmlGetValue(TPF, SubPath, "CommServer-ProgID")
        Me.IIF.DisplayNameES = xLib.XmlGetValue(TPF, SubPath, "DisplayNameES")
        Me.IIF.ProjectRelatedPath = xLib.XmlGetValue(TPF, SubPath, "ProjectRelatedPath")
        Me.IIF.PlcID = xLib.XmlGetValue(TPF, SubPath, "PlcID")
        Me.IIF.PlcName = xLib.XmlGetValue(TPF, SubPath, "PlcName")
        Me.IIF.CS_SchemaPath = xLib.XmlGetValue(TPF, SubPath, "SchemaPath")


        SubPath = "InvocationInterface\SubsystemList\SubsystemItem"

        subEntries = xLib.XmlGetNumberOfElements(TPF, SubPath)
        ' With zero entries the bounds become 0 To -1, an empty array. Subsystems from an earlier
        ' read are discarded.
        ReDim Me.IIF.SubsystemItem(0 To subEntries - 1)

        For i = 0 To subEntries - 1
            Me.IIF.SubsystemItem(i) = New clsSubsystemItem
            ' SubPath must be reset on every pass because the parameter and module loops below
            ' reuse the same variable for their own paths.
            SubPath = "InvocationInterface\SubsystemList\SubsystemItem"

            Me.IIF.SubsystemItem(i).ID = xLib.XmlGetValue(TPF, SubPath & "(" & i & ")", "ID")
            Me.IIF.SubsystemItem(i).Name = xLib.XmlGetValue(TPF, SubPath & "(" & i & ")", "Name")
            Me.IIF.SubsystemItem(i).BusCategory = xLib.XmlGetValue(TPF, SubPath & "(" & i & ")", "BusCategory")

            ListPath = SubPath & "(" & i & ")\DeviceList\DeviceItem"
            NumberOfEntries = xLib.XmlGetNumberOfElements(TPF, ListPath)
            ' Device arrays are sized per subsystem. An empty DeviceList gives an empty array
            ' rather than Nothing.
            ReDim Me.IIF.SubsystemItem(i).DeviceItem(0 To NumberOfEntries - 1)
            For j = 0 To NumberOfEntries - 1
                Me.IIF.SubsystemItem(i).DeviceItem(j) = New clsDeviceItem
                ' ListPath is rebuilt on every pass because the module loop of the previous device
                ' overwrote it with a module parameter or submodule path.
                ListPath = "InvocationInterface\SubsystemList\SubsystemItem" & "(" & i & ")\DeviceList\DeviceItem"
                Me.IIF.SubsystemItem(i).DeviceItem(j).Name = xLib.XmlGetValue(TPF, ListPath & "(" & j & ")", "Name")
                ' Only the exact lowercase text "true" counts as selected. "True", "1" or a
                ' missing attribute all give False.
                Me.IIF.SubsystemItem(i).DeviceItem(j).IsSelected = (xLib.XmlGetValue(TPF, ListPath & "(" & j & ")", "IsSelected") = "true")
                Me.IIF.SubsystemItem(i).DeviceItem(j).DeviceReference = xLib.XmlGetValue(TPF, ListPath & "(" & j & ")", "DeviceReference")
                Me.IIF.SubsystemItem(i).DeviceItem(j).DeviceCommReference = xLib.XmlGetValue(TPF, ListPath & "(" & j & ")", "DeviceCommReference")

                SubPath = ListPath & "(" & j & ")\ParameterList\ParameterItem"
                NumberOfParams = xLib.XmlGetNumberOfElements(TPF, SubPath)
                ' Parameter names not listed below are ignored. If a name appears twice, the later
                ' value overwrites the earlier one.
                For m = 0 To NumberOfParams - 1
                    Select Case xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Name")
                        Case "VendorID"
                            Me.IIF.SubsystemItem(i).DeviceItem(j).VendorID = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")

                        Case "NameOfStation"
                            Me.IIF.SubsystemItem(i).DeviceItem(j).NameOfStation = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")
                        Case "ObjectUUID_LocalIndex"
                            Me.IIF.SubsystemItem(i).DeviceItem(j).ObjectUUID_LocalIndex = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")
                        Case "IdentNumber"
                            Me.IIF.SubsystemItem(i).DeviceItem(j).IdentNumber = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")

                        Case "IPAddress"
                            Me.IIF.SubsystemItem(i).DeviceItem(j).IPAddress = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")
                        Case "SubnetMask"
                            Me.IIF.SubsystemItem(i).DeviceItem(j).SubnetMask = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")
                        Case "DefaultGateway"
                            Me.IIF.SubsystemItem(i).DeviceItem(j).DefaultGateway = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")

                        Case "UsedConfigFile"
                            Me.IIF.SubsystemItem(i).DeviceItem(j).UsedConfigFile = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")
                        Case "Prm-Telegram"
                            Me.IIF.SubsystemItem(i).DeviceItem(j).PrmTelegram = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")
                        ' BusAddress shares the IPAddress field, so one field carries either
                        ' address form.
                        Case "BusAddress"
                            Me.IIF.SubsystemItem(i).DeviceItem(j).IPAddress = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")
                    End Select
                Next

                SubPath = ListPath & "(" & j & ")\ModuleList\ModuleItem"
                NumberOfEntries = xLib.XmlGetNumberOfElements(TPF, SubPath)
                ReDim Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(0 To NumberOfEntries - 1)
                For k = 0 To NumberOfEntries - 1
                    Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k) = New clsModuleItem
                    ' SubPath is rebuilt because the submodule loop of the previous module set it
                    ' to a submodule parameter path.
                    SubPath = "InvocationInterface\SubsystemList\SubsystemItem" & "(" & i & ")\DeviceList\DeviceItem" & "(" & j & ")\ModuleList\ModuleItem"
                    Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).Name = xLib.XmlGetValue(TPF, SubPath & "(" & k & ")", "Name")
                    Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).IsSelected = (xLib.XmlGetValue(TPF, SubPath & "(" & k & ")", "IsSelected") = "true")
                    Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).ModuleReference = xLib.XmlGetValue(TPF, SubPath & "(" & k & ")", "ModuleReference")

                    ListPath = SubPath & "(" & k & ")\ParameterList\ParameterItem"
                    NumberOfParams = xLib.XmlGetNumberOfElements(TPF, ListPath)
                    For l = 0 To NumberOfParams - 1
                        Select Case xLib.XmlGetValue(TPF, ListPath & "(" & l & ")", "Name")
                            Case "IdentNumber"
                                Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).IdentNumber = xLib.XmlGetValue(TPF, ListPath & "(" & l & ")", "Value")
                            Case "Slot"
                                ' Val reads the leading number of the text, so a missing or
                                ' non-numeric value leaves Slot at 0.
                                Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).Slot = Val(xLib.XmlGetValue(TPF, ListPath & "(" & l & ")", "Value"))
                            Case "API"
                                Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).API = Val(xLib.XmlGetValue(TPF, ListPath & "(" & l & ")", "Value"))
                            Case "RecordDataObject"
                                ' Each RecordDataObject parameter adds one object, so a module
                                ' with three such parameters ends up with three byte arrays in
                                ' document order.
                                With Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k)
                                    Num = .RecordDataObject.Length
                                    ReDim Preserve .RecordDataObject(Num)
                                    .RecordDataObject(Num) = New clsRecordDataObject
                                    .RecordDataObject(Num).GetData(xLib.XmlGetValue(TPF, ListPath & "(" & l & ")", "Value"))
                                End With
                        End Select
                    Next

                    ' ListPath is switched from the module parameter path to the submodule list.
                    ' Its parameter path is not used again for this module.
                    ListPath = SubPath & "(" & k & ")\SubmoduleList\SubmoduleItem"
                    NumberOfEntries = xLib.XmlGetNumberOfElements(TPF, ListPath)
                    ReDim Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).SubmoduleItem(0 To NumberOfEntries - 1)
                    For n = 0 To NumberOfEntries - 1
                        Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).SubmoduleItem(n) = New clsSubmoduleItem
                        Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).SubmoduleItem(n).Name = xLib.XmlGetValue(TPF, ListPath & "(" & n & ")", "Name")
                        Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).SubmoduleItem(n).IsSelected = (xLib.XmlGetValue(TPF, ListPath & "(" & n & ")", "IsSelected") = "true")
                        Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).SubmoduleItem(n).SubmoduleReference = xLib.XmlGetValue(TPF, ListPath & "(" & n & ")", "SubmoduleReference")
                        ' SubPath is reused here for the submodule parameter path. This is why the
                        ' module path is recomputed at the top of the module loop.
                        SubPath = ListPath & "(" & n & ")\ParameterList\ParameterItem"
                        NumberOfParams = xLib.XmlGetNumberOfElements(TPF, SubPath)
                        For m = 0 To NumberOfParams - 1
                            Select Case xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Name")
                                Case "Subslot"
                                    Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).SubmoduleItem(n).Subslot = Val(xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value"))
                                Case "IdentNumber"
                                    Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).SubmoduleItem(n).IdentNumber = xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value")
                                Case "API"
                                    Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).SubmoduleItem(n).API = Val(xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value"))
                                Case "RecordDataObject"
                                    With Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(k).SubmoduleItem(n)
                                        ' Appends the same way as for modules: the current length
                                        ' becomes the new index after the array grows by one.
                                        Num = .RecordDataObject.Length
                                        ReDim Preserve .RecordDataObject(Num)
                                        .RecordDataObject(Num) = New clsRecordDataObject
                                        .RecordDataObject(Num).GetData(xLib.XmlGetValue(TPF, SubPath & "(" & m & ")", "Value"))
                                    End With
                            End Select
                        Next
                    Next
                Next


                ' Copies each module's slot number into a key array so the modules can be
                ' reordered by slot.
                Dim Slot() As Integer
                ReDim Slot(Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem.Length - 1)
                For a = 0 To Slot.Length - 1
                    Slot(a) = Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem(a).Slot
                Next
                ' Sorts the modules to match the ascending keys. For example, slots 3, 1, 2 give
                ' modules in the order of slots 1, 2, 3. Modules without a Slot parameter have 0
                ' and move to the front. Array.Sort is not stable, so modules with equal slots may
                ' change order. Submodules are left in file order.
                Array.Sort(Slot, Me.IIF.SubsystemItem(i).DeviceItem(j).ModuleItem)
            Next
        Next

        ' The hand-off file is deleted once parsed, so a second call with the same path returns
        ' "TPF File not found". Delete errors are ignored. The StoreTPF copy survives, also when it
        ' is the file read.
        Try
            If Not (Me.StoreTPF And TPF_File = Me.vDebugTPFPath & "\" & IOLDT_C.modCommon.GetFile(TPF_File)) Then Kill(TPF_File)
        Catch ex As Exception

        End Try
        ' An empty string signals success to the caller.
        Return ""
    End Function

    ''' <summary>
    ''' Read by TPF_Read both before the copy and before the delete, so it must be set before the
    ''' call.
    ''' </summary>
    Public Property StoreTPF() As Boolean
        Get
            Return Me.vStoreTPF
        End Get
        Set(ByVal value As Boolean)
            Me.vStoreTPF = value
        End Set
    End Property

    ''' <summary>
    ''' Must be given without a trailing backslash, because TPF_Read appends "\" and the file name
    ''' itself. That built path is compared with the input path to decide whether to copy and
    ''' whether to delete.
    ''' </summary>
    Public Property DebugTPFPath As String
        Get
            Return Me.vDebugTPFPath
        End Get
        Set(ByVal value As String)
            Me.vDebugTPFPath = value
        End Set
    End Property

    ''' <summary>
    ''' Derived from DisplayNameES by substring search, with "TIA" checked first. A name containing
    ''' both "TIA" and "STEP" therefore gives TIAPortal. Before any read, the empty name gives
    ''' Standard.
    ''' </summary>
    Public ReadOnly Property EngineeringTool() As eEngineeringTool
        Get
            If InStr(Me.IIF.DisplayNameES, "TIA") > 0 Then Return eEngineeringTool.TIAPortal
            If InStr(Me.IIF.DisplayNameES, "STEP") > 0 Then Return eEngineeringTool.STEP7
            Return eEngineeringTool.Standard
        End Get
    End Property
End Class
