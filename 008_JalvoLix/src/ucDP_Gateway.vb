''' <summary>
''' Settings of a Profibus subsystem's gateway (none, FDT communication server, FNL over Ethernet):
''' gateway kind, IP address, bus address and baud rate, written back to the project topology.
''' </summary>
Public Class ucDP_Gateway
    Inherits System.Windows.Forms.UserControl

    Public d As New clsProject.s_Device
    Friend WithEvents cbGateway As New ComboBox
    Friend WithEvents tbIPAddress As New TextBox
    Friend WithEvents nudBusAddress As New NumericUpDown
    Friend WithEvents cbBaudrate As New ComboBox
    Private Loading As Boolean

    Public Sub New()
        Name = "ucDP_Gateway"
        cbGateway.Name = "cbGateway" : tbIPAddress.Name = "tbIPAddress" : nudBusAddress.Name = "nudBusAddress" : cbBaudrate.Name = "cbBaudrate"
        Dim captions() As String = {"Gateway", "IP address", "Bus address", "Baud rate"}
        Dim ctrls() As Control = {cbGateway, tbIPAddress, nudBusAddress, cbBaudrate}
        For i = 0 To ctrls.Length - 1
            Controls.Add(New Label With {.Name = "lbl" & ctrls(i).Name, .Text = captions(i), .Left = 10, .Top = 14 + i * 30, .AutoSize = True})
            ctrls(i).SetBounds(120, 10 + i * 30, 160, 22)
            Controls.Add(ctrls(i))
        Next
        cbGateway.DropDownStyle = ComboBoxStyle.DropDownList
        cbGateway.Items.AddRange([Enum].GetNames(GetType(clsProject.e_Gateway)))
        cbBaudrate.DropDownStyle = ComboBoxStyle.DropDownList
        cbBaudrate.Items.AddRange([Enum].GetNames(GetType(ClsDPFNL.e_FNL_Baudrate)))
        nudBusAddress.Maximum = 126
    End Sub

    Sub Open(ByRef Dev As clsProject.s_Device)
        d = Dev
        Loading = True
        cbGateway.SelectedItem = d.Config.Gateway.ToString
        tbIPAddress.Text = d.Config.IPAddress
        nudBusAddress.Value = Math.Min(Math.Max(d.Config.BusAddress, 0), 126)
        cbBaudrate.SelectedItem = d.Config.Baudrate.ToString
        Loading = False
        LanguageChanged()
    End Sub

    Public Sub Close()
        Hide()
        Dispose()
    End Sub

    Sub LanguageChanged()
        Texts.SetLanguage(Name, Me)
    End Sub

    Private Sub Settings_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbGateway.SelectedIndexChanged, tbIPAddress.Validated, nudBusAddress.ValueChanged, cbBaudrate.SelectedIndexChanged
        If Loading Then Exit Sub
        If cbGateway.SelectedIndex >= 0 Then d.Config.Gateway = [Enum].Parse(GetType(clsProject.e_Gateway), cbGateway.SelectedItem)
        d.Config.IPAddress = tbIPAddress.Text
        d.Config.BusAddress = nudBusAddress.Value
        If cbBaudrate.SelectedIndex >= 0 Then d.Config.Baudrate = [Enum].Parse(GetType(ClsDPFNL.e_FNL_Baudrate), cbBaudrate.SelectedItem)
        Project.WriteToTopology(d, False)
    End Sub
End Class
