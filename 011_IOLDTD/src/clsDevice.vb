' Holds the runtime state of one device on a master port: a value instance per variable of its
' device type, process data input and output instances, and the settings a user interface works
' with (role, language, write mode, selected variant). Without a device type, only the generic
' identity is kept, and most lookups return Nothing. Transfer lists start in
' GetVariableListForTransfer. It walks the current role's menus through GetVarReferences,
' GetVarRef and GetMenu, filters each reference with GetVariableForTransfer and compacts the
' result with ClearVarList. Download, WriteChanged and the uploads hand a list type to the
' up/download helper created with this device. Progress, parameter changes and write mode changes
' reach the caller only through the delegates set on the CB properties.
Partial Public Class clsDevice
    Implements Device_Interface

    ''' <summary>
    ''' Position in the device type's DeviceVariantCollection; every Variant property and
    ''' VariantConnection read the entry at this position.
    ''' </summary>
    Private SelectedVariantIndex As Integer = 0

    Private vDCI As Device_Comm_Interface
    Private DT As IOLDT_DC.clsDeviceType
    Private GDT As Device_Interface.clsGenericDevice
    ''' <summary>
    ''' One instance per variable. When the device has more than one process data set, variables 40
    ''' and 41 take one consecutive instance per set; the constructor builds them that way and
    ''' VariableInstance relies on it.
    ''' </summary>
    Private VariableInstances() As clsVariableInstance
    ''' <summary>
    ''' Replaced by the ActivePDIndex setter whenever the active process data set changes, so an
    ''' instance obtained earlier is then no longer the one the property returns.
    ''' </summary>
    Private vProcessDataInputInstance As clsVariableInstance
    Private vProcessDataOutputInstance As clsVariableInstance
    Private vUserRole As Device_Interface.eUserRole = Device_Interface.eUserRole.SpecialistRole
    Private vLanguage As String
    Private vMyMaster As Device_Interface.clsMyMaster
    Private vIODI As IOLDT_IODI.iIODI
    Private vIODI_direct As IOLDT_IODI.iIODI_direct
    Private vStdEventCollection() As IOLDT_DC.clsDeviceType.clsEvent
    Private vStdErrorCollection() As IOLDT_DC.clsDeviceType.clsErrorType
    ''' <summary>
    ''' Created here and handed out through EventQueue; nothing in this class adds to it or reads
    ''' from it.
    ''' </summary>
    Private vEventQueue As New Queue(Of IOLDT_CI.CI.clsEvent)
    Private vSelected As Boolean = False
    ''' <summary>
    ''' Selects which process data set's copy of variables 40 and 41 VariableInstance returns, and
    ''' which set the process data instances were last built for.
    ''' </summary>
    Private vActivePDIndex As Integer = 0
    Private vMenuCollapseStates As New Device_Interface.clsMenuCollapseStates
    Private vWriteMode As Device_Interface.eWriteMode = Device_Interface.eWriteMode.block
    ''' <summary>
    ''' Built in a field initializer with this device and Progress, so progress reported by the
    ''' helper is forwarded to the CBProgressValue delegate.
    ''' </summary>
    Private UDL As New clsUpDownload(Me, AddressOf Progress)

    ''' <summary>
    ''' Stores the arguments and builds value instances only when a device type is given. For a
    ''' generic device, VariableInstances stays Nothing, which is why VariableInstance and
    ''' ResetToFactorySettings test DT before looping over it. Both IODI objects are created in
    ''' either case.
    ''' </summary>
    Public Sub New( _
      ByRef newDT As IOLDT_DC.clsDeviceType, _
      ByVal newGDT As Device_Interface.clsGenericDevice, _
      ByVal pSelectedVariantIndex As Integer, _
      ByRef pDCI As Device_Comm_Interface, _
      ByVal pUserRole As Device_Interface.eUserRole, _
      ByVal pLanguage As String, _
      ByVal pMyMaster As Device_Interface.clsMyMaster, _
      ByRef pStdEventCollection() As IOLDT_DC.clsDeviceType.clsEvent, _
      ByRef pStdErrorCollection() As IOLDT_DC.clsDeviceType.clsErrorType)
        DT = newDT
        GDT = newGDT
        vUserRole = pUserRole
        vLanguage = pLanguage
        vMyMaster = pMyMaster
        vStdEventCollection = pStdEventCollection
        vStdErrorCollection = pStdErrorCollection
        SelectedVariantIndex = pSelectedVariantIndex
        vDCI = pDCI

        If Not IsNothing(DT) Then 'Variablen initialisieren, wenn ein Geraet vorhanden ist
            ' One slot per variable to start with; the split process data variables grow the array
            ' below, and actIdx tracks the next free slot.
            ReDim VariableInstances(DT.ProfileBody.DeviceFunction.VariableCollection.Length - 1) 'eine Variable haben DT.ProfileBody.DeviceFunction.VariableCollection(i)
            Dim actIdx As Integer = 0
            For i As Integer = 0 To DT.ProfileBody.DeviceFunction.VariableCollection.Length - 1
                ' Variables 40 and 41 are split only when there are several process data sets;
                ' with one set, they take the single slot like any other variable.
                If ( _
                  DT.ProfileBody.DeviceFunction.VariableCollection(i).index = 40 Or _
                  DT.ProfileBody.DeviceFunction.VariableCollection(i).index = 41 _
                ) And _
                DT.ProfileBody.DeviceFunction.ProcessDataCollection.Length > 1 Then 'Inputs an 2. Position bringen, wenn mehrere Inputs und Outputs existieren
                    ' ActivePDIndex is set to each set number before the copy for that set is
                    ' created; the setter also sets DeviceType.ActivePDIndex. Afterwards the
                    ' previous index is restored.
                    Dim keepActPDIndex As Integer = ActivePDIndex
                    ' Grows by the number of sets minus one, because one slot was already reserved
                    ' for this variable. Example: 5 variables, 3 sets, with both 40 and 41
                    ' present: 5 slots, then 7, then 9.
                    ReDim Preserve VariableInstances(VariableInstances.Length - 1 + DT.ProfileBody.DeviceFunction.ProcessDataCollection.Length - 1)
                    For j As Integer = 0 To DT.ProfileBody.DeviceFunction.ProcessDataCollection.Length - 1
                        ActivePDIndex = j
                        VariableInstances(actIdx) = New clsVariableInstance(DT.ProfileBody.DeviceFunction.VariableCollection(i))
                        actIdx += 1
                    Next
                    ActivePDIndex = keepActPDIndex
                Else
                    VariableInstances(actIdx) = New clsVariableInstance(DT.ProfileBody.DeviceFunction.VariableCollection(i))
                    actIdx += 1
                End If
            Next i

            ' Built after the loop, so they belong to the set that was active before construction.
            vProcessDataInputInstance = New clsVariableInstance(DT.ProfileBody.DeviceFunction.ProcessDataInputs)
            vProcessDataOutputInstance = New clsVariableInstance(DT.ProfileBody.DeviceFunction.ProcessDataOutputs)
        End If
        ' vIODI reports through ParameterChanged. vIODI_direct is given Nothing instead of a
        ' callback, so ParameterChanged is not passed to it.
        vIODI = New clsIODI(Me, AddressOf ParameterChanged)
        vIODI_direct = New clsIODI(Me, Nothing)
    End Sub

    Public Property Selected() As Boolean Implements Device_Interface.Selected
        Get
            Return vSelected
        End Get
        Set(ByVal value As Boolean)
            vSelected = value
        End Set
    End Property

    Public ReadOnly Property DCI() As Device_Comm_Interface Implements Device_Interface.DCI
        Get
            Return vDCI
        End Get
    End Property

    Public ReadOnly Property ProjectId() As String Implements Device_Interface.ProjectId
        Get
            ' The port number is zero-padded to three characters. Example: project id "X" and port
            ' 7 give "X_P007".
            Return MyMaster.ProjectId & "_P" & Right("000" & MyMaster.PortId.ToString, 3)
        End Get
    End Property

    Public ReadOnly Property DeviceType() As IOLDT_DC.clsDeviceType Implements Device_Interface.DeviceType
        Get
            Return DT
        End Get
    End Property

    Public ReadOnly Property GenericDevice() As Device_Interface.clsGenericDevice Implements Device_Interface.GenericDevice
        Get
            Return GDT
        End Get
    End Property

    Public ReadOnly Property StdEventCollection() As IOLDT_DC.clsDeviceType.clsEvent() Implements Device_Interface.StdEventCollection
        Get
            Return vStdEventCollection
        End Get
    End Property

    Public ReadOnly Property StdErrorCollection() As IOLDT_DC.clsDeviceType.clsErrorType() Implements Device_Interface.StdErrorCollection
        Get
            Return vStdErrorCollection
        End Get
    End Property

    ''' <summary>
    ''' Looks first in the standard error list, then asks the device type, and only without a device
    ''' type falls back to the code as a decimal string.
    ''' </summary>
    Public Function GetErrorText(ByVal ErrorCode As UInt32) As String Implements Device_Interface.GetErrorText
        If Not IsNothing(StdErrorCollection) Then
            For i As Integer = 0 To StdErrorCollection.Length - 1
                ' A standard entry matches when its additional code plus &H8000 equals the code.
                ' Example: additional code 17 matches ErrorCode &H8011 (32785).
                If CLng(StdErrorCollection(i).additionalCode) + &H8000 = ErrorCode Then
                    Return StdErrorCollection(i).Name & " : " & StdErrorCollection(i).Description
                End If
            Next i
        End If
        If Not IsNothing(DeviceType) Then
            ' With a device type present, its answer is returned as it is, so the fallback below
            ' is reached only when DT is Nothing.
            Return DeviceType.ProfileBody.DeviceFunction.GetErrorText(ErrorCode)
        End If
        Return ErrorCode.ToString
    End Function

    Public ReadOnly Property EventQueue() As Queue(Of IOLDT_CI.CI.clsEvent) Implements Device_Interface.EventQueue
        Get
            Return vEventQueue
        End Get
    End Property

    ''' <summary>
    ''' The index matters only for ISDU variables; the process data instances are the same whatever
    ''' index is passed.
    ''' </summary>
    Public ReadOnly Property Instance(ByVal index As Integer, ByVal varType As IOLDT_DC.clsDeviceType.eVarType) As clsVariableInstance
        Get
            Select Case varType
                Case IOLDT_DC.clsDeviceType.eVarType.ISDU
                    Return VariableInstance(index)
                Case IOLDT_DC.clsDeviceType.eVarType.Inputs
                    Return ProcessDataInputInstance
                Case IOLDT_DC.clsDeviceType.eVarType.Outputs
                    Return ProcessDataOutputInstance
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a generic device or an unknown index.
    ''' </summary>
    Public ReadOnly Property VariableInstance(ByVal index As Integer) As clsVariableInstance Implements Device_Interface.VariableInstance
        Get
            If Not IsNothing(DT) Then
                For i As Integer = 0 To VariableInstances.Length - 1
                    ' The first instance with the index is the copy for set 0. For 40 and 41 with
                    ' several sets, the active set's copy lies ActivePDIndex slots further.
                    ' Example: copies of 40 at slots 3, 4 and 5 with ActivePDIndex 2 return slot
                    ' 5.
                    If VariableInstances(i).varType.index = index Then
                        If (index = 40 Or index = 41) And _
                        DT.ProfileBody.DeviceFunction.ProcessDataCollection.Length > 1 Then
                            Return VariableInstances(i + ActivePDIndex)
                        Else
                            Return VariableInstances(i)
                        End If
                    End If
                Next i
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Works in two passes. The first checks every item and returns False before anything is
    ''' written if one is invalid; the second writes them all. A Nothing array counts as success.
    ''' </summary>
    Public Function PutRWVariableInstanceItemValues(ByRef VariableInstanceItemValues() As clsVariableInstanceItemValue) As Boolean Implements Device_Interface.PutRWVariableInstanceItemValues
        If IsNothing(VariableInstanceItemValues) Then
            Return True
        End If

        Dim found As Boolean
        For i As Integer = 0 To VariableInstanceItemValues.Length - 1
            found = False
            For vicnt As Integer = 0 To VariableInstances.Length - 1
                If VariableInstanceItemValues(i).index = VariableInstances(vicnt).varType.index Then
                    ' A subindex above 0 is only valid for an array or record variable whose
                    ' record items include that subindex. A matching index of any other type fails
                    ' the whole call at once.
                    If VariableInstanceItemValues(i).subindex > 0 Then
                        If VariableInstances(vicnt).varType.Datatype.ComplexDataTypeT = IOLDT_DC.clsDeviceType.eComplexDataType.ArrayT Or _
                           VariableInstances(vicnt).varType.Datatype.ComplexDataTypeT = IOLDT_DC.clsDeviceType.eComplexDataType.RecordT Then
                            'Record
                            For j As Integer = 0 To VariableInstances(vicnt).varType.Datatype.RecordItem.Length - 1
                                If VariableInstanceItemValues(i).subindex = VariableInstances(vicnt).varType.Datatype.RecordItem(j).subindex Then
                                    found = True
                                    Exit For
                                End If
                            Next j
                        Else
                            Return False
                        End If
                    Else
                        'Datentyp einfach; einfacher Zugriff
                        found = True
                        Exit For
                    End If
                End If
            Next vicnt
            ' The item matched no variable, or no record item of a variable with its index.
            If Not found Then
                Return False
            End If
        Next i

        ' Every item is known to be valid at this point, so each write finds its target.
        For i As Integer = 0 To VariableInstanceItemValues.Length - 1
            For vicnt As Integer = 0 To VariableInstances.Length - 1
                If VariableInstanceItemValues(i).index = VariableInstances(vicnt).varType.index Then
                    If VariableInstanceItemValues(i).subindex > 0 Then
                        'Record
                        For item As Integer = 1 To VariableInstances(vicnt).varType.Datatype.RecordItem.Length
                            If VariableInstanceItemValues(i).subindex = VariableInstances(vicnt).Value.InstanceItemValues(item).subindex Then
                                ' The write goes through VariableInstance, so for 40 and 41 with
                                ' several sets the active set's copy receives the value, whichever
                                ' copy matched the index.
                                VariableInstance(VariableInstanceItemValues(i).index).Value.InstanceItemValues(item).State = VariableInstanceItemValues(i).State
                                VariableInstance(VariableInstanceItemValues(i).index).Value.InstanceItemValues(item).Value = VariableInstanceItemValues(i).Value
                                VariableInstance(VariableInstanceItemValues(i).index).Value.InstanceItemValues(item).Err = VariableInstanceItemValues(i).Err
                                Exit For
                            End If
                        Next item
                    Else
                        'Wert eintragen
                        VariableInstance(VariableInstanceItemValues(i).index).Value.InstanceItemValues(0).State = VariableInstanceItemValues(i).State
                        VariableInstance(VariableInstanceItemValues(i).index).Value.InstanceItemValues(0).Value = VariableInstanceItemValues(i).Value
                        VariableInstance(VariableInstanceItemValues(i).index).Value.InstanceItemValues(0).Err = VariableInstanceItemValues(i).Err
                        Exit For
                    End If
                End If
            Next vicnt
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Removes entries flagged delete in place and shrinks the array. Example: [A, B*, C*, D],
    ''' where * marks a deletion, becomes [A, C, D, D], then [A, D, D, D], and is cut to [A, D].
    ''' </summary>
    Private Sub ClearVarList(ByRef varlist() As Device_Interface.sVarList)
        Dim entfistcnt As Integer = 0
        For i As Integer = 0 To varlist.Length - 1
            ' After n removals, the last n slots only hold shifted duplicates, so the scan stops
            ' there.
            If i = varlist.Length - entfistcnt Then 'Ende der gültigen Liste
                Exit For
            End If
            If varlist(i).delete = True Then
                entfistcnt += 1
                For j As Integer = i To varlist.Length - 2
                    varlist(j) = varlist(j + 1)
                Next j
                ' The next entry has moved into slot i and must be checked too; Next brings i back
                ' to the same value.
                i -= 1 'Die selbe Position nochmal vergleichen mit neuem Wert
            End If
        Next i

        'Array auf gültige Werte schrumpfen
        ReDim Preserve varlist(varlist.Length - 1 - entfistcnt)
    End Sub

    ''' <summary>
    ''' Concatenates the variable references of the current role's identification, observation,
    ''' parameter and diagnosis menus, in that order. Duplicates are kept here and removed later by
    ''' GetVariableListForTransfer.
    ''' </summary>
    Private Function GetVarReferences() As Device_Interface.sVarList()
        Dim ret() As Device_Interface.sVarList
        Dim oldLen As Integer
        Dim actList() As Device_Interface.sVarList
        ' Starts empty, so the first append copies to offset 0.
        ReDim ret(-1)

        oldLen = 0
        actList = GetVarRef(GetRoleMenuSet(UserRole).identificationMenuId)
        oldLen = ret.Length
        ' Grows by exactly the new entries, then copies them behind the old ones; an empty menu
        ' list leaves ret unchanged.
        ReDim Preserve ret(ret.Length + actList.Length - 1)
        Array.ConstrainedCopy(actList, 0, ret, oldLen, actList.Length)

        actList = GetVarRef(GetRoleMenuSet(UserRole).observationMenuId)
        oldLen = ret.Length
        ReDim Preserve ret(ret.Length + actList.Length - 1)
        Array.ConstrainedCopy(actList, 0, ret, oldLen, actList.Length)

        actList = GetVarRef(GetRoleMenuSet(UserRole).parameterMenuId)
        oldLen = ret.Length
        ReDim Preserve ret(ret.Length + actList.Length - 1)
        Array.ConstrainedCopy(actList, 0, ret, oldLen, actList.Length)

        actList = GetVarRef(GetRoleMenuSet(UserRole).diagnosisMenuId)
        oldLen = ret.Length
        ReDim Preserve ret(ret.Length + actList.Length - 1)
        Array.ConstrainedCopy(actList, 0, ret, oldLen, actList.Length)

        Return ret
    End Function

    ''' <summary>
    ''' Maps the role to its menu set in the device type's user interface; any other role value
    ''' gives Nothing.
    ''' </summary>
    Private Function GetRoleMenuSet(ByVal UserRole As Device_Interface.eUserRole) As IOLDT_DC.clsDeviceType.clsRoleMenuSet
        With DeviceType.ProfileBody.DeviceFunction.UserInterface
            Select Case UserRole
                Case Device_Interface.eUserRole.SpecialistRole
                    Return .SpecialistRoleMenuSet
                Case Device_Interface.eUserRole.MaintenanceRole
                    Return .MaintenanceRoleMenuSet
                Case Device_Interface.eUserRole.ObservationRole
                    Return .ObserverRoleMenuSet
                Case Else
                    Return Nothing
            End Select
        End With
    End Function

    ''' <summary>
    ''' Every menu whose id equals TopMenuId is walked, not only the first, so repeated ids add
    ''' their references more than once.
    ''' </summary>
    Private Function GetVarRef(ByRef TopMenuId As String) As Device_Interface.sVarList()
        Dim vl(-1) As Device_Interface.sVarList
        With DeviceType.ProfileBody.DeviceFunction.UserInterface
            For menuIterator As Integer = 0 To .MenuCollection.Length - 1 'Alle Menues
                If .MenuCollection(menuIterator).id = TopMenuId Then 'Startmenu gefunden
                    GetMenu(vl, menuIterator, 0)
                End If
            Next menuIterator
        End With

        Return vl
    End Function

    ''' <summary>
    ''' Called from the constructor as well as from outside, so its side effects happen during
    ''' construction too.
    ''' </summary>
    Public Property ActivePDIndex() As Integer Implements Device_Interface.ActivePDIndex
        Get
            Return vActivePDIndex
        End Get
        Set(ByVal Value As Integer)
            Dim changed As Boolean = Value <> vActivePDIndex
            vActivePDIndex = Value
            ' Passed to the device type on every set, even when the value is unchanged.
            DeviceType.ActivePDIndex = Value
            If changed Then
                ' Rebuilt only on a real change; values held in the previous process data
                ' instances are not carried over.
                vProcessDataInputInstance = New clsVariableInstance(DT.ProfileBody.DeviceFunction.ProcessDataInputs)
                vProcessDataOutputInstance = New clsVariableInstance(DT.ProfileBody.DeviceFunction.ProcessDataOutputs)
            End If
        End Set
    End Property

    Public ReadOnly Property ProcessDataInputInstance() As clsVariableInstance Implements Device_Interface.ProcessDataInputInstance
        Get
            Return vProcessDataInputInstance
        End Get
    End Property

    Public ReadOnly Property ProcessDataOutputInstance() As clsVariableInstance Implements Device_Interface.ProcessDataOutputInstance
        Get
            Return vProcessDataOutputInstance
        End Get
    End Property

    ''' <summary>
    ''' Each variable instance resets itself; a generic device has no instances, so nothing happens.
    ''' </summary>
    Public Sub ResetToFactorySettings() Implements Device_Interface.ResetToFactorySettings
        If Not IsNothing(DT) Then
            For i As Integer = 0 To VariableInstances.Length - 1
                VariableInstances(i).ResetValueToFactorySettings()
            Next i
        End If
    End Sub

    Public Property MenuCollapseStates() As Device_Interface.clsMenuCollapseStates Implements Device_Interface.MenuCollapseStates
        Get
            Return vMenuCollapseStates
        End Get
        Set(ByVal Value As Device_Interface.clsMenuCollapseStates)
            vMenuCollapseStates = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first connection whose product references include the selected variant's product
    ''' id, or Nothing.
    ''' </summary>
    Public ReadOnly Property VariantConnection() As IOLDT_DC.clsDeviceType.clsConnection Implements Device_Interface.VariantConnection
        Get
            If Not IsNothing(DT) Then
                If Not IsNothing(DT.CommNetworkProfile.Connection) Then
                    For i As Integer = 0 To DT.CommNetworkProfile.Connection.Length - 1
                        For j As Integer = 0 To DT.CommNetworkProfile.Connection(i).ProductReference.Length - 1
                            If DT.CommNetworkProfile.Connection(i).ProductReference(j) = DT.ProfileBody.DeviceIdentity.DeviceVariantCollection(SelectedVariantIndex).productId Then
                                Return DT.CommNetworkProfile.Connection(i)
                            End If
                        Next j
                    Next i
                End If
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' These variant properties all read the entry at SelectedVariantIndex and return Nothing only
    ''' when there is no device type.
    ''' </summary>
    Public ReadOnly Property VariantDescription() As String Implements Device_Interface.VariantDescription
        Get
            If Not IsNothing(DT) Then
                Return DT.ProfileBody.DeviceIdentity.DeviceVariantCollection(SelectedVariantIndex).Description
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property VariantIcon() As System.Drawing.Image Implements Device_Interface.VariantIcon
        Get
            If Not IsNothing(DT) Then
                Return DT.ProfileBody.DeviceIdentity.DeviceVariantCollection(SelectedVariantIndex).deviceIcon
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property VariantName() As String Implements Device_Interface.VariantName
        Get
            If Not IsNothing(DT) Then
                Return DT.ProfileBody.DeviceIdentity.DeviceVariantCollection(SelectedVariantIndex).Name
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property VariantPicture() As System.Drawing.Image Implements Device_Interface.VariantPicture
        Get
            If Not IsNothing(DT) Then
                Return DT.ProfileBody.DeviceIdentity.DeviceVariantCollection(SelectedVariantIndex).deviceSymbol
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property VariantProductId() As String Implements Device_Interface.VariantProductId
        Get
            If Not IsNothing(DT) Then
                Return DT.ProfileBody.DeviceIdentity.DeviceVariantCollection(SelectedVariantIndex).productId
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property UserRole() As Device_Interface.eUserRole Implements Device_Interface.UserRole
        Get
            Return vUserRole
        End Get
        Set(ByVal value As Device_Interface.eUserRole)
            vUserRole = value
        End Set
    End Property

    Public ReadOnly Property MyMaster() As Device_Interface.clsMyMaster Implements Device_Interface.MyMaster
        Get
            Return vMyMaster
        End Get
    End Property

    ''' <summary>
    ''' With a device type it writes a Device element holding identification, the accessible
    ''' variable values and the menu collapse states. With only a generic device it writes its four
    ''' identity attributes. With neither, it writes nothing.
    ''' </summary>
    Public Sub WriteAsXML(ByRef XMLobj As System.Xml.XmlTextWriter) Implements Device_Interface.WriteAsXML
        If Not IsNothing(DeviceType) Then
            With XMLobj
                .WriteStartElement("Device")
                .WriteAttributeString("selected", vSelected.ToString)

                .WriteStartElement("Identification")
                .WriteAttributeString("IODD", DeviceType.UsedIODD)
                .WriteAttributeString("CRC", DeviceType.CRC.ToString)
                .WriteEndElement() 'Identification

                .WriteStartElement("Variables")
                Dim AccRight As IOLDT_DC.clsIODD.eAccessRights
                ' A variable whose own access right is none gets no Variable element at all.
                For Each vi As clsVariableInstance In VariableInstances
                    Dim var As IOLDT_DC.clsDeviceType.clsVariable = DeviceType.ProfileBody.DeviceFunction.GetVariable(vi.varType.id)
                    AccRight = var.accessRights
                    If AccRight = IOLDT_DC.clsIODD.eAccessRights.none Then
                        Continue For  'Kein Zugriff auf diese Variable
                    End If
                    .WriteStartElement("Variable")
                    .WriteAttributeString("variableID", vi.varType.id)

                    For Each viv As clsVariableInstanceItemValue In vi.Value.InstanceItemValues
                        ' Reset for every item, because the previous record item may have set
                        ' AccRight.
                        AccRight = var.accessRights
                        ' Arrays take this path too. A record item's access right restriction
                        ' replaces the variable's right; an item without one (none) or with no
                        ' matching record item keeps the variable's own right.
                        If var.Datatype.ComplexDataTypeT = IOLDT_DC.clsDeviceType.eComplexDataType.RecordT Or var.Datatype.ComplexDataTypeT = IOLDT_DC.clsDeviceType.eComplexDataType.ArrayT Then
                            'Record
                            For Each record As IOLDT_DC.clsDeviceType.clsRecordItem In var.Datatype.RecordItem
                                If record.subindex = viv.subindex Then
                                    If record.accessRightRestriction <> IOLDT_DC.clsIODD.eAccessRights.none Then AccRight = record.accessRightRestriction
                                    Exit For
                                End If
                            Next record
                        End If
                        ' The item is omitted, but its Variable element is still written.
                        If AccRight = IOLDT_DC.clsIODD.eAccessRights.none Then
                            Continue For  'Kein Zugriff auf dieses Item
                        End If

                        .WriteStartElement("Item")
                        'Value darstellen
                        .WriteAttributeString("subindex", viv.subindex.ToString)
                        ' Stored states are collapsed. Database, device, write error and changed
                        ' become database with error 0. Empty and initial keep their name and
                        ' error. Read error becomes empty with error 0. Other states write neither
                        ' attribute.
                        Select Case viv.State
                            Case e_VariableState.database, _
                            e_VariableState.device, _
                            e_VariableState.writeerror
                                .WriteAttributeString("state", "database")
                                .WriteAttributeString("error", "0")
                            Case e_VariableState.empty, _
                            e_VariableState.initial
                                .WriteAttributeString("state", viv.State.ToString)
                                .WriteAttributeString("error", viv.Err.ToString)
                            Case e_VariableState.changed
                                .WriteAttributeString("state", "database")
                                .WriteAttributeString("error", "0")
                            Case e_VariableState.readerror
                                .WriteAttributeString("state", "empty")
                                .WriteAttributeString("error", "0")
                        End Select
                        ' The value is written for every item that is kept, whatever its state.
                        .WriteAttributeString("value", viv.Value)
                        .WriteEndElement() 'Item

                    Next viv
                    .WriteEndElement() 'Variable
                Next vi
                .WriteEndElement() 'Variables

                ' One child per tab, in this fixed order, each holding its row values.
                .WriteStartElement("MenuCollapseStates")
                WriteMenuCollapsedStates(XMLobj, "ProcessData", MenuCollapseStates.ProcessData)
                WriteMenuCollapsedStates(XMLobj, "Identification", MenuCollapseStates.Identification)
                WriteMenuCollapsedStates(XMLobj, "Observation", MenuCollapseStates.Observation)
                WriteMenuCollapsedStates(XMLobj, "Parameter", MenuCollapseStates.Parameter)
                WriteMenuCollapsedStates(XMLobj, "Diagnosis", MenuCollapseStates.Diagnosis)
                .WriteEndElement()

                .WriteEndElement() 'Device
            End With
        ElseIf Not IsNothing(GenericDevice) Then
            With XMLobj
                .WriteStartElement("GenericDevice")
                .WriteAttributeString("vendorId", GenericDevice.vendorId.ToString)
                .WriteAttributeString("deviceId", GenericDevice.deviceId.ToString)
                .WriteAttributeString("productId", GenericDevice.productId)
                .WriteAttributeString("revisionId", GenericDevice.revisionId.ToString)
                .WriteEndElement() 'GenericDevice
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes a TabName element with one Row child per integer, in array order.
    ''' </summary>
    Private Sub WriteMenuCollapsedStates(ByRef XMLobj As System.Xml.XmlTextWriter, ByVal TabName As String, ByVal Rows() As Integer)
        With XMLobj
            .WriteStartElement(TabName)
            For i As Integer = 0 To Rows.Length - 1
                .WriteStartElement("Row")
                .WriteAttributeString("value", Rows(i).ToString)
                .WriteEndElement() 'Row
            Next i
            .WriteEndElement() 'TabName
        End With
    End Sub

    Public ReadOnly Property IODI() As IOLDT_IODI.iIODI Implements Device_Interface.IODI
        Get
            Return vIODI
        End Get
    End Property

    Public ReadOnly Property IODI_direct() As IOLDT_IODI.iIODI_direct Implements Device_Interface.IODI_direct
        Get
            Return vIODI_direct
        End Get
    End Property

    Public Property WriteMode() As Device_Interface.eWriteMode Implements Device_Interface.WriteMode
        Get
            Return vWriteMode
        End Get
        Set(ByVal value As Device_Interface.eWriteMode)
            ' The delegate is invoked after the new value is stored, on every set, even when the
            ' value is unchanged.
            vWriteMode = value
            If Not IsNothing(vWriteModeChanged) Then vWriteModeChanged.Invoke(value)
        End Set
    End Property

    ''' <summary>
    ''' Receives progress from the up/download helper and forwards it only if a delegate is
    ''' registered.
    ''' </summary>
    Private Sub Progress(ByVal value As Integer)
        If Not IsNothing(vProgressValue) Then vProgressValue.Invoke(value)
    End Sub

    ''' <summary>
    ''' Writes the readable and writable variables, leaving out those whose state is empty.
    ''' </summary>
    Public Function Download() As clsUpDownload.eErr Implements Device_Interface.Download
        Download = UDL.Download(Device_Interface.eVarListType.rw_withoutEmpty)
    End Function

    ''' <summary>
    ''' Compares the sizes of the read/write lists with and without empty entries. Example: 10
    ''' against 8 means two read/write entries are empty, giving blockContainsEmpty.
    ''' </summary>
    Public Function CheckEmptyRW() As clsUpDownload.eErr Implements Device_Interface.CheckEmptyRW
        Dim rwAll As Device_Interface.sVarList() = GetVariableListForTransfer(Device_Interface.eVarListType.rw_withEmpty)
        Dim rwWoEmpty As Device_Interface.sVarList() = GetVariableListForTransfer(Device_Interface.eVarListType.rw_withoutEmpty)
        If rwAll.Length = rwWoEmpty.Length Then
            Return clsUpDownload.eErr.ok
        End If
        Return clsUpDownload.eErr.blockContainsEmpty
    End Function

    ''' <summary>
    ''' Writes only writable entries whose state is changed.
    ''' </summary>
    Public Function WriteChanged() As clsUpDownload.eErr Implements Device_Interface.WriteChanged
        WriteChanged = UDL.Download(Device_Interface.eVarListType.changed)
    End Function

    ''' <summary>
    ''' Stays Nothing until set, and ParameterChanged then does nothing.
    ''' </summary>
    Private vParameterChanged As Device_Interface.dlgParameterChanged
    Public WriteOnly Property CBParameterChanged() As Device_Interface.dlgParameterChanged Implements Device_Interface.CBParameterChanged
        Set(ByVal Value As Device_Interface.dlgParameterChanged)
            vParameterChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' Callback given to vIODI in the constructor; forwards to the registered delegate if there is
    ''' one.
    ''' </summary>
    Private Sub ParameterChanged()
        If Not IsNothing(vParameterChanged) Then vParameterChanged.Invoke()
    End Sub

    Private vProgressValue As Device_Interface.dlgProgress
    Public WriteOnly Property CBProgressValue() As Device_Interface.dlgProgress Implements Device_Interface.CBProgressValue
        Set(ByVal Value As Device_Interface.dlgProgress)
            vProgressValue = Value
        End Set
    End Property

    Private vWriteModeChanged As Device_Interface.dlgWriteModeChanged
    Public WriteOnly Property CBWriteModeChanged() As Device_Interface.dlgWriteModeChanged Implements Device_Interface.CBWriteModeChanged
        Set(ByVal Value As Device_Interface.dlgWriteModeChanged)
            vWriteModeChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads every readable entry of the role's menus; UploadDynamic reads only the readable ones
    ''' flagged dynamic.
    ''' </summary>
    Public Function Upload() As clsUpDownload.eErr Implements Device_Interface.Upload
        Upload = UDL.Upload(Device_Interface.eVarListType.readable, Nothing)
    End Function

    Public Function UploadDynamic() As clsUpDownload.eErr Implements Device_Interface.UploadDynamic
        UploadDynamic = UDL.Upload(Device_Interface.eVarListType.dynamic, Nothing)
    End Function

    Public Property Language() As String Implements Device_Interface.Language
        Get
            Return vLanguage
        End Get
        Set(ByVal Value As String)
            vLanguage = Value
        End Set
    End Property

    ''' <summary>
    ''' Not stored on the device: it reads and writes MyMaster.PDAccess.
    ''' </summary>
    Public Property PDAccess() As Device_Interface.ePDAccess Implements Device_Interface.PDAccess
        Get
            Return MyMaster.PDAccess
        End Get
        Set(ByVal value As Device_Interface.ePDAccess)
            MyMaster.PDAccess = value
        End Set
    End Property

    ''' <summary>
    ''' The transfer list of one type. Without a list passed in, it starts from the variable
    ''' references of the current role's menus. Record items of variables without subindex access
    ''' go as the whole variable, and repeated index/subindex pairs are sent once.
    ''' </summary>
    Public Function GetVariableListForTransfer(ByVal VariableListType As Device_Interface.eVarListType, Optional ByRef varlist() As Device_Interface.sVarList = Nothing) As Device_Interface.sVarList() Implements Device_Interface.GetVariableListForTransfer
        ' The array is passed ByRef, so a caller's list is filtered and replaced by the compacted
        ' result.
        If IsNothing(varlist) Then varlist = GetVarReferences()
        For i As Integer = 0 To varlist.Length - 1
            Dim e As Device_Interface.sVarList = GetVariableForTransfer(varlist(i).index, varlist(i).subindex)
            ' A record item of a variable without subindex access is replaced by the whole
            ' variable at subindex 0.
            If e.subindex > 0 And Not e.subindexAccessSupported Then e = GetVariableForTransfer(e.index, 0)
            Dim rd As Boolean = e.accessRights = IOLDT_DC.clsIODD.eAccessRights.ro Or e.accessRights = IOLDT_DC.clsIODD.eAccessRights.rw
            Dim wr As Boolean = e.accessRights = IOLDT_DC.clsIODD.eAccessRights.wo Or e.accessRights = IOLDT_DC.clsIODD.eAccessRights.rw
            ' Sets the delete flag by list type. Example: for rw_withoutEmpty, an rw variable in
            ' state empty is dropped, and so is a ro one; for wo, only write-only entries survive.
            Select Case VariableListType
                Case Device_Interface.eVarListType.readable : e.delete = Not rd
                Case Device_Interface.eVarListType.rw_withoutEmpty : e.delete = Not (rd And wr) Or e.state = e_VariableState.empty
                Case Device_Interface.eVarListType.rw_withEmpty : e.delete = Not (rd And wr)
                Case Device_Interface.eVarListType.wo : e.delete = rd Or Not wr
                Case Device_Interface.eVarListType.changed : e.delete = Not wr Or e.state <> e_VariableState.changed
                Case Device_Interface.eVarListType.dynamic : e.delete = Not rd Or Not e.dynamic
                Case Device_Interface.eVarListType.writeError : e.delete = e.state <> e_VariableState.writeerror
            End Select
            ' Earlier slots already hold processed entries, so a duplicate of a kept entry is
            ' dropped. Example: items 40/1 and 40/2 without subindex access both become 40/0, and
            ' the second is deleted.
            For j As Integer = 0 To i - 1
                If varlist(j).index = e.index And varlist(j).subindex = e.subindex And Not varlist(j).delete Then e.delete = True
            Next j
            varlist(i) = e
        Next i
        ' The flags set above are applied here, leaving only the kept entries in list order.
        ClearVarList(varlist)
        Return varlist
    End Function

    ''' <summary>
    ''' One transfer entry. A record item's access right restriction narrows the variable's right.
    ''' The whole value of a record or array takes the state of its first item that is empty,
    ''' changed or failed to write, else that of its first item. An unknown index has no rights.
    ''' </summary>
    Public Function GetVariableForTransfer(ByVal Index As Integer, ByVal Subindex As Integer) As Device_Interface.sVarList Implements Device_Interface.GetVariableForTransfer
        ' Starts with index and subindex set and every other field at its default; this is what an
        ' unknown index returns.
        Dim e As New Device_Interface.sVarList
        e.index = Index
        e.subindex = Subindex
        Dim VI As clsVariableInstance = VariableInstance(Index)
        ' Also returns early when the instance has no value for this subindex.
        If IsNothing(VI) OrElse IsNothing(VI.Value(Subindex)) Then Return e
        e.accessRights = VI.varType.accessRights
        e.subindexAccessSupported = VI.varType.Datatype.subindexAccessSupported
        e.dynamic = VI.varType.dynamic
        e.modifiesOtherVariables = VI.varType.modifiesOtherVariables
        e.state = VI.Value(Subindex).State
        If Subindex > 0 Then
            For Each RI As IOLDT_DC.clsDeviceType.clsRecordItem In VI.varType.Datatype.RecordItem
                ' The loop does not stop at a match, so the last matching record item with a
                ' restriction decides.
                If RI.subindex = Subindex And RI.accessRightRestriction <> IOLDT_DC.clsIODD.eAccessRights.none Then e.accessRights = RI.accessRightRestriction
            Next RI
        ElseIf VI.IsComplexDataType Then
            ' Example: items whose states are device, changed and empty give changed; items all in
            ' state device give device.
            e.state = VI.Value.InstanceItemValues(1).State
            For Each IV As clsVariableInstanceItemValue In VI.Value.InstanceItemValues.Skip(1)
                If IV.State = e_VariableState.empty Or IV.State = e_VariableState.changed Or IV.State = e_VariableState.writeerror Then
                    e.state = IV.State
                    Exit For
                End If
            Next IV
        End If
        Return e
    End Function

    ''' <summary>
    ''' Appends the variables and record items a menu references, and those of the menus it
    ''' references, one level deeper each.
    ''' </summary>
    Private Sub GetMenu(ByRef vl() As Device_Interface.sVarList, ByVal menuIdx As Integer, ByVal level As Integer)
        With DeviceType.ProfileBody.DeviceFunction
            ' A menu without references adds nothing.
            If IsNothing(.UserInterface.MenuCollection(menuIdx).UIRef) Then Exit Sub
            For Each R As IOLDT_DC.clsDeviceType.clsUIRef In .UserInterface.MenuCollection(menuIdx).UIRef
                If R.type = IOLDT_DC.clsIODD.eUIRef.MenuRef Then
                    For m As Integer = 0 To .UserInterface.MenuCollection.Length - 1
                        ' Recurses into each menu with the referenced id, appending its references
                        ' at the current end of vl.
                        If .UserInterface.MenuCollection(m).id = R.menuId Then GetMenu(vl, m, level + 1)
                    Next m
                ElseIf Not IsNothing(.GetVariable(R.variableId)) Then
                    ' Grows by one; a plain variable reference leaves the new entry's subindex at
                    ' 0.
                    ReDim Preserve vl(vl.Length)
                    vl(vl.Length - 1).index = .GetVariable(R.variableId).index
                    ' Only record item references carry a subindex; the entry's index is still the
                    ' owning variable's index.
                    If R.type = IOLDT_DC.clsIODD.eUIRef.UIRecordItemRef Then vl(vl.Length - 1).subindex = R.subindex
                End If
            Next R
        End With
    End Sub
End Class
