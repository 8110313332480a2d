<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucDT_IODTgen
    Inherits System.Windows.Forms.UserControl

    'UserControl1 überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.Common = New System.Windows.Forms.TabPage()
        Me.tbDeviceText = New System.Windows.Forms.TextBox()
        Me.lblDeviceText = New System.Windows.Forms.Label()
        Me.tbSioSupported = New System.Windows.Forms.TextBox()
        Me.lblSioSupported = New System.Windows.Forms.Label()
        Me.tbMinCycleTime = New System.Windows.Forms.TextBox()
        Me.lblMinCycleTime = New System.Windows.Forms.Label()
        Me.tbBaudrate = New System.Windows.Forms.TextBox()
        Me.lblBaudrate = New System.Windows.Forms.Label()
        Me.tbFWRevision = New System.Windows.Forms.TextBox()
        Me.lblFWRevision = New System.Windows.Forms.Label()
        Me.cmdDurtyFlag = New System.Windows.Forms.Button()
        Me.tbIOLRevision = New System.Windows.Forms.TextBox()
        Me.tbHWRevision = New System.Windows.Forms.TextBox()
        Me.tbDate = New System.Windows.Forms.TextBox()
        Me.tbDocumentRevision = New System.Windows.Forms.TextBox()
        Me.lblIOLVersion = New System.Windows.Forms.Label()
        Me.lblHWRevision = New System.Windows.Forms.Label()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.lblDocument = New System.Windows.Forms.Label()
        Me.tbVendorID = New System.Windows.Forms.TextBox()
        Me.LblVendorID = New System.Windows.Forms.Label()
        Me.tbIOD = New System.Windows.Forms.TextBox()
        Me.lblIOD = New System.Windows.Forms.Label()
        Me.tbDeviceID = New System.Windows.Forms.TextBox()
        Me.lblDeviceID = New System.Windows.Forms.Label()
        Me.tbVendorName = New System.Windows.Forms.TextBox()
        Me.lblVendor = New System.Windows.Forms.Label()
        Me.PbVendor = New System.Windows.Forms.PictureBox()
        Me.PbDevice = New System.Windows.Forms.PictureBox()
        Me.tbDeviceName = New System.Windows.Forms.TextBox()
        Me.PbBusType = New System.Windows.Forms.PictureBox()
        Me.lblDevice = New System.Windows.Forms.Label()
        Me.ProcessData = New System.Windows.Forms.TabPage()
        Me.DGV_ProcessData = New System.Windows.Forms.DataGridView()
        Me.C_Text = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C_Value = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Unit = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PARAM = New System.Windows.Forms.TabPage()
        Me.DGV_Parameter = New System.Windows.Forms.DataGridView()
        Me.C_Parameter = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Access = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C_Default = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C_ParValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C_Unit = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Scope = New System.Windows.Forms.TabPage()
        Me.UcScope1 = New JalvoLix.ucScope()
        Me.Debug = New System.Windows.Forms.TabPage()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Debug_Button_Read_PDO = New System.Windows.Forms.Button()
        Me.Debug_Button_Read_PDI = New System.Windows.Forms.Button()
        Me.Debug_TB_PDO = New System.Windows.Forms.TextBox()
        Me.Debug_TB_PDI = New System.Windows.Forms.TextBox()
        Me.Debug_Button_WriteVariable = New System.Windows.Forms.Button()
        Me.Debug_Button_ReadVariable = New System.Windows.Forms.Button()
        Me.Debug_TB_VarWert = New System.Windows.Forms.TextBox()
        Me.Debug_TB_SubIndex = New System.Windows.Forms.TextBox()
        Me.Debug_TB_Index = New System.Windows.Forms.TextBox()
        Me.TimerProcessDataRead = New System.Windows.Forms.Timer(Me.components)
        Me.cmd_close = New System.Windows.Forms.Button()
        Me.VariablesContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TSM_TB = New System.Windows.Forms.ToolStripTextBox()
        Me.TSM_CB = New System.Windows.Forms.ToolStripComboBox()
        Me.TSM_Button = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_ButtonCancel = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_Separator = New System.Windows.Forms.ToolStripSeparator()
        Me.TSM_Write = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_WriteLastEdited = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_WriteDirect = New System.Windows.Forms.ToolStripMenuItem()
        Me.TimerDynamic = New System.Windows.Forms.Timer(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.Common.SuspendLayout()
        CType(Me.PbVendor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PbDevice, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PbBusType, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ProcessData.SuspendLayout()
        CType(Me.DGV_ProcessData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PARAM.SuspendLayout()
        CType(Me.DGV_Parameter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Scope.SuspendLayout()
        Me.Debug.SuspendLayout()
        Me.VariablesContextMenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.Common)
        Me.TabControl1.Controls.Add(Me.ProcessData)
        Me.TabControl1.Controls.Add(Me.PARAM)
        Me.TabControl1.Controls.Add(Me.Scope)
        Me.TabControl1.Controls.Add(Me.Debug)
        Me.TabControl1.Location = New System.Drawing.Point(1, 1)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(2)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(559, 369)
        Me.TabControl1.TabIndex = 1
        '
        'Common
        '
        Me.Common.Controls.Add(Me.tbDeviceText)
        Me.Common.Controls.Add(Me.lblDeviceText)
        Me.Common.Controls.Add(Me.tbSioSupported)
        Me.Common.Controls.Add(Me.lblSioSupported)
        Me.Common.Controls.Add(Me.tbMinCycleTime)
        Me.Common.Controls.Add(Me.lblMinCycleTime)
        Me.Common.Controls.Add(Me.tbBaudrate)
        Me.Common.Controls.Add(Me.lblBaudrate)
        Me.Common.Controls.Add(Me.tbFWRevision)
        Me.Common.Controls.Add(Me.lblFWRevision)
        Me.Common.Controls.Add(Me.cmdDurtyFlag)
        Me.Common.Controls.Add(Me.tbIOLRevision)
        Me.Common.Controls.Add(Me.tbHWRevision)
        Me.Common.Controls.Add(Me.tbDate)
        Me.Common.Controls.Add(Me.tbDocumentRevision)
        Me.Common.Controls.Add(Me.lblIOLVersion)
        Me.Common.Controls.Add(Me.lblHWRevision)
        Me.Common.Controls.Add(Me.lblDate)
        Me.Common.Controls.Add(Me.lblDocument)
        Me.Common.Controls.Add(Me.tbVendorID)
        Me.Common.Controls.Add(Me.LblVendorID)
        Me.Common.Controls.Add(Me.tbIOD)
        Me.Common.Controls.Add(Me.lblIOD)
        Me.Common.Controls.Add(Me.tbDeviceID)
        Me.Common.Controls.Add(Me.lblDeviceID)
        Me.Common.Controls.Add(Me.tbVendorName)
        Me.Common.Controls.Add(Me.lblVendor)
        Me.Common.Controls.Add(Me.PbVendor)
        Me.Common.Controls.Add(Me.PbDevice)
        Me.Common.Controls.Add(Me.tbDeviceName)
        Me.Common.Controls.Add(Me.PbBusType)
        Me.Common.Controls.Add(Me.lblDevice)
        Me.Common.Location = New System.Drawing.Point(4, 22)
        Me.Common.Margin = New System.Windows.Forms.Padding(2)
        Me.Common.Name = "Common"
        Me.Common.Size = New System.Drawing.Size(551, 343)
        Me.Common.TabIndex = 4
        Me.Common.Text = "Allgemein"
        Me.Common.UseVisualStyleBackColor = True
        '
        'tbDeviceText
        '
        Me.tbDeviceText.AllowDrop = True
        Me.tbDeviceText.Location = New System.Drawing.Point(112, 129)
        Me.tbDeviceText.Margin = New System.Windows.Forms.Padding(2)
        Me.tbDeviceText.Multiline = True
        Me.tbDeviceText.Name = "tbDeviceText"
        Me.tbDeviceText.ReadOnly = True
        Me.tbDeviceText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbDeviceText.Size = New System.Drawing.Size(263, 63)
        Me.tbDeviceText.TabIndex = 48
        Me.tbDeviceText.TabStop = False
        '
        'lblDeviceText
        '
        Me.lblDeviceText.AutoSize = True
        Me.lblDeviceText.Location = New System.Drawing.Point(2, 132)
        Me.lblDeviceText.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDeviceText.Name = "lblDeviceText"
        Me.lblDeviceText.Size = New System.Drawing.Size(72, 13)
        Me.lblDeviceText.TabIndex = 47
        Me.lblDeviceText.Text = "Beschreibung"
        '
        'tbSioSupported
        '
        Me.tbSioSupported.Location = New System.Drawing.Point(112, 269)
        Me.tbSioSupported.Margin = New System.Windows.Forms.Padding(2)
        Me.tbSioSupported.Name = "tbSioSupported"
        Me.tbSioSupported.ReadOnly = True
        Me.tbSioSupported.Size = New System.Drawing.Size(48, 20)
        Me.tbSioSupported.TabIndex = 39
        '
        'lblSioSupported
        '
        Me.lblSioSupported.AutoSize = True
        Me.lblSioSupported.Location = New System.Drawing.Point(2, 272)
        Me.lblSioSupported.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblSioSupported.Name = "lblSioSupported"
        Me.lblSioSupported.Size = New System.Drawing.Size(55, 13)
        Me.lblSioSupported.TabIndex = 38
        Me.lblSioSupported.Text = "SIO-Mode"
        '
        'tbMinCycleTime
        '
        Me.tbMinCycleTime.Location = New System.Drawing.Point(306, 245)
        Me.tbMinCycleTime.Margin = New System.Windows.Forms.Padding(2)
        Me.tbMinCycleTime.Name = "tbMinCycleTime"
        Me.tbMinCycleTime.ReadOnly = True
        Me.tbMinCycleTime.Size = New System.Drawing.Size(69, 20)
        Me.tbMinCycleTime.TabIndex = 37
        '
        'lblMinCycleTime
        '
        Me.lblMinCycleTime.AutoSize = True
        Me.lblMinCycleTime.Location = New System.Drawing.Point(212, 248)
        Me.lblMinCycleTime.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMinCycleTime.Name = "lblMinCycleTime"
        Me.lblMinCycleTime.Size = New System.Drawing.Size(73, 13)
        Me.lblMinCycleTime.TabIndex = 36
        Me.lblMinCycleTime.Text = "MinCycleTime"
        '
        'tbBaudrate
        '
        Me.tbBaudrate.Location = New System.Drawing.Point(112, 245)
        Me.tbBaudrate.Margin = New System.Windows.Forms.Padding(2)
        Me.tbBaudrate.Name = "tbBaudrate"
        Me.tbBaudrate.ReadOnly = True
        Me.tbBaudrate.Size = New System.Drawing.Size(87, 20)
        Me.tbBaudrate.TabIndex = 35
        '
        'lblBaudrate
        '
        Me.lblBaudrate.AutoSize = True
        Me.lblBaudrate.Location = New System.Drawing.Point(2, 248)
        Me.lblBaudrate.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblBaudrate.Name = "lblBaudrate"
        Me.lblBaudrate.Size = New System.Drawing.Size(50, 13)
        Me.lblBaudrate.TabIndex = 34
        Me.lblBaudrate.Text = "Baudrate"
        '
        'tbFWRevision
        '
        Me.tbFWRevision.Location = New System.Drawing.Point(306, 221)
        Me.tbFWRevision.Margin = New System.Windows.Forms.Padding(2)
        Me.tbFWRevision.Name = "tbFWRevision"
        Me.tbFWRevision.ReadOnly = True
        Me.tbFWRevision.Size = New System.Drawing.Size(69, 20)
        Me.tbFWRevision.TabIndex = 33
        '
        'lblFWRevision
        '
        Me.lblFWRevision.AutoSize = True
        Me.lblFWRevision.Location = New System.Drawing.Point(212, 224)
        Me.lblFWRevision.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblFWRevision.Name = "lblFWRevision"
        Me.lblFWRevision.Size = New System.Drawing.Size(87, 13)
        Me.lblFWRevision.TabIndex = 32
        Me.lblFWRevision.Text = "Firmware-Version"
        '
        'cmdDurtyFlag
        '
        Me.cmdDurtyFlag.Location = New System.Drawing.Point(144, 58)
        Me.cmdDurtyFlag.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdDurtyFlag.Name = "cmdDurtyFlag"
        Me.cmdDurtyFlag.Size = New System.Drawing.Size(231, 25)
        Me.cmdDurtyFlag.TabIndex = 31
        Me.cmdDurtyFlag.Text = "Parametrierung scharf schalten"
        Me.cmdDurtyFlag.UseVisualStyleBackColor = True
        Me.cmdDurtyFlag.Visible = False
        '
        'tbIOLRevision
        '
        Me.tbIOLRevision.Location = New System.Drawing.Point(306, 196)
        Me.tbIOLRevision.Margin = New System.Windows.Forms.Padding(2)
        Me.tbIOLRevision.Name = "tbIOLRevision"
        Me.tbIOLRevision.ReadOnly = True
        Me.tbIOLRevision.Size = New System.Drawing.Size(69, 20)
        Me.tbIOLRevision.TabIndex = 27
        '
        'tbHWRevision
        '
        Me.tbHWRevision.Location = New System.Drawing.Point(112, 221)
        Me.tbHWRevision.Margin = New System.Windows.Forms.Padding(2)
        Me.tbHWRevision.Name = "tbHWRevision"
        Me.tbHWRevision.ReadOnly = True
        Me.tbHWRevision.Size = New System.Drawing.Size(87, 20)
        Me.tbHWRevision.TabIndex = 26
        '
        'tbDate
        '
        Me.tbDate.Location = New System.Drawing.Point(306, 317)
        Me.tbDate.Margin = New System.Windows.Forms.Padding(2)
        Me.tbDate.Name = "tbDate"
        Me.tbDate.ReadOnly = True
        Me.tbDate.Size = New System.Drawing.Size(69, 20)
        Me.tbDate.TabIndex = 25
        '
        'tbDocumentRevision
        '
        Me.tbDocumentRevision.Location = New System.Drawing.Point(112, 317)
        Me.tbDocumentRevision.Margin = New System.Windows.Forms.Padding(2)
        Me.tbDocumentRevision.Name = "tbDocumentRevision"
        Me.tbDocumentRevision.ReadOnly = True
        Me.tbDocumentRevision.Size = New System.Drawing.Size(87, 20)
        Me.tbDocumentRevision.TabIndex = 24
        '
        'lblIOLVersion
        '
        Me.lblIOLVersion.AutoSize = True
        Me.lblIOLVersion.Location = New System.Drawing.Point(212, 199)
        Me.lblIOLVersion.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblIOLVersion.Name = "lblIOLVersion"
        Me.lblIOLVersion.Size = New System.Drawing.Size(79, 13)
        Me.lblIOLVersion.TabIndex = 23
        Me.lblIOLVersion.Text = "IO-Link-Version"
        '
        'lblHWRevision
        '
        Me.lblHWRevision.AutoSize = True
        Me.lblHWRevision.Location = New System.Drawing.Point(2, 224)
        Me.lblHWRevision.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblHWRevision.Name = "lblHWRevision"
        Me.lblHWRevision.Size = New System.Drawing.Size(91, 13)
        Me.lblHWRevision.TabIndex = 22
        Me.lblHWRevision.Text = "Hardware-Version"
        '
        'lblDate
        '
        Me.lblDate.AutoSize = True
        Me.lblDate.Location = New System.Drawing.Point(212, 320)
        Me.lblDate.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(87, 13)
        Me.lblDate.TabIndex = 21
        Me.lblDate.Text = "Erstellungsdatum"
        '
        'lblDocument
        '
        Me.lblDocument.AutoSize = True
        Me.lblDocument.Location = New System.Drawing.Point(2, 320)
        Me.lblDocument.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDocument.Name = "lblDocument"
        Me.lblDocument.Size = New System.Drawing.Size(90, 13)
        Me.lblDocument.TabIndex = 20
        Me.lblDocument.Text = "Dokumentversion"
        '
        'tbVendorID
        '
        Me.tbVendorID.Location = New System.Drawing.Point(215, 32)
        Me.tbVendorID.Margin = New System.Windows.Forms.Padding(2)
        Me.tbVendorID.Name = "tbVendorID"
        Me.tbVendorID.ReadOnly = True
        Me.tbVendorID.Size = New System.Drawing.Size(160, 20)
        Me.tbVendorID.TabIndex = 19
        '
        'LblVendorID
        '
        Me.LblVendorID.AutoSize = True
        Me.LblVendorID.Location = New System.Drawing.Point(141, 35)
        Me.LblVendorID.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LblVendorID.Name = "LblVendorID"
        Me.LblVendorID.Size = New System.Drawing.Size(55, 13)
        Me.LblVendorID.TabIndex = 18
        Me.LblVendorID.Text = "Vendor ID"
        '
        'tbIOD
        '
        Me.tbIOD.Location = New System.Drawing.Point(112, 293)
        Me.tbIOD.Margin = New System.Windows.Forms.Padding(2)
        Me.tbIOD.Name = "tbIOD"
        Me.tbIOD.ReadOnly = True
        Me.tbIOD.Size = New System.Drawing.Size(432, 20)
        Me.tbIOD.TabIndex = 17
        '
        'lblIOD
        '
        Me.lblIOD.AutoSize = True
        Me.lblIOD.Location = New System.Drawing.Point(2, 296)
        Me.lblIOD.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblIOD.Name = "lblIOD"
        Me.lblIOD.Size = New System.Drawing.Size(34, 13)
        Me.lblIOD.TabIndex = 16
        Me.lblIOD.Text = "IODD"
        '
        'tbDeviceID
        '
        Me.tbDeviceID.Location = New System.Drawing.Point(112, 196)
        Me.tbDeviceID.Margin = New System.Windows.Forms.Padding(2)
        Me.tbDeviceID.Name = "tbDeviceID"
        Me.tbDeviceID.ReadOnly = True
        Me.tbDeviceID.Size = New System.Drawing.Size(87, 20)
        Me.tbDeviceID.TabIndex = 15
        '
        'lblDeviceID
        '
        Me.lblDeviceID.AutoSize = True
        Me.lblDeviceID.Location = New System.Drawing.Point(2, 199)
        Me.lblDeviceID.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDeviceID.Name = "lblDeviceID"
        Me.lblDeviceID.Size = New System.Drawing.Size(55, 13)
        Me.lblDeviceID.TabIndex = 14
        Me.lblDeviceID.Text = "Device ID"
        '
        'tbVendorName
        '
        Me.tbVendorName.Location = New System.Drawing.Point(215, 8)
        Me.tbVendorName.Margin = New System.Windows.Forms.Padding(2)
        Me.tbVendorName.Name = "tbVendorName"
        Me.tbVendorName.ReadOnly = True
        Me.tbVendorName.Size = New System.Drawing.Size(160, 20)
        Me.tbVendorName.TabIndex = 11
        '
        'lblVendor
        '
        Me.lblVendor.AutoSize = True
        Me.lblVendor.Location = New System.Drawing.Point(141, 11)
        Me.lblVendor.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblVendor.Name = "lblVendor"
        Me.lblVendor.Size = New System.Drawing.Size(51, 13)
        Me.lblVendor.TabIndex = 10
        Me.lblVendor.Text = "Hersteller"
        '
        'PbVendor
        '
        Me.PbVendor.Location = New System.Drawing.Point(384, 8)
        Me.PbVendor.Margin = New System.Windows.Forms.Padding(2)
        Me.PbVendor.Name = "PbVendor"
        Me.PbVendor.Size = New System.Drawing.Size(160, 90)
        Me.PbVendor.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PbVendor.TabIndex = 9
        Me.PbVendor.TabStop = False
        '
        'PbDevice
        '
        Me.PbDevice.Location = New System.Drawing.Point(384, 129)
        Me.PbDevice.Margin = New System.Windows.Forms.Padding(2)
        Me.PbDevice.Name = "PbDevice"
        Me.PbDevice.Size = New System.Drawing.Size(160, 160)
        Me.PbDevice.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PbDevice.TabIndex = 8
        Me.PbDevice.TabStop = False
        '
        'tbDeviceName
        '
        Me.tbDeviceName.Location = New System.Drawing.Point(112, 105)
        Me.tbDeviceName.Margin = New System.Windows.Forms.Padding(2)
        Me.tbDeviceName.Name = "tbDeviceName"
        Me.tbDeviceName.ReadOnly = True
        Me.tbDeviceName.Size = New System.Drawing.Size(432, 20)
        Me.tbDeviceName.TabIndex = 7
        '
        'PbBusType
        '
        Me.PbBusType.Image = My.Resources.Resources.IO_Link_Logo
        Me.PbBusType.Location = New System.Drawing.Point(3, 8)
        Me.PbBusType.Margin = New System.Windows.Forms.Padding(2)
        Me.PbBusType.Name = "PbBusType"
        Me.PbBusType.Size = New System.Drawing.Size(132, 49)
        Me.PbBusType.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PbBusType.TabIndex = 5
        Me.PbBusType.TabStop = False
        '
        'lblDevice
        '
        Me.lblDevice.AutoSize = True
        Me.lblDevice.Location = New System.Drawing.Point(2, 107)
        Me.lblDevice.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDevice.Name = "lblDevice"
        Me.lblDevice.Size = New System.Drawing.Size(33, 13)
        Me.lblDevice.TabIndex = 3
        Me.lblDevice.Text = "Gerät"
        '
        'ProcessData
        '
        Me.ProcessData.Controls.Add(Me.DGV_ProcessData)
        Me.ProcessData.Location = New System.Drawing.Point(4, 22)
        Me.ProcessData.Margin = New System.Windows.Forms.Padding(2)
        Me.ProcessData.Name = "ProcessData"
        Me.ProcessData.Padding = New System.Windows.Forms.Padding(2)
        Me.ProcessData.Size = New System.Drawing.Size(551, 343)
        Me.ProcessData.TabIndex = 0
        Me.ProcessData.Text = "Process Data"
        Me.ProcessData.UseVisualStyleBackColor = True
        '
        'DGV_ProcessData
        '
        Me.DGV_ProcessData.AllowUserToAddRows = False
        Me.DGV_ProcessData.AllowUserToDeleteRows = False
        Me.DGV_ProcessData.AllowUserToResizeRows = False
        Me.DGV_ProcessData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV_ProcessData.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DGV_ProcessData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_ProcessData.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.C_Text, Me.C_Value, Me.Unit})
        Me.DGV_ProcessData.Location = New System.Drawing.Point(0, 0)
        Me.DGV_ProcessData.Margin = New System.Windows.Forms.Padding(2)
        Me.DGV_ProcessData.MultiSelect = False
        Me.DGV_ProcessData.Name = "DGV_ProcessData"
        Me.DGV_ProcessData.RowHeadersVisible = False
        Me.DGV_ProcessData.RowTemplate.Height = 24
        Me.DGV_ProcessData.Size = New System.Drawing.Size(553, 315)
        Me.DGV_ProcessData.TabIndex = 0
        '
        'C_Text
        '
        Me.C_Text.HeaderText = "Name"
        Me.C_Text.MinimumWidth = 350
        Me.C_Text.Name = "C_Text"
        Me.C_Text.ReadOnly = True
        Me.C_Text.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'C_Value
        '
        Me.C_Value.HeaderText = "Prozesswert"
        Me.C_Value.MinimumWidth = 110
        Me.C_Value.Name = "C_Value"
        Me.C_Value.ReadOnly = True
        Me.C_Value.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Unit
        '
        Me.Unit.HeaderText = "Einheit"
        Me.Unit.MinimumWidth = 80
        Me.Unit.Name = "Unit"
        Me.Unit.ReadOnly = True
        Me.Unit.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'PARAM
        '
        Me.PARAM.Controls.Add(Me.DGV_Parameter)
        Me.PARAM.Location = New System.Drawing.Point(4, 22)
        Me.PARAM.Margin = New System.Windows.Forms.Padding(2)
        Me.PARAM.Name = "PARAM"
        Me.PARAM.Size = New System.Drawing.Size(551, 343)
        Me.PARAM.TabIndex = 2
        Me.PARAM.Text = "Parameter"
        Me.PARAM.UseVisualStyleBackColor = True
        '
        'DGV_Parameter
        '
        Me.DGV_Parameter.AllowUserToAddRows = False
        Me.DGV_Parameter.AllowUserToDeleteRows = False
        Me.DGV_Parameter.AllowUserToResizeRows = False
        Me.DGV_Parameter.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV_Parameter.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DGV_Parameter.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Parameter.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.C_Parameter, Me.Access, Me.C_Default, Me.C_ParValue, Me.C_Unit})
        Me.DGV_Parameter.Location = New System.Drawing.Point(0, 0)
        Me.DGV_Parameter.Margin = New System.Windows.Forms.Padding(2)
        Me.DGV_Parameter.MultiSelect = False
        Me.DGV_Parameter.Name = "DGV_Parameter"
        Me.DGV_Parameter.RowHeadersVisible = False
        Me.DGV_Parameter.RowTemplate.Height = 24
        Me.DGV_Parameter.Size = New System.Drawing.Size(549, 317)
        Me.DGV_Parameter.TabIndex = 0
        '
        'C_Parameter
        '
        Me.C_Parameter.HeaderText = "Name"
        Me.C_Parameter.MinimumWidth = 244
        Me.C_Parameter.Name = "C_Parameter"
        Me.C_Parameter.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Access
        '
        Me.Access.HeaderText = "R/W"
        Me.Access.MinimumWidth = 40
        Me.Access.Name = "Access"
        Me.Access.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'C_Default
        '
        Me.C_Default.HeaderText = "Voreinstellung"
        Me.C_Default.MinimumWidth = 100
        Me.C_Default.Name = "C_Default"
        Me.C_Default.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'C_ParValue
        '
        Me.C_ParValue.HeaderText = "Wert"
        Me.C_ParValue.MinimumWidth = 100
        Me.C_ParValue.Name = "C_ParValue"
        Me.C_ParValue.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'C_Unit
        '
        Me.C_Unit.HeaderText = "Einheit"
        Me.C_Unit.MinimumWidth = 50
        Me.C_Unit.Name = "C_Unit"
        Me.C_Unit.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Scope
        '
        Me.Scope.Controls.Add(Me.UcScope1)
        Me.Scope.Location = New System.Drawing.Point(4, 22)
        Me.Scope.Name = "Scope"
        Me.Scope.Size = New System.Drawing.Size(551, 343)
        Me.Scope.TabIndex = 5
        Me.Scope.Text = "Scope"
        Me.Scope.UseVisualStyleBackColor = True
        '
        'UcScope1
        '
        Me.UcScope1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UcScope1.Location = New System.Drawing.Point(0, 0)
        Me.UcScope1.Name = "UcScope1"
        Me.UcScope1.Size = New System.Drawing.Size(551, 316)
        Me.UcScope1.TabIndex = 0
        '
        'Debug
        '
        Me.Debug.Controls.Add(Me.Label5)
        Me.Debug.Controls.Add(Me.Label3)
        Me.Debug.Controls.Add(Me.Label2)
        Me.Debug.Controls.Add(Me.Label1)
        Me.Debug.Controls.Add(Me.Debug_Button_Read_PDO)
        Me.Debug.Controls.Add(Me.Debug_Button_Read_PDI)
        Me.Debug.Controls.Add(Me.Debug_TB_PDO)
        Me.Debug.Controls.Add(Me.Debug_TB_PDI)
        Me.Debug.Controls.Add(Me.Debug_Button_WriteVariable)
        Me.Debug.Controls.Add(Me.Debug_Button_ReadVariable)
        Me.Debug.Controls.Add(Me.Debug_TB_VarWert)
        Me.Debug.Controls.Add(Me.Debug_TB_SubIndex)
        Me.Debug.Controls.Add(Me.Debug_TB_Index)
        Me.Debug.Location = New System.Drawing.Point(4, 22)
        Me.Debug.Name = "Debug"
        Me.Debug.Size = New System.Drawing.Size(551, 343)
        Me.Debug.TabIndex = 6
        Me.Debug.Text = "Debug"
        Me.Debug.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(7, 126)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(246, 13)
        Me.Label5.TabIndex = 54
        Me.Label5.Text = "Werte als Liste Bytes dezimal durch Blank getrennt"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(159, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(246, 13)
        Me.Label3.TabIndex = 52
        Me.Label3.Text = "Werte als Liste Bytes dezimal durch Blank getrennt"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(83, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(51, 13)
        Me.Label2.TabIndex = 51
        Me.Label2.Text = "Subindex"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 56)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 50
        Me.Label1.Text = "Index"
        '
        'Debug_Button_Read_PDO
        '
        Me.Debug_Button_Read_PDO.Location = New System.Drawing.Point(440, 167)
        Me.Debug_Button_Read_PDO.Name = "Debug_Button_Read_PDO"
        Me.Debug_Button_Read_PDO.Size = New System.Drawing.Size(101, 21)
        Me.Debug_Button_Read_PDO.TabIndex = 49
        Me.Debug_Button_Read_PDO.Text = "read PDO"
        Me.Debug_Button_Read_PDO.UseVisualStyleBackColor = True
        '
        'Debug_Button_Read_PDI
        '
        Me.Debug_Button_Read_PDI.Location = New System.Drawing.Point(440, 141)
        Me.Debug_Button_Read_PDI.Name = "Debug_Button_Read_PDI"
        Me.Debug_Button_Read_PDI.Size = New System.Drawing.Size(101, 21)
        Me.Debug_Button_Read_PDI.TabIndex = 48
        Me.Debug_Button_Read_PDI.Text = "read PDI"
        Me.Debug_Button_Read_PDI.UseVisualStyleBackColor = True
        '
        'Debug_TB_PDO
        '
        Me.Debug_TB_PDO.Location = New System.Drawing.Point(10, 168)
        Me.Debug_TB_PDO.Name = "Debug_TB_PDO"
        Me.Debug_TB_PDO.Size = New System.Drawing.Size(424, 20)
        Me.Debug_TB_PDO.TabIndex = 47
        '
        'Debug_TB_PDI
        '
        Me.Debug_TB_PDI.Location = New System.Drawing.Point(10, 142)
        Me.Debug_TB_PDI.Name = "Debug_TB_PDI"
        Me.Debug_TB_PDI.Size = New System.Drawing.Size(424, 20)
        Me.Debug_TB_PDI.TabIndex = 46
        '
        'Debug_Button_WriteVariable
        '
        Me.Debug_Button_WriteVariable.Location = New System.Drawing.Point(497, 69)
        Me.Debug_Button_WriteVariable.Name = "Debug_Button_WriteVariable"
        Me.Debug_Button_WriteVariable.Size = New System.Drawing.Size(44, 22)
        Me.Debug_Button_WriteVariable.TabIndex = 45
        Me.Debug_Button_WriteVariable.Text = "write"
        Me.Debug_Button_WriteVariable.UseVisualStyleBackColor = True
        '
        'Debug_Button_ReadVariable
        '
        Me.Debug_Button_ReadVariable.Location = New System.Drawing.Point(440, 70)
        Me.Debug_Button_ReadVariable.Name = "Debug_Button_ReadVariable"
        Me.Debug_Button_ReadVariable.Size = New System.Drawing.Size(51, 21)
        Me.Debug_Button_ReadVariable.TabIndex = 44
        Me.Debug_Button_ReadVariable.Text = "read"
        Me.Debug_Button_ReadVariable.UseVisualStyleBackColor = True
        '
        'Debug_TB_VarWert
        '
        Me.Debug_TB_VarWert.Location = New System.Drawing.Point(162, 72)
        Me.Debug_TB_VarWert.Name = "Debug_TB_VarWert"
        Me.Debug_TB_VarWert.Size = New System.Drawing.Size(272, 20)
        Me.Debug_TB_VarWert.TabIndex = 43
        '
        'Debug_TB_SubIndex
        '
        Me.Debug_TB_SubIndex.Location = New System.Drawing.Point(86, 72)
        Me.Debug_TB_SubIndex.Name = "Debug_TB_SubIndex"
        Me.Debug_TB_SubIndex.Size = New System.Drawing.Size(70, 20)
        Me.Debug_TB_SubIndex.TabIndex = 42
        '
        'Debug_TB_Index
        '
        Me.Debug_TB_Index.Location = New System.Drawing.Point(10, 72)
        Me.Debug_TB_Index.Name = "Debug_TB_Index"
        Me.Debug_TB_Index.Size = New System.Drawing.Size(70, 20)
        Me.Debug_TB_Index.TabIndex = 41
        '
        'TimerProcessDataRead
        '
        '
        'cmd_close
        '
        Me.cmd_close.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_close.Location = New System.Drawing.Point(538, 2)
        Me.cmd_close.Margin = New System.Windows.Forms.Padding(2)
        Me.cmd_close.Name = "cmd_close"
        Me.cmd_close.Size = New System.Drawing.Size(18, 19)
        Me.cmd_close.TabIndex = 4
        Me.cmd_close.Text = "X"
        Me.cmd_close.UseVisualStyleBackColor = True
        Me.cmd_close.Visible = False
        '
        'VariablesContextMenuStrip
        '
        Me.VariablesContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_TB, Me.TSM_CB, Me.TSM_Button, Me.TSM_ButtonCancel, Me.TSM_Separator, Me.TSM_Write, Me.TSM_WriteLastEdited, Me.TSM_WriteDirect})
        Me.VariablesContextMenuStrip.Name = "VariablesContextMenuStrip"
        Me.VariablesContextMenuStrip.Size = New System.Drawing.Size(341, 171)
        '
        'TSM_TB
        '
        Me.TSM_TB.AcceptsReturn = True
        Me.TSM_TB.AutoSize = False
        Me.TSM_TB.Name = "TSM_TB"
        Me.TSM_TB.Size = New System.Drawing.Size(280, 24)
        '
        'TSM_CB
        '
        Me.TSM_CB.AutoSize = False
        Me.TSM_CB.Name = "TSM_CB"
        Me.TSM_CB.Size = New System.Drawing.Size(280, 21)
        '
        'TSM_Button
        '
        Me.TSM_Button.Name = "TSM_Button"
        Me.TSM_Button.Size = New System.Drawing.Size(340, 22)
        Me.TSM_Button.Text = "Button"
        '
        'TSM_ButtonCancel
        '
        Me.TSM_ButtonCancel.Name = "TSM_ButtonCancel"
        Me.TSM_ButtonCancel.Size = New System.Drawing.Size(340, 22)
        Me.TSM_ButtonCancel.Text = "ButtonCancel"
        '
        'TSM_Separator
        '
        Me.TSM_Separator.Name = "TSM_Separator"
        Me.TSM_Separator.Size = New System.Drawing.Size(337, 6)
        '
        'TSM_Write
        '
        Me.TSM_Write.Name = "TSM_Write"
        Me.TSM_Write.Size = New System.Drawing.Size(340, 22)
        Me.TSM_Write.Text = "Diesen Wert übertragen"
        '
        'TSM_WriteLastEdited
        '
        Me.TSM_WriteLastEdited.Enabled = False
        Me.TSM_WriteLastEdited.Name = "TSM_WriteLastEdited"
        Me.TSM_WriteLastEdited.Size = New System.Drawing.Size(340, 22)
        Me.TSM_WriteLastEdited.Text = "Zuletzt geänderte Werte übertragen"
        '
        'TSM_WriteDirect
        '
        Me.TSM_WriteDirect.Checked = True
        Me.TSM_WriteDirect.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TSM_WriteDirect.Name = "TSM_WriteDirect"
        Me.TSM_WriteDirect.Size = New System.Drawing.Size(340, 22)
        Me.TSM_WriteDirect.Text = "Werte nach Eingabe sofort schreiben"
        '
        'TimerDynamic
        '
        Me.TimerDynamic.Interval = 2000
        '
        'ucDT_IODTgen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmd_close)
        Me.Controls.Add(Me.TabControl1)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "ucDT_IODTgen"
        Me.Size = New System.Drawing.Size(560, 372)
        Me.TabControl1.ResumeLayout(False)
        Me.Common.ResumeLayout(False)
        Me.Common.PerformLayout()
        CType(Me.PbVendor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PbDevice, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PbBusType, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ProcessData.ResumeLayout(False)
        CType(Me.DGV_ProcessData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PARAM.ResumeLayout(False)
        CType(Me.DGV_Parameter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Scope.ResumeLayout(False)
        Me.Debug.ResumeLayout(False)
        Me.Debug.PerformLayout()
        Me.VariablesContextMenuStrip.ResumeLayout(False)
        Me.VariablesContextMenuStrip.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents Common As System.Windows.Forms.TabPage
    Friend WithEvents tbVendorID As System.Windows.Forms.TextBox
    Friend WithEvents LblVendorID As System.Windows.Forms.Label
    Friend WithEvents tbIOD As System.Windows.Forms.TextBox
    Friend WithEvents lblIOD As System.Windows.Forms.Label
    Friend WithEvents tbDeviceID As System.Windows.Forms.TextBox
    Friend WithEvents lblDeviceID As System.Windows.Forms.Label
    Friend WithEvents tbVendorName As System.Windows.Forms.TextBox
    Friend WithEvents lblVendor As System.Windows.Forms.Label
    Friend WithEvents PbVendor As System.Windows.Forms.PictureBox
    Friend WithEvents PbDevice As System.Windows.Forms.PictureBox
    Friend WithEvents tbDeviceName As System.Windows.Forms.TextBox
    Friend WithEvents PbBusType As System.Windows.Forms.PictureBox
    Friend WithEvents lblDevice As System.Windows.Forms.Label
    Friend WithEvents ProcessData As System.Windows.Forms.TabPage
    Friend WithEvents PARAM As System.Windows.Forms.TabPage
    Friend WithEvents TimerProcessDataRead As System.Windows.Forms.Timer
    Friend WithEvents cmd_close As System.Windows.Forms.Button
    Friend WithEvents lblHWRevision As System.Windows.Forms.Label
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents lblDocument As System.Windows.Forms.Label
    Friend WithEvents tbHWRevision As System.Windows.Forms.TextBox
    Friend WithEvents tbDate As System.Windows.Forms.TextBox
    Friend WithEvents tbDocumentRevision As System.Windows.Forms.TextBox
    Friend WithEvents DGV_ProcessData As System.Windows.Forms.DataGridView
    Friend WithEvents DGV_Parameter As System.Windows.Forms.DataGridView
    Friend WithEvents tbIOLRevision As System.Windows.Forms.TextBox
    Friend WithEvents lblIOLVersion As System.Windows.Forms.Label
    Friend WithEvents VariablesContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents TSM_Write As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_WriteLastEdited As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_WriteDirect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_TB As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents TSM_Separator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSM_CB As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents C_Text As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C_Value As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Unit As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C_Parameter As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Access As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C_Default As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C_ParValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C_Unit As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cmdDurtyFlag As System.Windows.Forms.Button
    Friend WithEvents Scope As System.Windows.Forms.TabPage
    Friend WithEvents UcScope1 As JalvoLix.ucScope
    Friend WithEvents Debug As System.Windows.Forms.TabPage
    Friend WithEvents Debug_Button_Read_PDO As System.Windows.Forms.Button
    Friend WithEvents Debug_Button_Read_PDI As System.Windows.Forms.Button
    Friend WithEvents Debug_TB_PDO As System.Windows.Forms.TextBox
    Friend WithEvents Debug_TB_PDI As System.Windows.Forms.TextBox
    Friend WithEvents Debug_Button_WriteVariable As System.Windows.Forms.Button
    Friend WithEvents Debug_Button_ReadVariable As System.Windows.Forms.Button
    Friend WithEvents Debug_TB_VarWert As System.Windows.Forms.TextBox
    Friend WithEvents Debug_TB_SubIndex As System.Windows.Forms.TextBox
    Friend WithEvents Debug_TB_Index As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbFWRevision As System.Windows.Forms.TextBox
    Friend WithEvents lblFWRevision As System.Windows.Forms.Label
    Friend WithEvents tbMinCycleTime As System.Windows.Forms.TextBox
    Friend WithEvents lblMinCycleTime As System.Windows.Forms.Label
    Friend WithEvents tbBaudrate As System.Windows.Forms.TextBox
    Friend WithEvents lblBaudrate As System.Windows.Forms.Label
    Friend WithEvents tbSioSupported As System.Windows.Forms.TextBox
    Friend WithEvents lblSioSupported As System.Windows.Forms.Label
    Friend WithEvents TSM_Button As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_ButtonCancel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbDeviceText As System.Windows.Forms.TextBox
    Friend WithEvents lblDeviceText As System.Windows.Forms.Label
    Friend WithEvents TimerDynamic As System.Windows.Forms.Timer

End Class
