''' <summary>
''' An example of a device maker's plug-in (device GUI, a *-IODGUI1.0.dll beside the IODD), here
''' for the test sensor IODD (vendor 888, device 4711, IO-Link 1.1): no maker's plug-in is
''' available. It shows one variable, V_Setpoint, read through iIODI: from the device object
''' when the window activates it or the parameters change, from the device with "Read".
''' </summary>
Public Class clsExampleID
    Implements iIODI_ID

    Public ReadOnly Property InterfaceRevision As iIODI_ID.eInterfaceRevision Implements iIODI_ID.InterfaceRevision
        Get
            Return iIODI_ID.eInterfaceRevision.V10
        End Get
    End Property

    Public ReadOnly Property SupportedDevices As iIODI_ID.clsDeviceInfo() Implements iIODI_ID.SupportedDevices
        Get
            Return {New iIODI_ID.clsDeviceInfo With {.VendorId = 888, .DeviceId = 4711, .IOLRevisionId = iIODI_ID.eIOLRevisionId.V11}}
        End Get
    End Property

    Public ReadOnly Property DllRevisionInfo As iIODI_ID.clsDllRevisionInfo Implements iIODI_ID.DllRevisionInfo
        Get
            Return New iIODI_ID.clsDllRevisionInfo With {.VendorName = "IOLDT", .ReleaseDate = "2020-01-01", .Revision = "1.0"}
        End Get
    End Property

    Public ReadOnly Property ucIODI As clsUcIODI Implements iIODI_ID.ucIODI
        Get
            Return New ucExample
        End Get
    End Property
End Class

Public Class ucExample
    Inherits clsUcIODI

    Private Const Variable As String = "V_Setpoint"
    Private IODI As iIODI
    Private WithEvents Read As New Button With {.Name = "Read", .Text = "Read", .Dock = DockStyle.Top}
    Private ReadOnly Value As New Label With {.Name = "Value", .Dock = DockStyle.Fill}

    Public Sub New()
        Controls.Add(Value)
        Controls.Add(Read)
    End Sub

    Public Overrides Sub SetIODI(ByRef pIODI As iIODI)
        IODI = pIODI
    End Sub

    Public Overrides Sub Activate()
        ShowVariable(False)
    End Sub

    Public Overrides Sub ParameterChanged()
        ShowVariable(False)
    End Sub

    Public Overrides Sub PortStateChanged(ByVal PortState As iIODI.clsPortState)
        Read.Enabled = PortState.CommState <> iIODI.eCommState.NOCOMM
    End Sub

    Private Sub Read_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Read.Click
        ShowVariable(True)
    End Sub

    Private Sub ShowVariable(ByVal FromDevice As Boolean)
        If IsNothing(IODI) Then Exit Sub
        Dim IV As New iIODI.clsItemValue
        Dim Err As iIODI.eIODIError = IODI.ReadVariable(Variable, IV, FromDevice)
        Value.Text = Variable & " = " & IV.value & " (" & IV.state.ToString & If(Err = iIODI.eIODIError.ok, "", ", " & Err.ToString) & ")"
    End Sub
End Class
