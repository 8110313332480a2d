' Wraps a loaded device description (IODD) and turns it into a flat variable table with instance
' and device values, role-specific menu trees and up/download id lists. IODDRead drives loading:
' it reads the main file and its language files into a new clsIODD, reads standard definitions and
' units from a temporary folder, then builds vVariables and sets every entry to its default. The
' menu and list builders walk the menu collection recursively. They also swap process-data union
' references for the set that GetPDIndex currently selects. All value access goes through
' VariableValue, and IODDInstanceWrite and IODDInstanceRead save and restore instance values as
' XML guarded by the description's CRC stamp.
Option Explicit On
Imports JalvoLix.modCommon
Imports JalvoLix.modCommon.xLib
Imports System.IO
Imports System.Xml

''' <summary>
''' Holds one description at a time in IOD, IODStdDef, IODUnits and vVariables, which the IODDRead
''' functions replace or refill and every other member reads. IODDReadCatalogData and
''' IODDReadForImport renew IOD and the language file list but leave vVariables as it was.
''' </summary>
Public Class clsDevice

    ''' <summary>
    ''' Mode for VariableListForUpDownload. The read modes exclude "wo" entries, ReadDynamic and
    ''' ReadConditions also need the variable's dynamic or condition flag, and Write needs "rw".
    ''' Values start at 1, so 0 is no valid mode.
    ''' </summary>
    Public Enum e_UpDown
        Read = 1
        ReadCheck
        ReadDynamic
        ReadConditions
        Write
        InitSimulation
    End Enum

    ''' <summary>
    ''' Role whose menu set is walked. NotAccepted and InitSimulation select no menu set.
    ''' InitSimulation in VariableListForUpDownload instead lists every variable that is not
    ''' write-only.
    ''' </summary>
    Public Enum e_UserRole
        NotAccepted = 0
        ObserverRole
        MaintenanceRole
        SpecialistRole
        InitSimulation
    End Enum

    ''' <summary>
    ''' Rows built by MenuStructure. Each MenuStructure call empties this field, then
    ''' GetMenuStructure appends to it, and GetmPath, SetmPath and CopyDisplay always work on its
    ''' last row.
    ''' </summary>
    Private Menus() As s_Menu
    ''' <summary>
    ''' Replaced by a new instance at the start of each IODDRead function, before any parsing.
    ''' </summary>
    Private IOD As New clsIODD
    ''' <summary>
    ''' Standard definitions read by IODDRead; their variables feed GetStdVariableRefFromIODD and
    ''' their texts are merged into IOD.
    ''' </summary>
    Private IODStdDef As New clsIODD_StandardDefinitions
    ''' <summary>
    ''' Standard unit table used by GetUnitAbbr and GetUnitText, with a text collection of its own.
    ''' </summary>
    Private IODUnits As New clsIODDUnits
    ''' <summary>
    ''' Flat variable table; lookups scan it linearly and take the first id match. _InstanceValue is
    ''' what IODDInstanceWrite and IODDInstanceRead save and restore, and _DeviceValue is what
    ''' VariableValue uses when Check is True.
    ''' </summary>
    Private vVariables() As clsIODD.s_Variable = {}
    ''' <summary>
    ''' Language files read with the description; IODDRead also appends the ProcessDataUI file when
    ''' it was read successfully.
    ''' </summary>
    Private vLanguageFiles() As System.IO.FileInfo = {}
    ''' <summary>
    ''' Prepended to process-data ids to form their variable ids, which keeps them apart from
    ''' ordinary variable ids; GetProcessDataRecordItemInfo strips it again by its length.
    ''' </summary>
    Private Const PDPrefix As String = "PREFIX_PROCESSDATA_4321_"
    '
    Public Class s_Menu
        ''' <summary>
        ''' One menu row. Level1 to Level5 hold path keys such as "L1_" plus a menu or variable id,
        ''' from the root down to this row. Rows with an empty VariableId are menu, record or array
        ''' headings; the others point at a variable and, for records and arrays, at a subindex.
        ''' </summary>
        Public Level1 As String = ""
        Public Level2 As String = ""
        Public Level3 As String = ""
        Public Level4 As String = ""
        Public Level5 As String = ""
        Public TextId As String = ""
        Public VariableId As String = ""
        Public subindex As Integer = 0
        Public Name As String = ""
        Public accessRightRestriction As String = ""
        '
        Public buttonValue As String = ""
        Public displayFormat As String = ""
        ''' <summary>
        ''' Scaling defaults. CopyDisplay overwrites both with Val of the UI reference's values, so
        ''' an empty gradient there becomes 0 rather than 1.
        ''' </summary>
        Public gradient As Double = 1
        Public offset As Double = 0
        Public unitCode As String = ""
    End Class
    '
    Public Structure s_DocumentInfo
        ''' <summary>
        ''' Copied from IOD by the DocumentInfo property together with the stamp, file name and
        ''' profile revision.
        ''' </summary>
        Public DocumentInfo As clsIODD.s_DocumentInfo
        Public Stamp As clsIODD.s_Stamp
        Public IODDFilename As String
        Public ProfileRevision As String
    End Structure
    '
    Public ReadOnly Property DocumentInfo() As s_DocumentInfo
        Get
            ' Assembled afresh from IOD on every read, so it always reflects the description
            ' loaded last.
            DocumentInfo.DocumentInfo = IOD.DocumentInfo
            DocumentInfo.Stamp = IOD.Stamp
            DocumentInfo.IODDFilename = IOD.IODDFilename
            DocumentInfo.ProfileRevision = IOD.ProfileHeader.ProfileRevision
        End Get
    End Property
    '
    Public ReadOnly Property LanguageFiles() As System.IO.FileInfo()
        Get
            ' Returns the field array itself; each IODDRead function assigns a new one.
            LanguageFiles = vLanguageFiles
        End Get
    End Property
    '
    Public ReadOnly Property IODDVersion() As String
        Get
            IODDVersion = IOD.IODDVersion
        End Get
    End Property
    '
    Public ReadOnly Property DeviceIdentity() As clsIODD.s_DeviceIdentity
        Get
            DeviceIdentity = IOD.ProfileBody.DeviceIdentity
        End Get
    End Property
    '
    Public ReadOnly Property CommNetworkProfile() As clsIODD.s_CommNetworkProfile
        Get
            CommNetworkProfile = IOD.CommNetworkProfile
        End Get
    End Property
    '
    Default Public ReadOnly Property GetVariable(ByVal varID As String) As clsIODD.s_Variable
        Get
            ' Linear scan where the first variable with a matching id wins. For duplicate ids, the
            ' build order in GetVariableCollectionFromIODD therefore decides which entry is seen.
            For Each v As clsIODD.s_Variable In vVariables
                If v.id = varID Then
                    Return v
                End If
            Next
            ' A miss returns a new default variable instead of failing, so callers only notice it
            ' through its default fields.
            Dim retval As New clsIODD.s_Variable
            Return retval
        End Get
    End Property
    '
    Public ReadOnly Property GetRecordItem(ByVal varID As String, ByVal subIndex As Integer) As clsIODD.s_RecordItem
        Get
            ' Only record variables are searched. For the first variable with this id, it returns
            ' the item with the matching subindex; array or simple variables, or a missing item,
            ' give a new default record item.
            For Each v As clsIODD.s_Variable In vVariables
                If v.id = varID Then
                    Select Case v.Datatype.xsitype
                        Case "RecordT"
                            For Each ri As clsIODD.s_RecordItem In v.Datatype.RecordItem
                                If ri.subindex = subIndex Then
                                    Return ri
                                End If
                            Next
                            Exit For
                        Case "ArrayT"
                            Stop
                            Exit For
                        Case Else
                            Exit For
                    End Select
                End If
            Next
            '
            Dim retval As New clsIODD.s_RecordItem
            Return retval
        End Get
    End Property
    '
    Public Property VariableValue(ByVal varID As String, ByVal subIndex As Integer, ByVal Check As Boolean) As String
        Get
            ' Check picks the device value (True) or the instance value (False). Subindex 0 reads
            ' slot 0 of the variable's own value array. A nonzero subindex is looked up by item
            ' subindex for records and maps to slot n-1 otherwise, so array element 3 is slot 2.
            If subIndex = 0 Then
                If Check = True Then
                    Return GetVariable(varID)._DeviceValue(0)
                Else
                    Return GetVariable(varID)._InstanceValue(0)
                End If
            Else
                Dim v As clsIODD.s_Variable = GetVariable(varID)
                If Check = True Then
                    If v.Datatype.xsitype = "RecordT" Then
                        Return GetRecordItem(varID, subIndex)._DeviceValue
                    Else
                        Return v._DeviceValue(subIndex - 1)
                    End If
                Else
                    If v.Datatype.xsitype = "RecordT" Then
                        Return GetRecordItem(varID, subIndex)._InstanceValue
                    Else
                        Return v._InstanceValue(subIndex - 1)
                    End If
                End If
            End If
        End Get
        Set(ByVal value As String)
            ' Writes through the index into vVariables, so the stored entry itself changes.
            ' Subindex 0 on a record or array writes the same value into every item or element;
            ' any other subindex writes only the addressed one.
            For vNr = 0 To vVariables.Length - 1
                If vVariables(vNr).id = varID Then
                    '
                    Select Case vVariables(vNr).Datatype.xsitype
                        ' This branch has no Exit For, so the outer scan goes on and a later
                        ' variable with the same id is written as well.
                        Case "RecordT"
                            For i = 0 To vVariables(vNr).Datatype.RecordItem.Length - 1
                                ' With subIndex 0 the Or matches every item, so all items are
                                ' written; with a nonzero subindex the loop stops after the first
                                ' match.
                                If vVariables(vNr).Datatype.RecordItem(i).subindex = subIndex Or subIndex = 0 Then
                                    If Check = True Then
                                        vVariables(vNr).Datatype.RecordItem(i)._DeviceValue = value
                                    Else
                                        vVariables(vNr).Datatype.RecordItem(i)._InstanceValue = value
                                    End If
                                    If subIndex > 0 Then Exit For
                                End If
                            Next
                        ' Array slots are 0-based and subindices 1-based, so subindex 2 writes
                        ' slot 1. Subindex 0 fills every slot: count 4 writes slots 0 to 3. The
                        ' loop is bounded by the device array's length; InitInstanceData gives
                        ' both arrays the same size.
                        Case "ArrayT"
                            If subIndex = 0 Then
                                For i = 1 To vVariables(vNr)._DeviceValue.Length
                                    If Check = True Then
                                        vVariables(vNr)._DeviceValue(i - 1) = value
                                    Else
                                        vVariables(vNr)._InstanceValue(i - 1) = value
                                    End If
                                Next
                                Exit For
                            End If
                            If Check = True Then
                                vVariables(vNr)._DeviceValue(subIndex - 1) = value
                            Else
                                vVariables(vNr)._InstanceValue(subIndex - 1) = value
                            End If
                            Exit For
                        Case Else
                            '!!!!! hier w?rde ein wert ?berschrieben werden der nicht erlaubt w?re !!!!!
                            If Check = True Then
                                ' Simple types keep their single value in slot 0, so subIndex
                                ' plays no part here.
                                vVariables(vNr)._DeviceValue(0) = value
                            Else
                                vVariables(vNr)._InstanceValue(0) = value
                            End If
                            Exit For
                    End Select

                End If
            Next
        End Set
    End Property
    '
    Public ReadOnly Property VariableListForUpDownload(ByVal UserRole As e_UserRole, ByVal mode As e_UpDown) As String()
        Get
            ' Gathers candidate ids in vl, repeats allowed, and returns them de-duplicated in
            ' first-seen order.
            Dim vl() As String = {}
            '
            If UserRole = e_UserRole.InitSimulation Then
                ' InitSimulation ignores the menus and lists every variable that is not
                ' write-only. This includes the process-data variables, which are built as "ro".
                For Each v As clsIODD.s_Variable In vVariables
                    If v.accessRights <> "wo" Then
                        ReDim Preserve vl(vl.Length)
                        vl(vl.Length - 1) = v.id
                    End If
                Next
            Else
                ' The other roles follow their own menu set. NotAccepted matches no case, so its
                ' list holds at most the Read-mode additions below.
                Select Case UserRole
                    Case e_UserRole.ObserverRole
                        VariableListForUpDownloadUserRole(vl, IOD.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet, mode)
                    Case e_UserRole.MaintenanceRole
                        VariableListForUpDownloadUserRole(vl, IOD.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet, mode)
                    Case e_UserRole.SpecialistRole
                        VariableListForUpDownloadUserRole(vl, IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet, mode)
                End Select
                ' In Read mode, every variable flagged _IsCondition is appended even when no menu
                ' references it. GetMenuStructure and GetPDIndex read condition values through
                ' VariableValue.
                If mode = e_UpDown.Read Then
                    If Not IsNothing(vVariables.Length) Then
                        '
                        For Each v As clsIODD.s_Variable In vVariables
                            If v._IsCondition = True Then
                                ReDim Preserve vl(vl.Length)
                                vl(vl.Length - 1) = v.id
                            End If
                        Next
                    End If
                End If
            End If
            '
            '
            ' check on double
            Dim retval() As String = {}
            ' Quadratic de-duplication that keeps first occurrences: {"A","B","A","C"} becomes
            ' {"A","B","C"}.
            Dim found As Boolean
            For i = 0 To vl.Length - 1
                found = False
                For n = 0 To retval.Length - 1
                    If vl(i) = retval(n) Then
                        found = True
                        Exit For
                    End If
                Next
                If found = False Then
                    ReDim Preserve retval(retval.Length)
                    retval(retval.Length - 1) = vl(i)
                End If
            Next
            '
            Return retval
        End Get
    End Property
    '
    Private Sub VariableListForUpDownloadUserRole(ByRef vl() As String, ByRef URMS As clsIODD.s_MenuSet, ByVal mode As e_UpDown)
        ' Visits the role's top menus in the order identification, observation, parameter,
        ' diagnosis, skipping empty ids. Duplicates are removed afterwards, so this order only
        ' shapes the list order.
        If URMS.identificationMenuId <> "" Then
            VariableListForUpDownloadUserRole1(vl, URMS.identificationMenuId, mode)
        End If
        If URMS.observationMenuId <> "" Then
            VariableListForUpDownloadUserRole1(vl, URMS.observationMenuId, mode)
        End If
        If URMS.parameterMenuId <> "" Then
            VariableListForUpDownloadUserRole1(vl, URMS.parameterMenuId, mode)
        End If
        If URMS.diagnosisMenuId <> "" Then
            VariableListForUpDownloadUserRole1(vl, URMS.diagnosisMenuId, mode)
        End If

    End Sub
    '
    Private Sub VariableListForUpDownloadUserRole1(ByRef vl() As String, ByVal MenuId As String, ByVal mode As e_UpDown)
        Dim addToList As Boolean
        ' Finds the first menu with this id and handles its references in order. Submenu
        ' references recurse, while variable and record-item references are filtered by mode and
        ' their ids appended to vl. An unknown id adds nothing.
        For Each m As clsIODD.s_Menu In IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
            If m.id = MenuId Then
                ' A menu without references ends the search without adding anything.
                If IsNothing(m.UIRef) Then
                    Exit For
                End If
                '
                For Each u As clsIODD.s_UIRef In m.UIRef
                    Select Case u.type
                        Case clsIODD.e_UIRef.MenuRef
                            VariableListForUpDownloadUserRole1(vl, u.menuId, mode)
                        Case clsIODD.e_UIRef.UIVariableRef
                            ' ProcessDataIn or ProcessDataOut
                            Dim v As clsIODD.s_Variable = GetVariable(u.variableId) ' to get xsitype
                            ' A process-data union reference stands for the set GetPDIndex
                            ' currently selects. Its id is swapped for the prefixed input or
                            ' output id of that set before filtering and listing.
                            Select Case v.Datatype.xsitype
                                Case "ProcessDataInUnionT"
                                    Dim ProcessDataIndex As Integer = GetPDIndex()
                                    u.variableId = PDPrefix & IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataIn.id
                                Case "ProcessDataOutUnionT"
                                    Dim ProcessDataIndex As Integer = GetPDIndex()
                                    u.variableId = PDPrefix & IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataOut.id
                            End Select
                            '
                            If u.accessRightRestriction = "" Then
                                ' Without a UI restriction, the variable's own access rights
                                ' apply. An unrestricted reference to a "wo" variable is therefore
                                ' still kept out of the read lists.
                                u.accessRightRestriction = v.accessRights
                            End If
                            '
                            addToList = False
                            ' Read, ReadCheck and InitSimulation take everything that is not
                            ' write-only. ReadConditions and ReadDynamic also need the condition
                            ' or dynamic flag of the variable, looked up again after a possible id
                            ' swap. Write takes only "rw".
                            Select Case mode
                                Case e_UpDown.InitSimulation
                                    If u.accessRightRestriction <> "wo" Then
                                        addToList = True
                                    End If
                                Case e_UpDown.Read, e_UpDown.ReadCheck
                                    If u.accessRightRestriction <> "wo" Then
                                        addToList = True
                                    End If
                                Case e_UpDown.ReadConditions
                                    If u.accessRightRestriction <> "wo" Then
                                        v = GetVariable(u.variableId)
                                        If v._IsCondition = True Then
                                            addToList = True
                                        End If
                                    End If
                                Case e_UpDown.ReadDynamic
                                    If u.accessRightRestriction <> "wo" Then
                                        v = GetVariable(u.variableId)
                                        If v.dynamic = True Then
                                            addToList = True
                                        End If
                                    End If
                                Case e_UpDown.Write
                                    If u.accessRightRestriction = "rw" Then
                                        addToList = True
                                    End If
                            End Select
                            '
                            If addToList = True Then
                                ReDim Preserve vl(vl.Length)
                                vl(vl.Length - 1) = u.variableId
                            End If
                        ' A record item reference lists the whole variable id, not the item. No
                        ' fallback to the variable's rights happens here, so an empty restriction
                        ' passes every read mode and fails Write.
                        Case clsIODD.e_UIRef.UIRecordItemRef
                            '
                            Dim v As clsIODD.s_Variable = GetVariable(u.variableId)
                            ' ProcessDataIn or ProcessDataOut
                            Select Case v.Datatype.xsitype
                                Case "ProcessDataInUnionT"
                                    Dim ProcessDataIndex As Integer = GetPDIndex()
                                    u.variableId = PDPrefix & IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataIn.id
                                Case "ProcessDataOutUnionT"
                                    Dim ProcessDataIndex As Integer = GetPDIndex()
                                    u.variableId = PDPrefix & IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataOut.id
                            End Select
                            '
                            addToList = False
                            Select Case mode
                                Case e_UpDown.InitSimulation
                                    If u.accessRightRestriction <> "wo" Then
                                        addToList = True
                                    End If
                                Case e_UpDown.Read, e_UpDown.ReadCheck
                                    If u.accessRightRestriction <> "wo" Then
                                        addToList = True
                                    End If
                                ' This case is empty, so ReadConditions never lists record item
                                ' references.
                                Case e_UpDown.ReadConditions
                                Case e_UpDown.ReadDynamic
                                    If u.accessRightRestriction <> "wo" Then
                                        v = GetVariable(u.variableId)
                                        If v.dynamic = True Then
                                            addToList = True
                                        End If
                                    End If
                                Case e_UpDown.Write
                                    If u.accessRightRestriction = "rw" Then
                                        addToList = True
                                    End If
                            End Select
                            '
                            If addToList = True Then
                                ReDim Preserve vl(vl.Length)
                                vl(vl.Length - 1) = u.variableId
                            End If
                    End Select
                Next
                '
                Exit For
            End If
        Next
    End Sub
    '
    Public ReadOnly Property ProcessDataIn() As clsIODD.s_Variable
        Get
            ' Selects the active process-data set through GetPDIndex and returns its input as
            ' stored in vVariables under the prefixed id; a miss gives a default variable.
            Dim ProcessDataIndex As Integer = GetPDIndex()
            '
            Dim id As String = PDPrefix & IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataIn.id
            Dim pd As clsIODD.s_Variable = GetVariable(id)
            '
            Return pd

        End Get
    End Property
    '
    Public ReadOnly Property ProcessDataOut() As clsIODD.s_Variable
        Get
            Dim ProcessDataIndex As Integer = GetPDIndex()
            '
            Dim id As String = PDPrefix & IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataOut.id
            Dim pd As clsIODD.s_Variable = GetVariable(id)
            '
            Return pd
            '
        End Get
    End Property
    '
    Public ReadOnly Property ProcessDataInBitLength() As Integer
        Get
            ' Read directly from the IODD set chosen by GetPDIndex, not from vVariables.
            Dim ProcessDataIndex As Integer = GetPDIndex()
            Return IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataIn.bitLength
        End Get
    End Property
    '
    Public ReadOnly Property ProcessDataOutBitLength() As Integer
        Get
            Dim ProcessDataIndex As Integer = GetPDIndex()
            Return IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataOut.bitLength
        End Get
    End Property
    '
    Private Function GetPDIndex() As Integer
        ' Selects the process-data set whose condition value equals the current instance value of
        ' the condition variable. Only entry 0's condition variable and subindex are read for all
        ' sets, so entry 0 must exist. Without a condition variable, or when nothing matches,
        ' index 0 is returned. Example: an instance value "2" with set values "1" and "2" gives
        ' index 1.
        Dim retval As Integer = 0
        Dim ConditionValue As String = ""
        With IOD
            If .ProfileBody.DeviceFunction.ProcessDataCollection(0).Condition.variableId <> "" Then
                ConditionValue = VariableValue(.ProfileBody.DeviceFunction.ProcessDataCollection(0).Condition.variableId, .ProfileBody.DeviceFunction.ProcessDataCollection(0).Condition.subindex, False)
            Else
                Return retval
            End If
        End With
        For i = 0 To IOD.ProfileBody.DeviceFunction.ProcessDataCollection.Length - 1
            If IOD.ProfileBody.DeviceFunction.ProcessDataCollection(i).Condition.value = ConditionValue Then
                retval = i
                Exit For
            End If
        Next
        Return retval
    End Function
    '
    Public Function GetEvent(ByVal code As Integer) As clsIODD.s_Event
        ' Linear search by event code. A missing collection or an unknown code returns Nothing,
        ' the default of the event type.
        If Not IsNothing(IOD.ProfileBody.DeviceFunction.EventCollection) Then
            For Each ev As clsIODD.s_Event In IOD.ProfileBody.DeviceFunction.EventCollection
                If code = ev.code Then
                    Return ev
                End If
            Next
        End If
        Return Nothing
    End Function

    Public ReadOnly Property MenuStructure(ByVal UserRole As e_UserRole) As s_Menu()
        Get
            ' Menus is emptied first, so each call rebuilds the tree for the given role from
            ' scratch. NotAccepted and InitSimulation give an empty array, and the next call
            ' replaces the returned array with a new one.
            ReDim Menus(-1)
            Select Case UserRole
                Case e_UserRole.ObserverRole
                    GetMenuStructureUserRole(IOD.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet)
                Case e_UserRole.MaintenanceRole
                    GetMenuStructureUserRole(IOD.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet)
                Case e_UserRole.SpecialistRole
                    GetMenuStructureUserRole(IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet)
            End Select
            Return Menus
            '
        End Get
    End Property
    '
    Private Sub GetMenuStructureUserRole(ByRef URMS As clsIODD.s_MenuSet)
        ' Adds the top menus at level 1 in the order identification, parameter, observation,
        ' diagnosis, which differs from the list builder's order. Each gets a fixed text id naming
        ' the menu kind instead of the menu's own name.
        If URMS.identificationMenuId <> "" Then
            GetMenuStructure(URMS.identificationMenuId, "identificationMenu", 1)
        End If
        If URMS.parameterMenuId <> "" Then
            GetMenuStructure(URMS.parameterMenuId, "parameterMenu", 1)
        End If
        If URMS.observationMenuId <> "" Then
            GetMenuStructure(URMS.observationMenuId, "observationMenu", 1)
        End If
        If URMS.diagnosisMenuId <> "" Then
            GetMenuStructure(URMS.diagnosisMenuId, "diagnosisMenu", 1)
        End If
        '
    End Sub
    '
    Private Sub GetMenuStructure(ByVal MenuId As String, ByVal TextID As String, ByVal level As Integer)
        ' mPath is this menu's path: SetmPath captures it from the heading row just added, and
        ' GetmPath stamps it on each following row so children share their parent's keys. mRecPath
        ' plays the same part for a record or array heading, whose item rows sit one level deeper.
        Dim mPath As New s_Menu
        Dim mRecPath As New s_Menu ' Path record items
        '
        For Each m As clsIODD.s_Menu In IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
            If m.id = MenuId Then
                ' Adds the menu's heading row. Level 1 starts a new path, and deeper levels copy
                ' the upper keys from the row just before (still inside the parent's subtree) and
                ' add their own. Example: top menu "M_Id" gives L1_M_Id, and its submenu "M_Sub"
                ' gets L1_M_Id plus L2_M_Sub.
                Select Case level
                    Case 1
                        ReDim Preserve Menus(Menus.Length)
                        Menus(Menus.Length - 1) = New s_Menu
                        Menus(Menus.Length - 1).Level1 = "L1_" & MenuId
                        Menus(Menus.Length - 1).TextId = TextID
                        SetmPath(mPath)
                    Case 2
                        ReDim Preserve Menus(Menus.Length)
                        Menus(Menus.Length - 1) = New s_Menu
                        Menus(Menus.Length - 1).Level1 = Menus(Menus.Length - 2).Level1
                        Menus(Menus.Length - 1).Level2 = "L2_" & MenuId
                        Menus(Menus.Length - 1).TextId = m.Name.textId
                        SetmPath(mPath)
                    Case 3
                        ReDim Preserve Menus(Menus.Length)
                        Menus(Menus.Length - 1) = New s_Menu
                        Menus(Menus.Length - 1).Level1 = Menus(Menus.Length - 2).Level1
                        Menus(Menus.Length - 1).Level2 = Menus(Menus.Length - 2).Level2
                        Menus(Menus.Length - 1).Level3 = "L3_" & MenuId
                        Menus(Menus.Length - 1).TextId = m.Name.textId
                        SetmPath(mPath)
                    Case 4
                        ReDim Preserve Menus(Menus.Length)
                        Menus(Menus.Length - 1) = New s_Menu
                        Menus(Menus.Length - 1).Level1 = Menus(Menus.Length - 2).Level1
                        Menus(Menus.Length - 1).Level2 = Menus(Menus.Length - 2).Level2
                        Menus(Menus.Length - 1).Level3 = Menus(Menus.Length - 2).Level3
                        Menus(Menus.Length - 1).Level4 = "L4_" & MenuId
                        Menus(Menus.Length - 1).TextId = m.Name.textId
                        SetmPath(mPath)
                    Case 5
                        Stop
                End Select

                '
                If IsNothing(m.UIRef) Then Exit For
                '
                For Each u As clsIODD.s_UIRef In m.UIRef
                    Select Case u.type
                        Case clsIODD.e_UIRef.MenuRef
                            ' There is no condition for the dataview up to now
                            ' but I'll keep the condition handling
                            Dim curValue As String = ""
                            ' A submenu is kept only when its condition value equals the condition
                            ' variable's current instance value. Without a condition variable it
                            ' is compared with an empty string, so it passes exactly when its
                            ' condition value is empty as well.
                            If u.Condition.variableId <> "" Then
                                curValue = VariableValue(u.Condition.variableId, u.Condition.subindex, False)
                            End If
                            If u.Condition.value <> curValue Then
                                Continue For
                            End If
                            GetMenuStructure(u.menuId, "", level + 1)
                        Case clsIODD.e_UIRef.UIVariableRef
                            ' Special at run-time
                            Dim v As clsIODD.s_Variable = GetVariable(u.variableId)
                            ' Process-data union references are swapped for the active set's
                            ' prefixed input or output id, as in the list builder.
                            Select Case v.Datatype.xsitype
                                Case "ProcessDataInUnionT"
                                    Dim ProcessDataIndex As Integer = GetPDIndex()
                                    u.variableId = PDPrefix & IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataIn.id
                                Case "ProcessDataOutUnionT"
                                    Dim ProcessDataIndex As Integer = GetPDIndex()
                                    u.variableId = PDPrefix & IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataOut.id
                            End Select
                            ' Looked up again because the id may have just changed to a
                            ' process-data variable, whose type decides the row layout below.
                            v = GetVariable(u.variableId)
                            Select Case v.Datatype.xsitype
                                ' A record becomes a heading row one level below the menu, so a
                                ' level-2 menu gives Level3 "L3_" plus the id. It is followed by
                                ' one row per record item carrying that heading's path, the item's
                                ' subindex and the item's text as name.
                                Case "RecordT"
                                    ReDim Preserve Menus(Menus.Length)
                                    Menus(Menus.Length - 1) = New s_Menu
                                    GetmPath(mPath)
                                    Select Case level
                                        Case 1
                                            Menus(Menus.Length - 1).Level2 = "L2_" & u.variableId
                                        Case 2
                                            Menus(Menus.Length - 1).Level3 = "L3_" & u.variableId
                                        Case 3
                                            Menus(Menus.Length - 1).Level4 = "L4_" & u.variableId
                                        Case 4
                                            Menus(Menus.Length - 1).Level5 = "L5_" & u.variableId
                                    End Select
                                    ' Captures the record heading's full path so each item row can
                                    ' reuse it through GetmPath.
                                    SetmPath(mRecPath)
                                    '
                                    Menus(Menus.Length - 1).TextId = GetVariable(u.variableId).Name.textId
                                    '
                                    For Each it As clsIODD.s_RecordItem In GetVariable(u.variableId).Datatype.RecordItem
                                        ReDim Preserve Menus(Menus.Length)
                                        Menus(Menus.Length - 1) = New s_Menu
                                        GetmPath(mRecPath)
                                        Menus(Menus.Length - 1).subindex = it.subindex
                                        Menus(Menus.Length - 1).VariableId = u.variableId
                                        Menus(Menus.Length - 1).Name = GetText(it.Name.textId)
                                        ' Item rows take the item's own restriction, else the
                                        ' variable's rights; the UI reference's restriction is not
                                        ' consulted here.
                                        If it.accessRightRestriction <> "" Then
                                            Menus(Menus.Length - 1).accessRightRestriction = it.accessRightRestriction
                                        Else
                                            Menus(Menus.Length - 1).accessRightRestriction = GetVariable(u.variableId).accessRights
                                        End If
                                        ' Every item row gets the same display settings, those of
                                        ' the variable reference.
                                        CopyDisplay(u)
                                    Next
                                ' Arrays get a heading row like records, then one row per element
                                ' with a 1-based subindex: count 3 gives subindices 1 to 3, named
                                ' "[1]" to "[3]".
                                Case "ArrayT"
                                    ReDim Preserve Menus(Menus.Length)
                                    Menus(Menus.Length - 1) = New s_Menu
                                    GetmPath(mPath)
                                    Select Case level
                                        Case 1
                                            Menus(Menus.Length - 1).Level2 = "L2_" & u.variableId
                                        Case 2
                                            Menus(Menus.Length - 1).Level3 = "L3_" & u.variableId
                                        Case 3
                                            Menus(Menus.Length - 1).Level4 = "L4_" & u.variableId
                                        Case 4
                                            Menus(Menus.Length - 1).Level5 = "L5_" & u.variableId
                                    End Select
                                    SetmPath(mRecPath)
                                    '
                                    Menus(Menus.Length - 1).TextId = GetVariable(u.variableId).Name.textId
                                    '
                                    For i = 0 To GetVariable(u.variableId).Datatype.count - 1
                                        ReDim Preserve Menus(Menus.Length)
                                        Menus(Menus.Length - 1) = New s_Menu
                                        GetmPath(mRecPath)
                                        Menus(Menus.Length - 1).subindex = i + 1
                                        Menus(Menus.Length - 1).VariableId = u.variableId
                                        Menus(Menus.Length - 1).Name = "[" & i + 1 & "]"
                                        ' Unlike record items, array rows take the reference's
                                        ' restriction first and fall back to the variable's
                                        ' rights.
                                        If u.accessRightRestriction <> "" Then
                                            Menus(Menus.Length - 1).accessRightRestriction = u.accessRightRestriction
                                        Else
                                            Menus(Menus.Length - 1).accessRightRestriction = GetVariable(u.variableId).accessRights
                                        End If
                                        CopyDisplay(u)
                                    Next
                                ' A simple variable gets a single row with subindex 0 at the
                                ' menu's own path, named by the variable's text.
                                Case Else
                                    ReDim Preserve Menus(Menus.Length)
                                    Menus(Menus.Length - 1) = New s_Menu
                                    GetmPath(mPath)
                                    Menus(Menus.Length - 1).subindex = 0
                                    Menus(Menus.Length - 1).VariableId = u.variableId
                                    Menus(Menus.Length - 1).Name = GetText(GetVariable(u.variableId).Name.textId)
                                    ' A Button display appends the text of the single value
                                    ' matching buttonValue in angle brackets, e.g. "Reset
                                    ' <Execute>"; when no value matches, the brackets stay empty.
                                    If u.displayFormat = "Button" Then
                                        Menus(Menus.Length - 1).Name = Menus(Menus.Length - 1).Name & " <" & GetButtonText(u.variableId, 0, u.buttonValue) & ">"
                                    End If
                                    ' Access rights come from the reference's restriction, else
                                    ' from the variable's rights.
                                    If u.accessRightRestriction <> "" Then
                                        Menus(Menus.Length - 1).accessRightRestriction = u.accessRightRestriction
                                    Else
                                        Menus(Menus.Length - 1).accessRightRestriction = GetVariable(u.variableId).accessRights
                                    End If
                                    CopyDisplay(u)
                            End Select
                        ' Record item references are swapped for process data like the other
                        ' references and produce one row for the addressed item.
                        Case clsIODD.e_UIRef.UIRecordItemRef
                            Dim v As clsIODD.s_Variable = GetVariable(u.variableId)
                            Select Case v.Datatype.xsitype
                                Case "ProcessDataInUnionT"
                                    Dim ProcessDataIndex As Integer = GetPDIndex()
                                    u.variableId = PDPrefix & IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataIn.id
                                Case "ProcessDataOutUnionT"
                                    Dim ProcessDataIndex As Integer = GetPDIndex()
                                    u.variableId = PDPrefix & IOD.ProfileBody.DeviceFunction.ProcessDataCollection(ProcessDataIndex).ProcessDataOut.id
                            End Select
                            ReDim Preserve Menus(Menus.Length)
                            Menus(Menus.Length - 1) = New s_Menu
                            GetmPath(mPath)
                            Menus(Menus.Length - 1).subindex = u.subindex
                            Menus(Menus.Length - 1).VariableId = u.variableId
                            ' Named from both texts joined by a dot, for example "Settings.Mode".
                            Menus(Menus.Length - 1).Name = GetText(GetVariable(u.variableId).Name.textId) & "." & GetText(GetRecordItem(u.variableId, u.subindex).Name.textId)
                            If u.displayFormat = "Button" Then
                                Menus(Menus.Length - 1).Name = Menus(Menus.Length - 1).Name & " <" & GetButtonText(u.variableId, u.subindex, u.buttonValue) & ">"
                            End If
                            ' Access rights fall back from the reference to the record item and
                            ' then to the variable.
                            If u.accessRightRestriction <> "" Then
                                Menus(Menus.Length - 1).accessRightRestriction = u.accessRightRestriction
                            Else
                                If GetRecordItem(u.variableId, u.subindex).accessRightRestriction <> "" Then
                                    Menus(Menus.Length - 1).accessRightRestriction = GetRecordItem(u.variableId, u.subindex).accessRightRestriction
                                Else
                                    Menus(Menus.Length - 1).accessRightRestriction = GetVariable(u.variableId).accessRights
                                End If
                            End If
                            CopyDisplay(u)
                    End Select
                Next
                '
                Exit For
            End If
        Next
    End Sub
    '
    Private Function GetButtonText(ByVal variableId As String, ByVal subindex As Integer, ByVal buttonValue As String) As String
        ' Subindex 0 searches the variable's single values, any other subindex the record item's
        ' simple datatype. The first entry whose value string equals buttonValue gives the
        ' localized text; otherwise an empty string is returned.
        If subindex = 0 Then
            Dim v As clsIODD.s_Variable = GetVariable(variableId)
            If Not IsNothing(v.Datatype.SingleValue) Then
                For Each sv As clsIODD.s_SingleValue In v.Datatype.SingleValue
                    If sv.value = buttonValue Then
                        Return GetText(sv.Name.textId)
                    End If
                Next
            End If
        Else
            Dim ri As clsIODD.s_RecordItem = GetRecordItem(variableId, subindex)
            If Not IsNothing(ri.SimpleDatatype.SingleValue) Then
                For Each sv As clsIODD.s_SingleValue In ri.SimpleDatatype.SingleValue
                    If sv.value = buttonValue Then
                        Return GetText(sv.Name.textId)
                    End If
                Next
            End If
        End If
        Return ""
    End Function
    '
    Private Sub GetmPath(ByRef mPath As s_Menu)
        ' Copies all five path keys from mPath onto the last row, so the caller must append that
        ' row first.
        Menus(Menus.Length - 1).Level1 = mPath.Level1
        Menus(Menus.Length - 1).Level2 = mPath.Level2
        Menus(Menus.Length - 1).Level3 = mPath.Level3
        Menus(Menus.Length - 1).Level4 = mPath.Level4
        Menus(Menus.Length - 1).Level5 = mPath.Level5
        '
    End Sub
    '
    Private Sub SetmPath(ByRef mPath As s_Menu)
        ' The reverse of GetmPath: captures the last row's path so later rows of the same menu or
        ' record can reuse it.
        mPath.Level1 = Menus(Menus.Length - 1).Level1
        mPath.Level2 = Menus(Menus.Length - 1).Level2
        mPath.Level3 = Menus(Menus.Length - 1).Level3
        mPath.Level4 = Menus(Menus.Length - 1).Level4
        mPath.Level5 = Menus(Menus.Length - 1).Level5
        '
    End Sub
    '
    Private Sub CopyDisplay(ByRef ref As Object)
        ' The parameter is Object and read late-bound, so any reference with buttonValue,
        ' displayFormat, gradient, offset and unitCode members works; a missing member fails only
        ' at run time.
        Menus(Menus.Length - 1).buttonValue = ref.buttonValue
        Menus(Menus.Length - 1).displayFormat = ref.displayFormat
        ' Val reads the leading number of the text and gives 0 for empty or non-numeric text, so
        ' "0.5" becomes 0.5 and "" becomes 0.
        Menus(Menus.Length - 1).gradient = Val(ref.gradient)
        Menus(Menus.Length - 1).offset = Val(ref.offset)
        Menus(Menus.Length - 1).unitCode = ref.unitCode
    End Sub

    ''' <summary>
    ''' After IODDRead, this collection also holds the merged standard-definition texts.
    ''' </summary>
    Public Function ExternalTextCollection() As clsIODD.s_ExternalTextCollection
        Return IOD.ExternalTextCollection
        '
    End Function
    '
    Public ReadOnly Property GetText(ByVal TextId As String) As String
        Get
            ' Resolves a text id in IOD's text collection, which IODDRead extends with the
            ' standard-definition texts.
            Return IOD.GetInternationalText(TextId, IOD.ExternalTextCollection)
            '
        End Get
    End Property
    '
    Public ReadOnly Property GetUnitAbbr(ByVal unitCode As String) As String
        Get
            ' Linear scan of the standard unit table; an unknown code gives an empty string.
            For Each u As clsIODDUnits.s_Unit In IODUnits.UnitCollection
                If u.Code = unitCode Then
                    Return u.Abbr
                    '
                End If
            Next

            Return ""
        End Get
    End Property
    '
    Public ReadOnly Property GetUnitText(ByVal unitCode As String) As String
        Get
            ' Unit texts come from the unit definitions' own text collection, not from IOD's.
            For Each u As clsIODDUnits.s_Unit In IODUnits.UnitCollection
                If u.Code = unitCode Then
                    Return IOD.GetInternationalText(u.textId, IODUnits.ExternalTextCollection)
                    '
                End If
            Next

            Return ""
        End Get
    End Property
    '
    Public ReadOnly Property GetProcessDataRecordItemInfo(ByVal id As String, ByVal subindex As String) As clsIODD.s_ProcessDataRecordItemInfo
        Get
            ' Drops the first PDPrefix.Length characters, so PDPrefix & "PD_In" becomes "PD_In",
            ' the id used in the process-data reference collection. The first record item info
            ' with a matching subindex is returned, otherwise a default one.
            Dim ProcessDataInOutId As String = Mid(id, PDPrefix.Length + 1)
            If Not IsNothing(IOD.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection) Then
                For Each pd As clsIODD.s_ProcessDataRef In IOD.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection
                    If pd.ProcessDataInOutId = ProcessDataInOutId Then
                        If Not IsNothing(pd.ProcessDataRecordItemInfo) Then
                            For Each pdri As clsIODD.s_ProcessDataRecordItemInfo In pd.ProcessDataRecordItemInfo
                                If pdri.subindex = subindex Then
                                    Return pdri
                                End If
                            Next
                        End If
                    End If
                Next
            End If
            '
            Dim retvar As New clsIODD.s_ProcessDataRecordItemInfo
            Return retvar
            '
        End Get
    End Property
    '
    Public Function IODDRead(ByVal Datei As String) As clsErr.s_result
        ' Loads a full description. The order matters: the file type is checked, then the main and
        ' language files are read into a new clsIODD, then standard definitions and units are read
        ' from a temporary folder. vVariables is rebuilt and set to defaults only after all of
        ' these have succeeded. Each failure returns its code with the failing file in Text.
        IOD = New clsIODD
        ' Files that are not a device description are rejected with fileTypeError before any
        ' parsing. IODDType.Version later names the matching standard definition files.
        Dim IODDType As clsIODD.sIODDType = IOD.GetIODDType(Datei)
        If IODDType.IODDType <> clsIODD.eIODDType.IODevice Then
            Dim result As clsErr.s_result
            result.Code = clsErr.Code.fileTypeError
            result.Text = Datei
            Return result
        End If
        '
        IODDRead.Code = IOD.ReadIODD(Datei)
        If IODDRead.Code <> clsErr.Code.ok Then
            IODDRead.Text = Datei
            Return IODDRead
        End If
        '
        'Now get the language files
        vLanguageFiles = IOD.GetLanguageFiles(Datei)
        ' Each language file is read into the same IOD, and the first failing file ends the load.
        For i = 0 To vLanguageFiles.Length - 1
            IODDRead.Code = IOD.ReadIODDLang(vLanguageFiles(i).FullName, 0)
            If IODDRead.Code <> clsErr.Code.ok Then
                IODDRead.Text = vLanguageFiles(i).FullName
                Return IODDRead
            End If
        Next
        '
        If IODDVersion = "1.0.1" Then
            ' Only for version 1.0.1: the ProcessDataUI file name is the description path with its
            ' last four characters replaced, so "Dev.xml" gives "Dev-ProcessDataUI.xml". Dir
            ' returns an empty string when the file is absent, which skips this step.
            Dim pUiDatei As String = Mid(Datei, 1, Datei.Length - 4) & "-ProcessDataUI.xml"
            If Dir(pUiDatei, FileAttribute.Normal) <> "" Then
                If IOD.ReadIODDProcessDataUI(pUiDatei, 0) = clsErr.Code.ok Then
                    ' A successfully read companion file is listed with the language files so
                    ' LanguageFiles reports it too. A failed read is passed over without an error.
                    ReDim Preserve vLanguageFiles(vLanguageFiles.Length)
                    vLanguageFiles(vLanguageFiles.Length - 1) = My.Computer.FileSystem.GetFileInfo(pUiDatei)
                End If
            End If
        End If

        '
        '
        Dim TempFolder As New clsTempFolder
        ' CreateTempFolder must succeed before the definition files are read from TempPath. From
        ' here on, every return path removes the folder.
        If TempFolder.CreateTempFolder(TempPath) = False Then
            IODDRead.Code = clsErr.Code.cantCreateTempFolder
            IODDRead.Text = TempPath
            Return IODDRead
        End If
        '
        IODDRead.Code = IODStdDef.ReadIODDStdDef(TempPath & "\IODD-StandardDefinitions" & IODDType.Version & ".xml")
        ' Text holds only the file name here, while earlier failures report the full path.
        If IODDRead.Code <> clsErr.Code.ok Then
            IODDRead.Text = "IODD-StandardDefinitions" & IODDType.Version & ".xml"
            TempFolder.RemoveTempFolder(TempPath)
            Return IODDRead
        End If
        ' Add the language definitions from the std definitions to IOD definitions
        Dim found As Boolean
        Dim v As Integer
        ' Merges the standard-definition texts into IOD's collection so GetText resolves both. A
        ' language missing from IOD is appended with an empty text list, then all of that
        ' language's standard texts are appended, without checking for ids already present.
        For Each l As clsIODD.s_Language In IODStdDef.ExternalTextCollection.Language
            found = False
            ' Exit For leaves v at the matching language, and an append sets it to the new last
            ' index, so the text loop below writes into the right language.
            For v = 0 To IOD.ExternalTextCollection.Language.Length - 1
                If l.xmllang = IOD.ExternalTextCollection.Language(v).xmllang Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then
                ReDim Preserve IOD.ExternalTextCollection.Language(IOD.ExternalTextCollection.Language.Length)
                v = IOD.ExternalTextCollection.Language.Length - 1
                IOD.ExternalTextCollection.Language(v).xmllang = l.xmllang
                ReDim IOD.ExternalTextCollection.Language(v).Text(-1)
            End If
            For Each t As clsIODD.s_Text In l.Text
                ReDim Preserve IOD.ExternalTextCollection.Language(v).Text(IOD.ExternalTextCollection.Language(v).Text.Length)
                IOD.ExternalTextCollection.Language(v).Text(IOD.ExternalTextCollection.Language(v).Text.Length - 1) = t
            Next
        Next
        '
        ' ---------------- read standard units
        IODDRead.Code = IODUnits.ReadIODDUnitDef(TempPath & "\IODD-StandardUnitDefinitions" & IODDType.Version & ".xml")
        ' Both failure returns remove the temporary folder before returning.
        If IODDRead.Code <> clsErr.Code.ok Then
            IODDRead.Text = "IODD-StandardUnitDefinitions" & IODDType.Version & ".xml"
            TempFolder.RemoveTempFolder(TempPath)
            Return IODDRead
        End If
        '
        TempFolder.RemoveTempFolder(TempPath)
        '
        vVariables = New clsIODD.s_Variable() {}
        ' The field is passed ByRef, so the builders' ReDim Preserve calls grow it directly.
        ' GetOffsets and InitInstanceData inside the builder address vVariables by name, which is
        ' the same storage.
        GetVariableCollectionFromIODD(IOD, IODStdDef, vVariables)
        ' Relies on the value arrays that InitInstanceData sized inside the builder call above.
        SetVariableCollectionValuesToDefault()
        '
        IODDRead.Code = clsErr.Code.ok
        IODDRead.Text = ""
        Return IODDRead
    End Function

    Public Function IODDReadCatalogData(ByVal Datei As String) As clsErr.s_result
        ' Reads only catalog data and language files. It neither merges standard texts nor touches
        ' vVariables.
        IOD = New clsIODD
        Dim IODDType As clsIODD.sIODDType = IOD.GetIODDType(Datei)
        If IODDType.IODDType <> clsIODD.eIODDType.IODevice Then
            Dim result As clsErr.s_result
            result.Code = clsErr.Code.fileTypeError
            result.Text = Datei
            Return result
        End If
        '
        IODDReadCatalogData.Code = IOD.ReadIODDCatalog(Datei)
        If IODDReadCatalogData.Code <> clsErr.Code.ok Then
            IODDReadCatalogData.Text = Datei
            Return IODDReadCatalogData
        End If
        '
        'Now get the language files
        vLanguageFiles = IOD.GetLanguageFiles(Datei)
        For i = 0 To vLanguageFiles.Length - 1
            IODDReadCatalogData.Code = IOD.ReadIODDLang(vLanguageFiles(i).FullName, 0)
            If IODDReadCatalogData.Code <> clsErr.Code.ok Then
                IODDReadCatalogData.Text = vLanguageFiles(i).FullName
                Return IODDReadCatalogData
            End If
        Next

        IODDReadCatalogData.Code = clsErr.Code.ok
        IODDReadCatalogData.Text = ""
        Return IODDReadCatalogData
    End Function
    '
    Public Function IODDReadForImport(ByVal Datei As String) As clsErr.s_result
        ' Same flow as the catalog read, but with the import readers for the main and language
        ' files; no variables are built and no standard definitions are read.
        IOD = New clsIODD
        Dim IODDType As clsIODD.sIODDType = IOD.GetIODDType(Datei)
        If IODDType.IODDType <> clsIODD.eIODDType.IODevice Then
            Dim result As clsErr.s_result
            result.Code = clsErr.Code.fileTypeError
            result.Text = Datei
            Return result
        End If
        '
        IODDReadForImport.Code = IOD.ReadIODDForImport(Datei)
        If IODDReadForImport.Code <> clsErr.Code.ok Then
            IODDReadForImport.Text = Datei
            Return IODDReadForImport
        End If
        '
        'Now get the language files
        vLanguageFiles = IOD.GetLanguageFiles(Datei)
        For i = 0 To vLanguageFiles.Length - 1
            ' Language files use the import reader here as well, and the first failure ends the
            ' load.
            IODDReadForImport.Code = IOD.ReadIODDLangForImport(vLanguageFiles(i).FullName, 0)
            If IODDReadForImport.Code <> clsErr.Code.ok Then
                IODDReadForImport.Text = vLanguageFiles(i).FullName
                Return IODDReadForImport
            End If
        Next
        '
        IODDReadForImport.Code = clsErr.Code.ok
        IODDReadForImport.Text = ""
        Return IODDReadForImport
    End Function
    '
    Public Function IODDInstanceRead(ByRef sProject As String, ByVal Path As String) As clsErr.Code
        ' Restores instance values from project XML under Path\InstanceData, in the layout
        ' IODDInstanceWrite produces. Every value goes through the VariableValue setter with Check
        ' False, so device values stay as they are and ids absent from vVariables change nothing.
        Dim vCRC As String
        Dim rPath As String = Path & "\InstanceData\Stamp"
        vCRC = xLib.XmlGetValue(sProject, rPath, "CRC")
        ' Val gives 0 for a missing or non-numeric CRC. Any mismatch with the loaded stamp rejects
        ' the whole file before a single value is set.
        Dim crc As Double = Val(vCRC)
        If crc <> DocumentInfo.Stamp.crc Then Return clsErr.Code.crcError

        Dim tPath As String = Path & "\InstanceData\Variables\Variable"
        ' The loop below addresses the elements by index, from Variable(0) to Variable(count-1).
        Dim varCount As Integer = xLib.XmlGetNumberOfElements(sProject, tPath)
        '
        Dim varId As String
        Dim varXsitype As String
        Dim itemCount As Integer
        Dim rItemPath As String
        Dim subindex As String
        Dim value As String
        Dim varValue As String
        '
        For vnr = 0 To varCount - 1
            tPath = Path & "\InstanceData\Variables\Variable(" & vnr & ")"
            varId = xLib.XmlGetValue(sProject, tPath, "id")
            varXsitype = xLib.XmlGetValue(sProject, tPath, "xsitype")
            '
            Select Case varXsitype
                Case "RecordT"
                    rItemPath = tPath & "\RecordItems\RecordItem"
                    itemCount = xLib.XmlGetNumberOfElements(sProject, rItemPath)
                    For i = 0 To itemCount - 1

                        subindex = xLib.XmlGetValue(sProject, rItemPath & "(" & i & ")", "subindex")
                        value = xLib.XmlGetValue(sProject, rItemPath & "(" & i & ")", "value")
                        ' CInt fails on a non-numeric subindex attribute. Each record item is
                        ' written separately by its subindex.
                        VariableValue(varId, CInt(subindex), False) = value
                    Next
                Case "ArrayT"
                    rItemPath = tPath & "\ArrayElements\ArrayElement"
                    itemCount = xLib.XmlGetNumberOfElements(sProject, rItemPath)
                    For i = 0 To itemCount - 1
                        subindex = xLib.XmlGetValue(sProject, rItemPath & "(" & i & ")", "subindex")
                        value = xLib.XmlGetValue(sProject, rItemPath & "(" & i & ")", "value")
                        VariableValue(varId, CInt(subindex), False) = value
                    Next
                ' Process-data unions and entries without a type carry no stored value and are
                ' skipped.
                Case "ProcessDataInUnionT"
                Case "ProcessDataOutUnionT"
                Case ""
                Case Else
                    ' simple variable
                    varValue = xLib.XmlGetValue(sProject, tPath, "value")
                    ' Simple variables carry their value as an attribute of the Variable element
                    ' and go into slot 0.
                    VariableValue(varId, 0, False) = varValue
            End Select
            '
        Next
        Return clsErr.Code.ok
    End Function
    '
    Public Function IODDInstanceWrite(ByRef XMLobj As XmlTextWriter) As clsErr.Code
        ' Writes an InstanceData element holding a Stamp with the CRC and one Variable element per
        ' variable that is not write-only. The writer itself is opened and closed by the caller.
        With XMLobj
            .WriteStartElement("InstanceData")
            '
            .WriteStartElement("Stamp")
            ' IODDInstanceRead reads this back with Val and needs it to equal the loaded stamp
            ' before it restores anything.
            .WriteAttributeString("CRC", CStr(DocumentInfo.Stamp.crc))
            .WriteEndElement()
            '
            .WriteStartElement("Variables")
            '
            'Now save all variables for the the instance data
            For Each v As clsIODD.s_Variable In vVariables
                If v.accessRights <> "wo" Then
                    .WriteStartElement("Variable")
                    .WriteAttributeString("id", v.id)
                    .WriteAttributeString("xsitype", v.Datatype.xsitype)
                    ' Records store their items by subindex, and arrays store elements with
                    ' 1-based subindices, so slot 0 becomes subindex 1. Simple types get a value
                    ' attribute, while process-data unions get only id and xsitype.
                    Select Case v.Datatype.xsitype
                        Case "RecordT"
                            .WriteStartElement("RecordItems")
                            For Each ri As clsIODD.s_RecordItem In v.Datatype.RecordItem
                                ' Write-only record items are left out even when their record is
                                ' stored.
                                If ri.accessRightRestriction <> "wo" Then
                                    .WriteStartElement("RecordItem")
                                    .WriteAttributeString("subindex", CStr(ri.subindex))
                                    .WriteAttributeString("value", ri._InstanceValue)
                                    .WriteEndElement()
                                End If
                            Next
                            .WriteEndElement()
                        Case "ArrayT"
                            .WriteStartElement("ArrayElements")
                            For element = 0 To v.Datatype.count - 1
                                If v.accessRights <> "wo" Then
                                    .WriteStartElement("ArrayElement")
                                    .WriteAttributeString("subindex", CStr(element + 1))
                                    .WriteAttributeString("value", v._InstanceValue(element))
                                    .WriteEndElement()
                                End If
                            Next
                            .WriteEndElement()
                        Case "ProcessDataInUnionT", "ProcessDataOutUnionT"
                        Case Else
                            .WriteAttributeString("value", v._InstanceValue(0))
                    End Select
                    .WriteEndElement()
                End If
            Next
            ' Closes Variables first, then InstanceData, matching the two start elements above.
            .WriteEndElement()
            .WriteEndElement()
        End With
        Return clsErr.Code.ok
    End Function

    Private Sub GetVariableCollectionFromIODD(ByRef IOD As clsIODD, ByRef IODStdDef As clsIODD_StandardDefinitions, ByRef Variables() As clsIODD.s_Variable)
        ' Appends standard variable references, standard direct parameters, device variables and
        ' then process data, in that order. Because GetVariable returns the first match, this
        ' order decides which entry wins on duplicate ids. Record bit offsets are filled only for
        ' version "1.0", and InitInstanceData sizes the value arrays after every entry exists.
        GetStdVariableRefFromIODD(IOD, IODStdDef, Variables)
        GetStdDirectParameterRefFromIODD(IOD, Variables)
        GetVariableFromIODD(IOD, Variables)
        '
        GetProcessDataAsVariables(IOD, Variables)
        '
        If IOD.IODDVersion = "1.0" Then
            GetOffsets(Variables)
        End If
        '
        InitInstanceData(Variables)

    End Sub
    '
    'Collect all variables from IODD and StandardDefinitions
    Private Sub GetStdVariableRefFromIODD(ByRef IOD As clsIODD, ByRef IODStdDef As clsIODD_StandardDefinitions, ByRef Variables() As clsIODD.s_Variable)
        ' For each standard reference, the matching standard definition supplies type, rights and
        ' name. The reference supplies the id, the default value and which value lists apply.
        If Not IsNothing(IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
            For Each sr As clsIODD.s_StdVariableRef In IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
                ' The entry is appended before its definition is searched, so a reference without
                ' a matching standard definition leaves an entry with only its empty value lists
                ' set.
                ReDim Preserve Variables(Variables.Length)
                Dim n As Integer = Variables.Length - 1
                ' Set up the variable
                Variables(n).Datatype.SingleValue = {}
                ' Both lists start empty so the ReDim Preserve appends below have an array to
                ' grow.
                Variables(n).Datatype.ValueRange = {}
                For Each var As clsIODD.s_Variable In IODStdDef.VariableCollection.Variable
                    If var.id = sr.id Then

                        Variables(n).id = sr.id
                        Variables(n).defaultValue = sr.defaultValue
                        ' Overwrite definitions from standard definitions
                        If Not IsNothing(sr.StdSingleValueRef) Then
                            ' Only the standard single values the reference names are kept, in the
                            ' reference's order, taking the first value match per reference.
                            For Each ssr As clsIODD.s_StdSingleValueRef In sr.StdSingleValueRef
                                For Each ssv As clsIODD.s_SingleValue In var.Datatype.SingleValue
                                    If ssv.value = ssr.value Then
                                        ReDim Preserve Variables(n).Datatype.SingleValue(Variables(n).Datatype.SingleValue.Length)
                                        Variables(n).Datatype.SingleValue(Variables(n).Datatype.SingleValue.Length - 1) = ssv
                                        Exit For
                                    End If
                                Next
                            Next
                        End If
                        If Not IsNothing(sr.StdValueRangeRef) Then
                            For Each ssr As clsIODD.s_StdValueRangeRef In sr.StdValueRangeRef
                                For Each vr As clsIODD.s_ValueRange In var.Datatype.ValueRange
                                    ' Value ranges are matched on lowerValue alone.
                                    If vr.lowerValue = ssr.lowerValue Then
                                        ReDim Preserve Variables(n).Datatype.ValueRange(Variables(n).Datatype.ValueRange.Length)
                                        Variables(n).Datatype.ValueRange(Variables(n).Datatype.ValueRange.Length - 1) = vr
                                        Exit For
                                    End If
                                Next
                            Next
                        End If
                        ' Add the definitions from the profile
                        If Not IsNothing(sr.SingleValue) Then
                            ' Values defined inline in the reference are appended after the
                            ' selected standard ones.
                            For Each ssv As clsIODD.s_SingleValue In sr.SingleValue
                                ReDim Preserve Variables(n).Datatype.SingleValue(Variables(n).Datatype.SingleValue.Length)
                                Variables(n).Datatype.SingleValue(Variables(n).Datatype.SingleValue.Length - 1) = ssv
                            Next
                        End If
                        If Not IsNothing(sr.ValueRange) Then
                            For Each ssv As clsIODD.s_ValueRange In sr.ValueRange
                                ReDim Preserve Variables(n).Datatype.ValueRange(Variables(n).Datatype.ValueRange.Length)
                                Variables(n).Datatype.ValueRange(Variables(n).Datatype.ValueRange.Length - 1) = ssv
                            Next
                        End If
                        '
                        Variables(n).index = var.index
                        ' Index, flags, rights, name and type name always come from the standard
                        ' definition, not from the reference.
                        Variables(n).dynamic = var.dynamic
                        Variables(n)._IsCondition = var._IsCondition ' in PDU an additional condition with parm 157 ???
                        Variables(n)._ConditionSubindex = var._ConditionSubindex
                        Variables(n).accessRights = var.accessRights
                        Variables(n).Name = var.Name
                        Variables(n).Datatype.xsitype = var.Datatype.xsitype
                        Variables(n).Datatype.Name = var.Datatype.Name
                        ' Records take their items and subindex access, arrays their element type
                        ' and count, and simple types their bit length, encoding and fixed length.
                        Select Case var.Datatype.xsitype
                            Case "RecordT"
                                Variables(n).Datatype.RecordItem = var.Datatype.RecordItem
                                Variables(n).Datatype.subindexAccessSupported = var.Datatype.subindexAccessSupported
                                Variables(n).RecordItemInfo = var.RecordItemInfo
                            Case "ArrayT"
                                Variables(n).Datatype.SimpleDatatype = var.Datatype.SimpleDatatype
                                Variables(n).Datatype.count = var.Datatype.count
                            Case Else
                                Variables(n).Datatype.bitLength = var.Datatype.bitLength
                                Variables(n).Datatype.encoding = var.Datatype.encoding
                                ' A non-empty fixedLengthRestriction can only shrink the standard
                                ' length. Restriction "16" on a standard 32 gives 16, while "64"
                                ' keeps 32. CByte needs the restriction to fit 0 to 255.
                                If sr.fixedLengthRestriction <> "" And Val(sr.fixedLengthRestriction) < Val(var.Datatype.fixedLength) Then
                                    Variables(n).Datatype.fixedLength = CByte(sr.fixedLengthRestriction)
                                Else
                                    Variables(n).Datatype.fixedLength = var.Datatype.fixedLength
                                End If
                        End Select
                        '
                        Exit For
                        '
                    End If
                Next
            Next
        End If
    End Sub
    '
    Private Sub GetStdDirectParameterRefFromIODD(ByRef IOD As clsIODD, ByRef Variables() As clsIODD.s_Variable)
        ' Direct parameter references bring their own rights, type, defaults and flags, and index
        ' is set to 1 for every one of them.
        If Not IsNothing(IOD.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef) Then
            For Each sr As clsIODD.s_StdDirectParameterRef In IOD.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef
                ReDim Preserve Variables(Variables.Length)
                Dim n As Integer = Variables.Length - 1
                Variables(n).accessRights = sr.accessRights
                ' The type comes from the datatype collection when referenced, otherwise it is the
                ' inline one.
                If sr.DatatypeRef.datatypeId <> "" Then
                    Variables(n).Datatype = DataType(IOD, sr.DatatypeRef.datatypeId)
                Else
                    Variables(n).Datatype = sr.Datatype
                End If
                Variables(n).defaultValue = sr.defaultValue
                Variables(n).dynamic = sr.dynamic
                Variables(n).id = sr.id
                Variables(n).Name = sr.Name
                Variables(n).RecordItemInfo = sr.RecordItemInfo
                '
                Variables(n)._IsCondition = sr._IsCondition
                Variables(n)._ConditionSubindex = sr._ConditionSubindex
                '
                ' Record parameter can have datarecordtype info changing data type
                ' that's necessary for creating the Instance data of a record
                Variables(n).index = 1
                '
                Select Case Variables(n).Datatype.xsitype
                    ' Each record item with a datatype reference gets its simple type resolved.
                    ' RecordItemInfo entries then override item defaults by subindex, and
                    ' SetVariableCollectionValuesToDefault later copies those _defaultValue fields
                    ' into the values.
                    Case "RecordT"
                        ' Get simpletype in record 
                        For i = 0 To Variables(n).Datatype.RecordItem.Length - 1
                            If Variables(n).Datatype.RecordItem(i).DatatypeRef.datatypeId <> "" Then
                                Variables(n).Datatype.RecordItem(i).SimpleDatatype = SimpleDataType(IOD, Variables(n).Datatype.RecordItem(i).DatatypeRef.datatypeId)
                            End If
                        Next
                        ' Overwrite actual parameter data
                        If Not IsNothing(sr.RecordItemInfo) Then
                            For Each ri As clsIODD.s_RecordItemInfo In sr.RecordItemInfo
                                For i = 0 To Variables(n).Datatype.RecordItem.Length - 1
                                    If Variables(n).Datatype.RecordItem(i).subindex = ri.subindex Then
                                        Variables(n).Datatype.RecordItem(i)._defaultValue = ri.defaultValue
                                    End If
                                Next
                            Next
                        End If
                    Case "ArrayT"
                        ' The element type is resolved field by field from the datatype
                        ' collection. The loop has no Exit For, so with duplicate ids the last
                        ' match is used.
                        If Variables(n).Datatype.DatatypeRef.datatypeId <> "" Then
                            If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                For Each dt As clsIODD.s_Datatype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                    If dt.id = Variables(n).Datatype.DatatypeRef.datatypeId Then
                                        Variables(n).Datatype.SimpleDatatype.bitLength = dt.bitLength
                                        Variables(n).Datatype.SimpleDatatype.encoding = dt.encoding
                                        Variables(n).Datatype.SimpleDatatype.fixedLength = dt.fixedLength
                                        Variables(n).Datatype.SimpleDatatype.Name = dt.Name
                                        Variables(n).Datatype.SimpleDatatype.SingleValue = dt.SingleValue
                                        Variables(n).Datatype.SimpleDatatype.ValueRange = dt.ValueRange
                                        Variables(n).Datatype.SimpleDatatype.xsitype = dt.xsitype
                                    End If
                                Next
                            End If
                        End If
                End Select
                '
            Next
        End If
        '
    End Sub
    '
    Private Sub GetVariableFromIODD(ByRef IOD As clsIODD, ByRef Variables() As clsIODD.s_Variable)
        ' Each device variable is copied whole. Its type is then replaced by the referenced
        ' datatype when it has a reference, and records and arrays are resolved as for direct
        ' parameters.
        If Not IsNothing(IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For Each sr As clsIODD.s_Variable In IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                ReDim Preserve Variables(Variables.Length)
                Variables(Variables.Length - 1) = sr
                Dim n As Integer = Variables.Length - 1
                ' Without a datatype reference, the inline datatype copied with the variable stays
                ' in place.
                If Variables(n).DatatypeRef.datatypeId <> "" Then
                    Variables(n).Datatype = DataType(IOD, sr.DatatypeRef.datatypeId)
                End If
                '
                Select Case Variables(n).Datatype.xsitype
                    Case "RecordT"
                        ' Get simpletype in record 
                        For i = 0 To Variables(n).Datatype.RecordItem.Length - 1
                            If Variables(n).Datatype.RecordItem(i).DatatypeRef.datatypeId <> "" Then
                                Variables(n).Datatype.RecordItem(i).SimpleDatatype = SimpleDataType(IOD, Variables(n).Datatype.RecordItem(i).DatatypeRef.datatypeId)
                            End If
                        Next
                        ' Overwrite actual parameter data
                        If Not IsNothing(sr.RecordItemInfo) Then
                            For Each ri As clsIODD.s_RecordItemInfo In sr.RecordItemInfo
                                For i = 0 To Variables(n).Datatype.RecordItem.Length - 1
                                    If Variables(n).Datatype.RecordItem(i).subindex = ri.subindex Then
                                        Variables(n).Datatype.RecordItem(i)._defaultValue = ri.defaultValue
                                    End If
                                Next
                            Next
                        End If
                    Case "ArrayT"
                        If Variables(n).Datatype.DatatypeRef.datatypeId <> "" Then
                            If Not IsNothing(IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                For Each dt As clsIODD.s_Datatype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                    If dt.id = Variables(n).Datatype.DatatypeRef.datatypeId Then
                                        Variables(n).Datatype.SimpleDatatype.bitLength = dt.bitLength
                                        Variables(n).Datatype.SimpleDatatype.encoding = dt.encoding
                                        Variables(n).Datatype.SimpleDatatype.fixedLength = dt.fixedLength
                                        Variables(n).Datatype.SimpleDatatype.Name = dt.Name
                                        Variables(n).Datatype.SimpleDatatype.SingleValue = dt.SingleValue
                                        Variables(n).Datatype.SimpleDatatype.ValueRange = dt.ValueRange
                                        Variables(n).Datatype.SimpleDatatype.xsitype = dt.xsitype
                                    End If
                                Next
                            End If
                        End If
                End Select
            Next
        End If
    End Sub
    '
    Private Function DataType(ByRef IOD As clsIODD, ByVal datatypeId As String) As clsIODD.s_Datatype
        ' Returns a copy of the datatype with this id, with RecordItem cloned so each variable
        ' gets its own array instead of the collection's. An unknown id gives a default datatype.
        ' The collection is iterated without a check, so it must not be Nothing.
        For Each dt As clsIODD.s_Datatype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
            If dt.id = datatypeId Then
                Dim retval As clsIODD.s_Datatype = dt
                ' Datatypes without record items are returned as they are.
                If Not IsNothing(dt.RecordItem) Then
                    retval.RecordItem = CType(dt.RecordItem.Clone, clsIODD.s_RecordItem())
                End If
                Return retval
            End If
        Next
        ' The empty default lets callers go on; its xsitype then matches none of the named cases.
        Dim err As New clsIODD.s_Datatype
        Return err
        '
    End Function
    '
    Private Function SimpleDataType(ByRef IOD As clsIODD, ByVal datatypeId As String) As clsIODD.s_SimpleDatatype
        ' Projects the matching datatype's simple fields into a simple datatype, and an unknown id
        ' gives a default one. Like DataType, it iterates the collection without a check.
        For Each dt As clsIODD.s_Datatype In IOD.ProfileBody.DeviceFunction.DatatypeCollection
            If dt.id = datatypeId Then
                Dim retval As clsIODD.s_SimpleDatatype
                retval.bitLength = dt.bitLength
                retval.encoding = dt.encoding
                retval.fixedLength = dt.fixedLength
                retval.id = dt.id
                retval.Name = dt.Name
                retval.SingleValue = dt.SingleValue
                retval.ValueRange = dt.ValueRange
                retval.xsitype = dt.xsitype
                Return retval
            End If
        Next
        Dim err As New clsIODD.s_SimpleDatatype
        Return err
        '
    End Function
    '
    Private Sub GetProcessDataAsVariables(ByRef IOD As clsIODD, ByRef Variables() As clsIODD.s_Variable)
        ' Every process-data set, not just the active one, adds an input and an output variable
        ' with prefixed ids, read-only and dynamic. GetPDIndex chooses among them when they are
        ' used.
        If Not IsNothing(IOD.ProfileBody.DeviceFunction.ProcessDataCollection) Then
            For Each pd As clsIODD.s_ProcessData In IOD.ProfileBody.DeviceFunction.ProcessDataCollection
                ' NOT Condition handled here !!!
                If Not IsNothing(pd.ProcessDataIn) Then
                    ReDim Preserve Variables(Variables.Length)
                    Variables(Variables.Length - 1).index = 40
                    Variables(Variables.Length - 1).accessRights = "ro"
                    ' CType("true", Boolean) evaluates to True, so ReadDynamic lists process data.
                    Variables(Variables.Length - 1).dynamic = CType("true", Boolean)
                    Variables(Variables.Length - 1)._IsCondition = False
                    Variables(Variables.Length - 1)._ConditionSubindex = Nothing
                    Variables(Variables.Length - 1).id = PDPrefix & pd.ProcessDataIn.id
                    Variables(Variables.Length - 1).Name.textId = pd.ProcessDataIn.Name.textId
                    If pd.ProcessDataIn.DatatypeRef.datatypeId <> "" Then
                        Variables(Variables.Length - 1).Datatype = DataType(IOD, pd.ProcessDataIn.DatatypeRef.datatypeId)
                    Else
                        Variables(Variables.Length - 1).Datatype = pd.ProcessDataIn.Datatype
                    End If
                    '
                    With Variables(Variables.Length - 1).Datatype
                        Select Case .xsitype
                            Case "RecordT"
                                ' Record items with a datatype reference get their simple type
                                ' resolved, as for parameters.
                                For i = 0 To Variables(Variables.Length - 1).Datatype.RecordItem.Length - 1
                                    If Variables(Variables.Length - 1).Datatype.RecordItem(i).DatatypeRef.datatypeId <> "" Then
                                        Variables(Variables.Length - 1).Datatype.RecordItem(i).SimpleDatatype = SimpleDataType(IOD, Variables(Variables.Length - 1).Datatype.RecordItem(i).DatatypeRef.datatypeId)
                                    End If
                                Next
                        End Select
                    End With
                End If
                '
                If Not IsNothing(pd.ProcessDataOut) Then
                    ' Output data follows the same steps as input, with index 41.
                    ReDim Preserve Variables(Variables.Length)
                    Variables(Variables.Length - 1).index = 41
                    Variables(Variables.Length - 1).accessRights = "ro"
                    Variables(Variables.Length - 1).dynamic = CType("true", Boolean)
                    Variables(Variables.Length - 1).id = PDPrefix & pd.ProcessDataOut.id
                    Variables(Variables.Length - 1).Name.textId = pd.ProcessDataOut.Name.textId
                    If pd.ProcessDataOut.DatatypeRef.datatypeId <> "" Then
                        Variables(Variables.Length - 1).Datatype = DataType(IOD, pd.ProcessDataOut.DatatypeRef.datatypeId)
                    Else
                        Variables(Variables.Length - 1).Datatype = pd.ProcessDataOut.Datatype
                    End If
                    '
                    With Variables(Variables.Length - 1).Datatype
                        Select Case .xsitype
                            Case "RecordT"
                                For i = 0 To Variables(Variables.Length - 1).Datatype.RecordItem.Length - 1
                                    If Variables(Variables.Length - 1).Datatype.RecordItem(i).DatatypeRef.datatypeId <> "" Then
                                        Variables(Variables.Length - 1).Datatype.RecordItem(i).SimpleDatatype = SimpleDataType(IOD, Variables(Variables.Length - 1).Datatype.RecordItem(i).DatatypeRef.datatypeId)
                                    End If
                                Next
                        End Select
                    End With
                End If
            Next
        End If
        '
    End Sub
    '
    Private Sub SetVariableCollectionValuesToDefault()
        ' Records take each item's own _defaultValue, arrays repeat the variable's defaultValue in
        ' every element, and simple types set slot 0; instance and device values start out equal.
        ' This needs the arrays that InitInstanceData created.
        For i = 0 To vVariables.Length - 1
            Select Case vVariables(i).Datatype.xsitype
                Case "RecordT"
                    For n = 0 To vVariables(i).Datatype.RecordItem.Length - 1
                        vVariables(i).Datatype.RecordItem(n)._InstanceValue = vVariables(i).Datatype.RecordItem(n)._defaultValue
                        vVariables(i).Datatype.RecordItem(n)._DeviceValue = vVariables(i).Datatype.RecordItem(n)._defaultValue
                    Next
                Case "ArrayT"
                    ' Bounded by count, the same size InitInstanceData gave both arrays.
                    For n = 0 To vVariables(i).Datatype.count - 1
                        vVariables(i)._InstanceValue(n) = vVariables(i).defaultValue
                        vVariables(i)._DeviceValue(n) = vVariables(i).defaultValue
                    Next
                Case Else
                    vVariables(i)._InstanceValue(0) = vVariables(i).defaultValue
                    vVariables(i)._DeviceValue(0) = vVariables(i).defaultValue
            End Select
        Next
    End Sub
    '
    Private Sub GetOffsets(ByRef Variables() As clsIODD.s_Variable)
        ' Fills missing record item bit offsets by packing items in declaration order. A running
        ' offset starts at 0: an item without an offset gets it, an explicit offset at or beyond
        ' it moves it there, and a smaller one raises a message box and leaves it. Each item's bit
        ' length is then added. Items of 8 and 16 bits get "0" and "8", and a third with "32"
        ' moves it to 32.
        Dim olddt As New clsDataTypes
        For i = 0 To vVariables.Length - 1
            If vVariables(i).Datatype.xsitype = "RecordT" Then
                Dim offs As Integer = 0
                For n = 0 To vVariables(i).Datatype.RecordItem.Length - 1
                    If vVariables(i).Datatype.RecordItem(n).bitOffset = "" Then
                        '??? use old mechanism depend on order
                        vVariables(i).Datatype.RecordItem(n).bitOffset = CStr(offs)
                    Else
                        If CDbl(vVariables(i).Datatype.RecordItem(n).bitOffset) >= offs Then
                            offs = CInt(vVariables(i).Datatype.RecordItem(n).bitOffset)
                        Else
                            MsgBox("system error: overlapping bitoffset in Record: " & vVariables(i).id, MsgBoxStyle.Critical, Nothing)
                        End If

                    End If
                    ' The bit length of each item comes from clsDataTypes for its simple datatype.
                    offs += olddt.GetBitLengthOfType(vVariables(i).Datatype.RecordItem(n).SimpleDatatype)
                Next
            End If
        Next
    End Sub
    '
    Private Sub InitInstanceData(ByRef Variables() As clsIODD.s_Variable)
        ' Arrays get count slots for instance and device values, so count 4 gives indices 0 to 3.
        ' Every other type, records included, gets a single slot, because record values live in
        ' their items.
        For i = 0 To vVariables.Length - 1
            If vVariables(i).Datatype.xsitype = "ArrayT" Then
                ReDim vVariables(i)._DeviceValue(vVariables(i).Datatype.count - 1)
                ReDim vVariables(i)._InstanceValue(vVariables(i).Datatype.count - 1)
            Else
                ReDim vVariables(i)._DeviceValue(0)
                ReDim vVariables(i)._InstanceValue(0)
            End If
        Next
    End Sub
    '
End Class
