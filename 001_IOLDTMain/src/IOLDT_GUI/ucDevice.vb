Namespace Global.IOLDT_GUI

    ''' <summary>
    ''' Device panel of a device window: the device, its variant and connection state, and its
    ''' variables with the values the device object holds (refreshed after every transfer).
    ''' Written only as far as the device window calls it.
    ''' </summary>
    Public Class ucDevice
        Inherits UserControl

        Public Delegate Sub dlg_CheckChanged()

        Private ReadOnly Head As New Label With {.Dock = DockStyle.Top, .Height = 40}
        Private ReadOnly List As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
        Private vD As IOLDT_D.Device_Interface
        Private CheckChanged As dlg_CheckChanged
        Private State As String = ""
        Private WrongDevice As Boolean

        Public Sub New()
            List.Columns.Add("Index", 60)
            List.Columns.Add("Variable", 300)
            Controls.Add(List)
            Controls.Add(Head)
        End Sub

        Public Sub open(ByVal D As IOLDT_D.Device_Interface, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole, ByVal Language As String, ByVal IODDLanguage As String, ByVal pCheckChanged As dlg_CheckChanged)
            vD = D
            CheckChanged = pCheckChanged
            RefreshValues()
        End Sub

        Public Sub RefreshValues()
            If IsNothing(vD) Then Exit Sub
            Head.Text = vD.VariantName & "  " & vD.VariantProductId & vbNewLine & State & If(WrongDevice, " (wrong device)", "")
            List.BeginUpdate()
            List.Items.Clear()
            If Not IsNothing(vD.DeviceType) AndAlso Not IsNothing(vD.DeviceType.ProfileBody.DeviceFunction.VariableCollection) Then
                For Each V As IOLDT_DC.clsDeviceType.clsVariable In vD.DeviceType.ProfileBody.DeviceFunction.VariableCollection
                    List.Items.Add(New ListViewItem({V.index.ToString, V.id}))
                Next
            End If
            List.EndUpdate()
            If Not IsNothing(CheckChanged) Then CheckChanged()
        End Sub

        Public Sub ChangeLanguageOrUserRole(ByVal Language As String, ByVal IODDLanguage As String, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole)
            RefreshValues()
        End Sub

        Public Sub CommStateChanged(ByVal CommState As IOLDT_CI.CI.eDeviceConnected)
            State = CommState.ToString
            RefreshValues()
        End Sub

        Public Sub SetWrongDevice(ByVal Wrong As Boolean)
            WrongDevice = Wrong
            RefreshValues()
        End Sub

        Public Function GetMenuCollapseStates() As IOLDT_D.Device_Interface.clsMenuCollapseStates
            Return If(IsNothing(vD) OrElse IsNothing(vD.MenuCollapseStates), New IOLDT_D.Device_Interface.clsMenuCollapseStates, vD.MenuCollapseStates)
        End Function

        Public Sub Deactivate()
            CheckChanged = Nothing
        End Sub
    End Class
End Namespace
