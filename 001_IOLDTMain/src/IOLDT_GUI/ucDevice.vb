Namespace Global.IOLDT_GUI

    ''' <summary>
    ''' Device panel of a device window: the IODD's menus of the user role (identification,
    ''' parameter, observation, diagnosis), each a page of the variables and record items with the
    ''' values, access rights and states the device object holds, the process data, and the
    ''' device's own plug-in where its type names one. A value edited here goes into the device
    ''' object as changed (PutValueUI); the device window writes it. Headings of the menus fold
    ''' with a click. Written only as far as the device window calls it.
    ''' </summary>
    Public Class ucDevice
        Inherits UserControl

        Public Delegate Sub dlg_CheckChanged()

        ''' <summary>
        ''' What a grid row shows: a menu heading (its number on the page), or one value of a
        ''' variable (Index, Subindex) or of the process data (PD), with the reference's display
        ''' data. Ancestors are the headings the row folds with.
        ''' </summary>
        Private Class clsRow
            Public Heading As Integer = -1
            Public Ancestors As List(Of Integer)
            Public Index As Integer
            Public Subindex As Integer
            Public PD As IOLDT_D.clsVariableInstance
            Public displayFormat As String = ""
            Public gradient As String = ""
            Public offset As String = ""
            Public ButtonValue As String = ""
        End Class

        ''' <summary>
        ''' The pages, named as the collapse states the device keeps for them.
        ''' </summary>
        Private Shared ReadOnly Pages() As String = {"Identification", "Parameter", "Observation", "Diagnosis", "ProcessData"}

        Private ReadOnly Head As New Label With {.Dock = DockStyle.Top, .Height = 40}
        Private ReadOnly Status As New Label With {.Dock = DockStyle.Bottom, .Height = 20, .ForeColor = Color.DarkRed}
        Private WithEvents Tabs As New TabControl With {.Dock = DockStyle.Fill}
        Private ReadOnly Grids As New Dictionary(Of String, DataGridView)
        Private ReadOnly Collapsed As New Dictionary(Of String, List(Of Integer))
        Private vD As IOLDT_D.Device_Interface
        Private DF As IOLDT_DC.clsDeviceType.clsDeviceFunction
        Private CheckChanged As dlg_CheckChanged
        Private UserRole As IOLDT_D.Device_Interface.eUserRole
        Private State As String = ""
        Private WrongDevice As Boolean
        ''' <summary>
        ''' Set while the panel itself writes the cells, so that only the user's edits are taken.
        ''' </summary>
        Private Filling As Boolean
        Private Plugin As IOLDT_IODI.clsUcIODI

        Public Sub New()
            Controls.Add(Tabs)
            Controls.Add(Head)
            Controls.Add(Status)
        End Sub

        Public Sub open(ByVal D As IOLDT_D.Device_Interface, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole, ByVal Language As String, ByVal IODDLanguage As String, ByVal pCheckChanged As dlg_CheckChanged)
            vD = D
            CheckChanged = pCheckChanged
            Me.UserRole = UserRole
            Dim CS As IOLDT_D.Device_Interface.clsMenuCollapseStates = If(vD.MenuCollapseStates, New IOLDT_D.Device_Interface.clsMenuCollapseStates)
            For Each P As String In Pages
                Collapsed(P) = New List(Of Integer)(If(CollapseRows(CS, P), {}))
            Next
            Build()

            ' The device's plug-in (a *-IODGUI1.0.dll beside its IODD) gets a page of its own and
            ' reaches the device through iIODI / iIODI_direct.
            If Not IsNothing(vD.DeviceType) AndAlso Not IsNothing(vD.DeviceType.DeviceGUI) Then
                Plugin = vD.DeviceType.DeviceGUI.ucIODI
                If Not IsNothing(Plugin) Then
                    Dim Page As New TabPage(msg("DeviceGUI", "Device GUI")) With {.Name = "DeviceGUI"}
                    Plugin.Dock = DockStyle.Fill
                    Page.Controls.Add(Plugin)
                    Tabs.TabPages.Add(Page)
                    Plugin.SetIODI(vD.IODI)
                    Plugin.SetIODI_direct(vD.IODI_direct)
                    Plugin.Activate()
                End If
            End If
            If Not IsNothing(vD.DCI) Then CommStateChanged(vD.DCI.IOL_GetCommState)
            RefreshValues()
        End Sub

        Private Shared Function CollapseRows(ByVal CS As IOLDT_D.Device_Interface.clsMenuCollapseStates, ByVal Page As String) As Integer()
            Select Case Page
                Case "Identification" : Return CS.Identification
                Case "Parameter" : Return CS.Parameter
                Case "Observation" : Return CS.Observation
                Case "Diagnosis" : Return CS.Diagnosis
                Case Else : Return CS.ProcessData
            End Select
        End Function

        ''' <summary>
        ''' One page per menu of the role's menu set, then the process data. A plug-in page stays.
        ''' </summary>
        Private Sub Build()
            For Each G As DataGridView In Grids.Values
                Tabs.TabPages.Remove(CType(G.Parent, TabPage))
            Next
            Grids.Clear()
            If IsNothing(vD.DeviceType) Then Exit Sub
            DF = vD.DeviceType.ProfileBody.DeviceFunction
            Dim UI As IOLDT_DC.clsDeviceType.clsUserInterface = DF.UserInterface
            Dim MS As IOLDT_DC.clsDeviceType.clsRoleMenuSet
            Select Case UserRole
                Case IOLDT_D.Device_Interface.eUserRole.SpecialistRole : MS = UI.SpecialistRoleMenuSet
                Case IOLDT_D.Device_Interface.eUserRole.MaintenanceRole : MS = UI.MaintenanceRoleMenuSet
                Case Else : MS = UI.ObserverRoleMenuSet
            End Select
            Dim Menus() As IOLDT_DC.clsDeviceType.clsMenu = UI.MenuCollection
            Filling = True
            AddMenuPage(Menus, "Identification", msg("DeviceIdentification", "Identification"), MS.identificationMenuId)
            AddMenuPage(Menus, "Parameter", msg("DeviceParameter", "Parameter"), MS.parameterMenuId)
            AddMenuPage(Menus, "Observation", msg("DeviceObservation", "Observation"), MS.observationMenuId)
            AddMenuPage(Menus, "Diagnosis", msg("DeviceDiagnosis", "Diagnosis"), MS.diagnosisMenuId)
            AddProcessDataPage(UI)
            Filling = False
            If Tabs.TabCount > 0 Then Tabs.SelectedIndex = 0
        End Sub

        Private Function NewGrid(ByVal Key As String, ByVal Text As String) As DataGridView
            Dim G As New DataGridView With {.Name = Key, .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.CellSelect}
            G.Columns.Add("Name", msg("DeviceColName", "Name"))
            G.Columns.Add("Value", msg("DeviceColValue", "Value"))
            G.Columns.Add("Unit", msg("DeviceColUnit", "Unit"))
            G.Columns.Add("Access", msg("DeviceColAccess", "Access"))
            G.Columns.Add("State", msg("DeviceColState", "State"))
            G.Columns(0).Width = 260
            G.Columns(1).Width = 200
            G.Columns(4).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            For Each C As Integer In {0, 2, 3, 4}
                G.Columns(C).ReadOnly = True
            Next
            AddHandler G.CellValueChanged, AddressOf Grid_CellValueChanged
            AddHandler G.CellContentClick, AddressOf Grid_CellContentClick
            AddHandler G.CellClick, AddressOf Grid_CellClick
            AddHandler G.CurrentCellDirtyStateChanged, AddressOf Grid_CurrentCellDirtyStateChanged
            AddHandler G.DataError, Sub(s As Object, e As DataGridViewDataErrorEventArgs) e.ThrowException = False
            Dim Page As New TabPage(Text) With {.Name = Key}
            Page.Controls.Add(G)
            Tabs.TabPages.Insert(Grids.Count, Page)
            Grids(Key) = G
            Return G
        End Function

        Private Sub AddMenuPage(ByVal Menus() As IOLDT_DC.clsDeviceType.clsMenu, ByVal Key As String, ByVal Text As String, ByVal MenuId As String)
            If String.IsNullOrEmpty(MenuId) OrElse IsNothing(Menus) Then Exit Sub
            AddMenu(NewGrid(Key, Text), Menus, MenuId, New List(Of Integer), 0)
        End Sub

        Private Function AddHeading(ByVal G As DataGridView, ByVal Text As String, ByVal Ancestors As List(Of Integer), ByVal Level As Integer) As Integer
            Dim H As Integer = G.Rows.Cast(Of DataGridViewRow).Count(Function(R) CType(R.Tag, clsRow).Heading >= 0)
            Dim N As Integer = G.Rows.Add(Space(Level * 2) & Text, "", "", "", "")
            G.Rows(N).Tag = New clsRow With {.Heading = H, .Ancestors = Ancestors}
            G.Rows(N).ReadOnly = True
            G.Rows(N).DefaultCellStyle.Font = New Font(G.Font, FontStyle.Bold)
            G.Rows(N).DefaultCellStyle.BackColor = SystemColors.Control
            Return H
        End Function

        ''' <summary>
        ''' A menu's heading, then its variables (a record's items one by one), record items and
        ''' sub-menus in the IODD's order.
        ''' </summary>
        Private Sub AddMenu(ByVal G As DataGridView, ByVal Menus() As IOLDT_DC.clsDeviceType.clsMenu, ByVal MenuId As String, ByVal Ancestors As List(Of Integer), ByVal Level As Integer)
            For Each M As IOLDT_DC.clsDeviceType.clsMenu In Menus
                If M.id <> MenuId Then Continue For
                Dim Inner As New List(Of Integer)(Ancestors)
                Inner.Add(AddHeading(G, M.Name, Ancestors, Level))
                If IsNothing(M.UIRef) Then Continue For
                For Each R As IOLDT_DC.clsDeviceType.clsUIRef In M.UIRef
                    If R.type = IOLDT_DC.clsIODD.eUIRef.MenuRef Then
                        AddMenu(G, Menus, R.menuId, Inner, Level + 1)
                        Continue For
                    End If
                    Dim V As IOLDT_DC.clsDeviceType.clsVariable = DF.GetVariable(R.variableId)
                    If IsNothing(V) Then Continue For
                    If R.type = IOLDT_DC.clsIODD.eUIRef.UIRecordItemRef Then
                        AddValue(G, Inner, Level + 1, V, DF.GetRecordItem(R.variableId, R.subindex), R)
                    ElseIf V.Datatype.ComplexDataTypeT = IOLDT_DC.clsDeviceType.eComplexDataType.RecordT Or V.Datatype.ComplexDataTypeT = IOLDT_DC.clsDeviceType.eComplexDataType.ArrayT Then
                        For Each RI As IOLDT_DC.clsDeviceType.clsRecordItem In V.Datatype.RecordItem
                            AddValue(G, Inner, Level + 1, V, RI, R)
                        Next
                    Else
                        AddValue(G, Inner, Level + 1, V, Nothing, R)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' One value row. Its access right is the variable's, narrowed by the record item's and
        ''' the menu reference's restriction. A button sends the IODD's button value; a value list
        ''' without ranges is a choice; other values are typed in.
        ''' </summary>
        Private Sub AddValue(ByVal G As DataGridView, ByVal Ancestors As List(Of Integer), ByVal Level As Integer, ByVal V As IOLDT_DC.clsDeviceType.clsVariable,
                             ByVal RI As IOLDT_DC.clsDeviceType.clsRecordItem, ByVal R As IOLDT_DC.clsDeviceType.clsUIRef)
            Dim IV As IOLDT_D.clsVariableInstanceItemValue = Nothing
            If Not IsNothing(vD.VariableInstance(V.index)) Then IV = vD.VariableInstance(V.index).Value(If(IsNothing(RI), 0, RI.subindex))
            If IsNothing(IV) Then Exit Sub
            Dim Access As IOLDT_DC.clsIODD.eAccessRights = V.accessRights
            If Not IsNothing(RI) AndAlso RI.accessRightRestriction <> IOLDT_DC.clsIODD.eAccessRights.none Then Access = RI.accessRightRestriction
            If R.accessRightRestriction <> IOLDT_DC.clsIODD.eAccessRights.none Then Access = R.accessRightRestriction
            If Access = IOLDT_DC.clsIODD.eAccessRights.none Then Exit Sub
            Dim Row As New clsRow With {.Ancestors = Ancestors, .Index = V.index, .Subindex = IV.subindex, .ButtonValue = If(R.buttonValue, ""),
                                        .displayFormat = If(R.displayFormat, ""), .gradient = If(R.gradient, ""), .offset = If(R.offset, "")}
            AddRow(G, Row, Space(Level * 2) & V.Name & If(IsNothing(RI), "", " - " & RI.Name), IV, UnitText(R.unit), Access)
        End Sub

        Private Sub AddRow(ByVal G As DataGridView, ByVal Row As clsRow, ByVal Name As String, ByVal IV As IOLDT_D.clsVariableInstanceItemValue, ByVal Unit As String, ByVal Access As IOLDT_DC.clsIODD.eAccessRights)
            Dim N As Integer = G.Rows.Add(Name, "", "", "", "")
            G.Rows(N).Tag = Row
            Dim Writable As Boolean = Access = IOLDT_DC.clsIODD.eAccessRights.rw Or Access = IOLDT_DC.clsIODD.eAccessRights.wo
            Dim SV() As IOLDT_DC.clsDeviceType.clsSingleValue = Nothing
            If Not IsNothing(IV.GetDataType) Then SV = IV.GetDataType.SingleValue
            If Row.ButtonValue <> "" Then
                Dim Caption As String = Row.ButtonValue
                If Not IsNothing(SV) Then Caption = If(SV.FirstOrDefault(Function(S) S.Value = Row.ButtonValue)?.Name, Caption)
                G.Rows(N).Cells(1) = New DataGridViewButtonCell With {.Value = Caption}
            ElseIf Writable AndAlso Not IsNothing(SV) AndAlso SV.Length > 0 AndAlso IsNothing(IV.GetDataType.ValueRange) Then
                Dim C As New DataGridViewComboBoxCell With {.FlatStyle = FlatStyle.Flat}
                For Each S As IOLDT_DC.clsDeviceType.clsSingleValue In SV
                    C.Items.Add(S.Name)
                Next
                G.Rows(N).Cells(1) = C
            End If
            G.Rows(N).Cells(1).ReadOnly = Not Writable Or Row.ButtonValue <> "" Or IsNothing(IV.GetDataType)
            G.Rows(N).Cells(2).Value = Unit
            G.Rows(N).Cells(3).Value = Access.ToString
        End Sub

        Private Shared Function UnitText(ByVal U As IOLDT_DC.clsDeviceType.clsUnit) As String
            Try
                Return If(U.Abbr, "")
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Process data in and out of the active process data set, shown as the process data
        ''' references describe them (display format, gradient, offset, unit; per record item).
        ''' </summary>
        Private Sub AddProcessDataPage(ByVal UI As IOLDT_DC.clsDeviceType.clsUserInterface)
            Dim PDC() As IOLDT_DC.clsDeviceType.clsProcessData = DF.ProcessDataCollection
            If IsNothing(PDC) OrElse PDC.Length = 0 Then Exit Sub
            Dim G As DataGridView = NewGrid("ProcessData", msg("DeviceProcessData", "Process Data"))
            Dim PD As IOLDT_DC.clsDeviceType.clsProcessData = PDC(Math.Min(vD.ActivePDIndex, PDC.Length - 1))
            AddProcessData(G, UI, vD.ProcessDataInputInstance, PD.ProcessDataIn, msg("DeviceProcessDataIn", "Process data in"))
            AddProcessData(G, UI, vD.ProcessDataOutputInstance, PD.ProcessDataOut, msg("DeviceProcessDataOut", "Process data out"))
        End Sub

        Private Sub AddProcessData(ByVal G As DataGridView, ByVal UI As IOLDT_DC.clsDeviceType.clsUserInterface, ByVal VI As IOLDT_D.clsVariableInstance,
                                   ByVal IO As IOLDT_DC.clsDeviceType.clsProcessDataIO, ByVal Text As String)
            If IsNothing(VI) OrElse String.IsNullOrEmpty(IO.id) OrElse IsNothing(VI.Value(0)) Then Exit Sub
            Dim Ref As IOLDT_DC.clsDeviceType.clsProcessDataRef = Nothing
            If Not IsNothing(UI.ProcessDataRefCollection) Then Ref = UI.ProcessDataRefCollection.FirstOrDefault(Function(P) P.processDataId = IO.id)
            Dim Ancestors As New List(Of Integer)
            Ancestors.Add(AddHeading(G, Text, New List(Of Integer), 0))
            If VI.IsComplexDataType Then
                For Each RI As IOLDT_DC.clsDeviceType.clsRecordItem In VI.varType.Datatype.RecordItem
                    Dim Info As IOLDT_DC.clsDeviceType.clsProcessDataRecordItemInfo = Nothing
                    If Not IsNothing(Ref) AndAlso Not IsNothing(Ref.ProcessDataRecordItemInfo) Then Info = Ref.ProcessDataRecordItemInfo.FirstOrDefault(Function(I) Val(I.subindex) = RI.subindex)
                    Dim Row As New clsRow With {.Ancestors = Ancestors, .PD = VI, .Subindex = RI.subindex}
                    If Not IsNothing(Info) Then Row.displayFormat = If(Info.displayFormat, "") : Row.gradient = If(Info.gradient, "") : Row.offset = If(Info.offset, "")
                    AddRow(G, Row, "  " & RI.Name, VI.Value(RI.subindex), If(IsNothing(Info), "", UnitText(Info.unit)), IOLDT_DC.clsIODD.eAccessRights.ro)
                Next
            Else
                Dim Row As New clsRow With {.Ancestors = Ancestors, .PD = VI}
                If Not IsNothing(Ref) Then Row.displayFormat = If(Ref.ProcessDataInfo.displayFormat, "") : Row.gradient = If(Ref.ProcessDataInfo.gradient, "") : Row.offset = If(Ref.ProcessDataInfo.offset, "")
                AddRow(G, Row, "  " & IO.Name, VI.Value(0), If(IsNothing(Ref), "", UnitText(Ref.ProcessDataInfo.unit)), IOLDT_DC.clsIODD.eAccessRights.ro)
            End If
        End Sub

        Private Function ItemValue(ByVal Row As clsRow) As IOLDT_D.clsVariableInstanceItemValue
            If Not IsNothing(Row.PD) Then Return Row.PD.Value(Row.Subindex)
            If IsNothing(vD.VariableInstance(Row.Index)) Then Return Nothing
            Return vD.VariableInstance(Row.Index).Value(Row.Subindex)
        End Function

        Private Shared Function ValueText(ByVal Row As clsRow, ByVal IV As IOLDT_D.clsVariableInstanceItemValue) As String
            If IsNothing(IV.Value) OrElse IV.State = IOLDT_D.e_VariableState.empty Then Return ""
            Try
                Return IV.GetValueUI(Row.displayFormat, Row.gradient, Row.offset)
            Catch ex As Exception
                Return IV.Value
            End Try
        End Function

        Private Function StateText(ByVal IV As IOLDT_D.clsVariableInstanceItemValue) As String
            Select Case IV.State
                Case IOLDT_D.e_VariableState.changed : Return msg("VarStateChanged", "changed")
                Case IOLDT_D.e_VariableState.empty : Return msg("VarStateEmpty", "empty")
                Case IOLDT_D.e_VariableState.writeerror : Return msg("VarStateInvalid", "invalid") & ": " & vD.GetErrorText(IV.Err)
                Case IOLDT_D.e_VariableState.readerror : Return msg("VarStateReadError", "read error") & ": " & vD.GetErrorText(IV.Err)
                Case Else : Return ""
            End Select
        End Function

        Private Shared Function StateColor(ByVal S As IOLDT_D.e_VariableState) As Color
            Select Case S
                Case IOLDT_D.e_VariableState.changed : Return Color.LightYellow
                Case IOLDT_D.e_VariableState.writeerror, IOLDT_D.e_VariableState.readerror : Return Color.MistyRose
                Case Else : Return Color.White
            End Select
        End Function

        Private Sub SetValueCell(ByVal Cell As DataGridViewCell, ByVal Text As String)
            If TypeOf Cell Is DataGridViewButtonCell OrElse Equals(Cell.Value, Text) Then Exit Sub
            If TypeOf Cell Is DataGridViewComboBoxCell AndAlso Text <> "" AndAlso Not CType(Cell, DataGridViewComboBoxCell).Items.Contains(Text) Then
                CType(Cell, DataGridViewComboBoxCell).Items.Add(Text)
            End If
            Cell.Value = Text
        End Sub

        ''' <summary>
        ''' Shows the device object's values and states again (after an upload, a write or an
        ''' edit); with the process data page in front and the device communicating, the process
        ''' data are read first.
        ''' </summary>
        Public Sub RefreshValues()
            If IsNothing(vD) Then Exit Sub
            ShowHead()
            If Not IsNothing(Tabs.SelectedTab) AndAlso Tabs.SelectedTab.Name = "ProcessData" AndAlso Communicating() Then
                Try
                    vD.IODI.ReadProcessData()
                Catch ex As Exception
                End Try
            End If
            Filling = True
            For Each G As DataGridView In Grids.Values
                For Each R As DataGridViewRow In G.Rows
                    Dim Row As clsRow = R.Tag
                    If Row.Heading >= 0 Then Continue For
                    Dim IV As IOLDT_D.clsVariableInstanceItemValue = ItemValue(Row)
                    If IsNothing(IV) Then Continue For
                    SetValueCell(R.Cells(1), ValueText(Row, IV))
                    R.Cells(1).Style.BackColor = StateColor(IV.State)
                    R.Cells(4).Value = StateText(IV)
                Next
                ShowFolding(G)
            Next
            Filling = False
            If Not IsNothing(Plugin) Then Plugin.ParameterChanged()
            If Not IsNothing(CheckChanged) Then CheckChanged()
        End Sub

        ''' <summary>
        ''' Only rows that change are touched: a row is hidden only when it isn't the current one.
        ''' </summary>
        Private Sub ShowFolding(ByVal G As DataGridView)
            For Each R As DataGridViewRow In G.Rows
                Dim Show As Boolean = Not CType(R.Tag, clsRow).Ancestors.Any(Function(A) Collapsed(G.Name).Contains(A))
                If R.Visible = Show Then Continue For
                If Not Show AndAlso Not IsNothing(G.CurrentCell) AndAlso G.CurrentCell.RowIndex = R.Index Then G.CurrentCell = Nothing
                R.Visible = Show
            Next
        End Sub

        Private Sub ShowHead()
            Head.Text = vD.VariantName & "  " & vD.VariantProductId & "  " & vD.MyMaster.GetMyMasterText & vbNewLine & State &
                If(WrongDevice, "  " & msg("DeviceWrong", "wrong device"), "")
        End Sub

        Private Function Communicating() As Boolean
            If IsNothing(vD.DCI) Then Return False
            Dim S As IOLDT_CI.CI.eDeviceConnected = vD.DCI.IOL_GetCommState
            Return S = IOLDT_CI.CI.eDeviceConnected.operate Or S = IOLDT_CI.CI.eDeviceConnected.preoperate
        End Function

        ''' <summary>
        ''' A value typed in or chosen: PutValueUI takes it as changed, or refuses it with the
        ''' input error's message and the old value stays. In direct write mode it is written at
        ''' once.
        ''' </summary>
        Private Sub Grid_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            If Filling OrElse e.RowIndex < 0 OrElse e.ColumnIndex <> 1 Then Exit Sub
            Dim G As DataGridView = sender
            Dim Cell As DataGridViewCell = G.Rows(e.RowIndex).Cells(1)
            Dim Row As clsRow = G.Rows(e.RowIndex).Tag
            If Row.Heading >= 0 Then Exit Sub
            Dim IV As IOLDT_D.clsVariableInstanceItemValue = ItemValue(Row)
            If IsNothing(IV) Then Exit Sub
            Dim xml As String = IV.Value
            Dim Err As IOLDT_D.Datatype_Interface.eUIInputError = IV.PutValueUI(CStr(If(Cell.Value, "")), xml, Row.displayFormat, Row.gradient, Row.offset)
            If Err <> IOLDT_D.Datatype_Interface.eUIInputError.ok Then
                Cell.ErrorText = InputErrorText(Err)
                Status.Text = G.Rows(e.RowIndex).Cells(0).Value.ToString.Trim & ": " & Cell.ErrorText
                Filling = True
                SetValueCell(Cell, ValueText(Row, IV))
                Filling = False
                Exit Sub
            End If
            Cell.ErrorText = ""
            Status.Text = ""
            If vD.WriteMode = IOLDT_D.Device_Interface.eWriteMode.direct AndAlso Communicating() Then vD.WriteChanged()
            RefreshValues()
        End Sub

        Private Shared Function InputErrorText(ByVal Err As IOLDT_D.Datatype_Interface.eUIInputError) As String
            If Err = IOLDT_D.Datatype_Interface.eUIInputError.noDataTypeInterface Then Return msg("UIInputNoDatatype", "The value has no data type and can't be edited.")
            Return msg("UIInputNotValid", "The input is not valid or out of range; the value is kept.")
        End Function

        ''' <summary>
        ''' A choice is taken as soon as it is made, not only when the cell is left.
        ''' </summary>
        Private Sub Grid_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim G As DataGridView = sender
            If G.IsCurrentCellDirty AndAlso TypeOf G.CurrentCell Is DataGridViewComboBoxCell Then G.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        ''' <summary>
        ''' A button sends its value to the device as a command.
        ''' </summary>
        Private Sub Grid_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex <> 1 Then Exit Sub
            Dim G As DataGridView = sender
            Dim Row As clsRow = G.Rows(e.RowIndex).Tag
            If Row.ButtonValue = "" Or WrongDevice Then Exit Sub
            Dim Value As String = Row.ButtonValue
            Dim Err As IOLDT_IODI.iIODI.eIODIError = vD.IODI.Command(Row.Index, Row.Subindex, Value)
            G.Rows(e.RowIndex).Cells(1).ErrorText = If(Err = IOLDT_IODI.iIODI.eIODIError.ok, "", msg("DeviceCommandFailed", "The command failed") & ": " & Err.ToString)
            RefreshValues()
        End Sub

        ''' <summary>
        ''' A click on a heading folds or unfolds what is below it.
        ''' </summary>
        Private Sub Grid_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 Then Exit Sub
            Dim G As DataGridView = sender
            Dim H As Integer = CType(G.Rows(e.RowIndex).Tag, clsRow).Heading
            If H < 0 Then Exit Sub
            If Not Collapsed(G.Name).Remove(H) Then Collapsed(G.Name).Add(H)
            ShowFolding(G)
        End Sub

        Private Sub Tabs_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Tabs.SelectedIndexChanged
            If Not IsNothing(Tabs.SelectedTab) AndAlso Tabs.SelectedTab.Name = "ProcessData" Then RefreshValues()
        End Sub

        Public Sub ChangeLanguageOrUserRole(ByVal Language As String, ByVal IODDLanguage As String, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole)
            Me.UserRole = UserRole
            Build()
            RefreshValues()
        End Sub

        ''' <summary>
        ''' The plug-in is told the port state with every change of the communication state.
        ''' </summary>
        Public Sub CommStateChanged(ByVal CommState As IOLDT_CI.CI.eDeviceConnected)
            Select Case CommState
                Case IOLDT_CI.CI.eDeviceConnected.operate : State = msg("DeviceOperate", "operate")
                Case IOLDT_CI.CI.eDeviceConnected.preoperate : State = msg("DevicePreoperate", "preoperate")
                Case IOLDT_CI.CI.eDeviceConnected.nc : State = msg("DeviceLost", "Device lost")
                Case IOLDT_CI.CI.eDeviceConnected.noMasterConnection : State = msg("DeviceOffline", "Offline: IO-Link Master is not online!")
                Case Else : State = ""
            End Select
            If IsNothing(vD) Then Exit Sub
            ShowHead()
            If Not IsNothing(Plugin) Then Plugin.PortStateChanged(vD.IODI.GetPortState)
        End Sub

        Public Sub SetWrongDevice(ByVal Wrong As Boolean)
            WrongDevice = Wrong
            If Not IsNothing(vD) Then ShowHead()
        End Sub

        Public Function GetMenuCollapseStates() As IOLDT_D.Device_Interface.clsMenuCollapseStates
            Dim CS As New IOLDT_D.Device_Interface.clsMenuCollapseStates
            If Collapsed.Count = 0 Then Return If(IsNothing(vD) OrElse IsNothing(vD.MenuCollapseStates), CS, vD.MenuCollapseStates)
            CS.Identification = Collapsed("Identification").ToArray
            CS.Parameter = Collapsed("Parameter").ToArray
            CS.Observation = Collapsed("Observation").ToArray
            CS.Diagnosis = Collapsed("Diagnosis").ToArray
            CS.ProcessData = Collapsed("ProcessData").ToArray
            Return CS
        End Function

        Public Sub Deactivate()
            CheckChanged = Nothing
            If Not IsNothing(Plugin) Then Plugin.Deactivate()
        End Sub
    End Class
End Namespace
