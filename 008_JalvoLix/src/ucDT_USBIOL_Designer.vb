Partial Class ucDT_USBIOL
    Inherits System.Windows.Forms.UserControl

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Kann mit dem Windows Form-Designer modifiziert werden.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucDT_USBIOL))
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.Common = New System.Windows.Forms.TabPage
        Me.GBSTM32 = New System.Windows.Forms.GroupBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.tbIOLPort2 = New System.Windows.Forms.TextBox
        Me.lblModul2 = New System.Windows.Forms.Label
        Me.LblPort2 = New System.Windows.Forms.Label
        Me.PBPort2 = New System.Windows.Forms.PictureBox
        Me.PBPort_na_2 = New System.Windows.Forms.PictureBox
        Me.PBPort2_no = New System.Windows.Forms.PictureBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.PBPort3 = New System.Windows.Forms.PictureBox
        Me.LblPort3 = New System.Windows.Forms.Label
        Me.tbIOLPort3 = New System.Windows.Forms.TextBox
        Me.lblModul3 = New System.Windows.Forms.Label
        Me.PBPort_na_3 = New System.Windows.Forms.PictureBox
        Me.PBPort3_no = New System.Windows.Forms.PictureBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.tbIOLPort1 = New System.Windows.Forms.TextBox
        Me.lblModul1 = New System.Windows.Forms.Label
        Me.LblPort1 = New System.Windows.Forms.Label
        Me.PBPort1 = New System.Windows.Forms.PictureBox
        Me.PBPort_na_1 = New System.Windows.Forms.PictureBox
        Me.PBPort1_no = New System.Windows.Forms.PictureBox
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.LblPort0 = New System.Windows.Forms.Label
        Me.PBPort0 = New System.Windows.Forms.PictureBox
        Me.PBPort0_no = New System.Windows.Forms.PictureBox
        Me.PBPort_na_0 = New System.Windows.Forms.PictureBox
        Me.tbIOLPort0 = New System.Windows.Forms.TextBox
        Me.lblModul0 = New System.Windows.Forms.Label
        Me.CmdCheckConfigSTM = New System.Windows.Forms.Button
        Me.cmd_Actuate = New System.Windows.Forms.Button
        Me.GB_ConnectedDevice = New System.Windows.Forms.GroupBox
        Me.cmdDeleteDevice = New System.Windows.Forms.Button
        Me.tb_IOL_DeviceText = New System.Windows.Forms.TextBox
        Me.lbl_IOL_DeviceText = New System.Windows.Forms.Label
        Me.PBIOLDevice = New System.Windows.Forms.PictureBox
        Me.tb_IOL_VendorID = New System.Windows.Forms.TextBox
        Me.lbl_IOL_VendorID = New System.Windows.Forms.Label
        Me.lbl_IOL_DeviceID = New System.Windows.Forms.Label
        Me.cmdCheckConfig = New System.Windows.Forms.Button
        Me.tb_IOL_DeviceID = New System.Windows.Forms.TextBox
        Me.tb_IOL_VendorName = New System.Windows.Forms.TextBox
        Me.lbl_IOL_VendorName = New System.Windows.Forms.Label
        Me.tb_IOL_DeviceName = New System.Windows.Forms.TextBox
        Me.lbl_IOL_DeviceName = New System.Windows.Forms.Label
        Me.lbl_Version = New System.Windows.Forms.Label
        Me.tb_Version = New System.Windows.Forms.TextBox
        Me.cb_COMPort = New System.Windows.Forms.ComboBox
        Me.lbl_ComPort = New System.Windows.Forms.Label
        Me.tb_VendorName = New System.Windows.Forms.TextBox
        Me.lbl_Vendor = New System.Windows.Forms.Label
        Me.PbVendor = New System.Windows.Forms.PictureBox
        Me.PbDevice = New System.Windows.Forms.PictureBox
        Me.tb_DeviceName = New System.Windows.Forms.TextBox
        Me.PbBusType = New System.Windows.Forms.PictureBox
        Me.lbl_Device = New System.Windows.Forms.Label
        Me.DevTool_Manual = New System.Windows.Forms.TabPage
        Me.GBoxTrace = New System.Windows.Forms.GroupBox
        Me.RBTraceOn = New System.Windows.Forms.RadioButton
        Me.RBTraceOff = New System.Windows.Forms.RadioButton
        Me.tbTrace = New System.Windows.Forms.TextBox
        Me.GBoxProcessData = New System.Windows.Forms.GroupBox
        Me.cmdPDWrite = New System.Windows.Forms.Button
        Me.tbOutputsW = New System.Windows.Forms.TextBox
        Me.lblPDHexDec = New System.Windows.Forms.Label
        Me.RBPDChr = New System.Windows.Forms.RadioButton
        Me.RBPDDec = New System.Windows.Forms.RadioButton
        Me.RBPDHex = New System.Windows.Forms.RadioButton
        Me.cmdPDRead = New System.Windows.Forms.Button
        Me.tbOutputsR = New System.Windows.Forms.TextBox
        Me.tbInputs = New System.Windows.Forms.TextBox
        Me.lblOutputs = New System.Windows.Forms.Label
        Me.lblInputs = New System.Windows.Forms.Label
        Me.GBoxParameters = New System.Windows.Forms.GroupBox
        Me.RBchr = New System.Windows.Forms.RadioButton
        Me.RBdec = New System.Windows.Forms.RadioButton
        Me.RBhex = New System.Windows.Forms.RadioButton
        Me.cmdWrite = New System.Windows.Forms.Button
        Me.tbDataW = New System.Windows.Forms.TextBox
        Me.lblDataW = New System.Windows.Forms.Label
        Me.tbSubIndexW = New System.Windows.Forms.TextBox
        Me.tbIndexW = New System.Windows.Forms.TextBox
        Me.lblSubIndexW = New System.Windows.Forms.Label
        Me.lblIndexW = New System.Windows.Forms.Label
        Me.cmdRead = New System.Windows.Forms.Button
        Me.tbDataR = New System.Windows.Forms.TextBox
        Me.lblDataR = New System.Windows.Forms.Label
        Me.tbSubIndexR = New System.Windows.Forms.TextBox
        Me.tbIndexR = New System.Windows.Forms.TextBox
        Me.lblSubIndexR = New System.Windows.Forms.Label
        Me.lblIndexR = New System.Windows.Forms.Label
        Me.GBoxPortConfig = New System.Windows.Forms.GroupBox
        Me.tbMs = New System.Windows.Forms.Label
        Me.tbCycleTime = New System.Windows.Forms.TextBox
        Me.lblCycleTime = New System.Windows.Forms.Label
        Me.cbOutputsValid = New System.Windows.Forms.CheckBox
        Me.cmdFallBack = New System.Windows.Forms.Button
        Me.cmdSIOinput = New System.Windows.Forms.Button
        Me.cmdConnect = New System.Windows.Forms.Button
        Me.cmdReset = New System.Windows.Forms.Button
        Me.DevTool_Mandatory = New System.Windows.Forms.TabPage
        Me.DevTool_DeviceParameter = New System.Windows.Forms.TabPage
        Me.DevTool_ProcessData = New System.Windows.Forms.TabPage
        Me.TimerProcessData = New System.Windows.Forms.Timer(Me.components)
        Me.cmd_Close = New System.Windows.Forms.Button
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.Common.SuspendLayout()
        Me.GBSTM32.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.PBPort2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PBPort_na_2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PBPort2_no, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox4.SuspendLayout()
        CType(Me.PBPort3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PBPort_na_3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PBPort3_no, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.PBPort1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PBPort_na_1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PBPort1_no, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox5.SuspendLayout()
        CType(Me.PBPort0, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PBPort0_no, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PBPort_na_0, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GB_ConnectedDevice.SuspendLayout()
        CType(Me.PBIOLDevice, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PbVendor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PbDevice, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PbBusType, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.DevTool_Manual.SuspendLayout()
        Me.GBoxTrace.SuspendLayout()
        Me.GBoxProcessData.SuspendLayout()
        Me.GBoxParameters.SuspendLayout()
        Me.GBoxPortConfig.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.Common)
        Me.TabControl1.Controls.Add(Me.DevTool_Manual)
        Me.TabControl1.Controls.Add(Me.DevTool_Mandatory)
        Me.TabControl1.Controls.Add(Me.DevTool_DeviceParameter)
        Me.TabControl1.Controls.Add(Me.DevTool_ProcessData)
        Me.TabControl1.Location = New System.Drawing.Point(2, 2)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(2)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(555, 412)
        Me.TabControl1.TabIndex = 0
        '
        'Common
        '
        Me.Common.Controls.Add(Me.GBSTM32)
        Me.Common.Controls.Add(Me.cmd_Actuate)
        Me.Common.Controls.Add(Me.GB_ConnectedDevice)
        Me.Common.Controls.Add(Me.lbl_Version)
        Me.Common.Controls.Add(Me.tb_Version)
        Me.Common.Controls.Add(Me.cb_COMPort)
        Me.Common.Controls.Add(Me.lbl_ComPort)
        Me.Common.Controls.Add(Me.tb_VendorName)
        Me.Common.Controls.Add(Me.lbl_Vendor)
        Me.Common.Controls.Add(Me.PbVendor)
        Me.Common.Controls.Add(Me.PbDevice)
        Me.Common.Controls.Add(Me.tb_DeviceName)
        Me.Common.Controls.Add(Me.PbBusType)
        Me.Common.Controls.Add(Me.lbl_Device)
        Me.Common.Location = New System.Drawing.Point(4, 22)
        Me.Common.Margin = New System.Windows.Forms.Padding(2)
        Me.Common.Name = "Common"
        Me.Common.Padding = New System.Windows.Forms.Padding(2)
        Me.Common.Size = New System.Drawing.Size(547, 386)
        Me.Common.TabIndex = 0
        Me.Common.Text = "Common"
        Me.Common.UseVisualStyleBackColor = True
        '
        'GBSTM32
        '
        Me.GBSTM32.Controls.Add(Me.GroupBox3)
        Me.GBSTM32.Controls.Add(Me.GroupBox4)
        Me.GBSTM32.Controls.Add(Me.GroupBox2)
        Me.GBSTM32.Controls.Add(Me.GroupBox5)
        Me.GBSTM32.Controls.Add(Me.CmdCheckConfigSTM)
        Me.GBSTM32.Location = New System.Drawing.Point(2, 159)
        Me.GBSTM32.Margin = New System.Windows.Forms.Padding(2)
        Me.GBSTM32.Name = "GBSTM32"
        Me.GBSTM32.Padding = New System.Windows.Forms.Padding(2)
        Me.GBSTM32.Size = New System.Drawing.Size(534, 254)
        Me.GBSTM32.TabIndex = 41
        Me.GBSTM32.TabStop = False
        Me.GBSTM32.Text = "Verbundene Geräte"
        Me.GBSTM32.Visible = False
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.tbIOLPort2)
        Me.GroupBox3.Controls.Add(Me.lblModul2)
        Me.GroupBox3.Controls.Add(Me.LblPort2)
        Me.GroupBox3.Controls.Add(Me.PBPort2)
        Me.GroupBox3.Controls.Add(Me.PBPort_na_2)
        Me.GroupBox3.Controls.Add(Me.PBPort2_no)
        Me.GroupBox3.Location = New System.Drawing.Point(1, 112)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(530, 51)
        Me.GroupBox3.TabIndex = 82
        Me.GroupBox3.TabStop = False
        '
        'tbIOLPort2
        '
        Me.tbIOLPort2.AllowDrop = True
        Me.tbIOLPort2.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbIOLPort2.Location = New System.Drawing.Point(52, 27)
        Me.tbIOLPort2.Margin = New System.Windows.Forms.Padding(2)
        Me.tbIOLPort2.Name = "tbIOLPort2"
        Me.tbIOLPort2.Size = New System.Drawing.Size(474, 19)
        Me.tbIOLPort2.TabIndex = 49
        '
        'lblModul2
        '
        Me.lblModul2.AutoSize = True
        Me.lblModul2.Location = New System.Drawing.Point(162, 10)
        Me.lblModul2.Name = "lblModul2"
        Me.lblModul2.Size = New System.Drawing.Size(97, 13)
        Me.lblModul2.TabIndex = 70
        Me.lblModul2.Text = "Modulbezeichnung"
        '
        'LblPort2
        '
        Me.LblPort2.AutoSize = True
        Me.LblPort2.Location = New System.Drawing.Point(48, 10)
        Me.LblPort2.Name = "LblPort2"
        Me.LblPort2.Size = New System.Drawing.Size(41, 13)
        Me.LblPort2.TabIndex = 63
        Me.LblPort2.Text = "Port 02"
        '
        'PBPort2
        '
        Me.PBPort2.Image = My.Resources.Resources.IO_LINK
        Me.PBPort2.Location = New System.Drawing.Point(16, 20)
        Me.PBPort2.Name = "PBPort2"
        Me.PBPort2.Size = New System.Drawing.Size(20, 19)
        Me.PBPort2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort2.TabIndex = 61
        Me.PBPort2.TabStop = False
        '
        'PBPort_na_2
        '
        Me.PBPort_na_2.Image = My.Resources.Resources.SIOmode
        Me.PBPort_na_2.Location = New System.Drawing.Point(16, 20)
        Me.PBPort_na_2.Name = "PBPort_na_2"
        Me.PBPort_na_2.Size = New System.Drawing.Size(20, 19)
        Me.PBPort_na_2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort_na_2.TabIndex = 74
        Me.PBPort_na_2.TabStop = False
        '
        'PBPort2_no
        '
        Me.PBPort2_no.Image = CType(resources.GetObject("PBPort2_no.Image"), System.Drawing.Image)
        Me.PBPort2_no.Location = New System.Drawing.Point(17, 20)
        Me.PBPort2_no.Name = "PBPort2_no"
        Me.PBPort2_no.Size = New System.Drawing.Size(20, 19)
        Me.PBPort2_no.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort2_no.TabIndex = 82
        Me.PBPort2_no.TabStop = False
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.PBPort3)
        Me.GroupBox4.Controls.Add(Me.LblPort3)
        Me.GroupBox4.Controls.Add(Me.tbIOLPort3)
        Me.GroupBox4.Controls.Add(Me.lblModul3)
        Me.GroupBox4.Controls.Add(Me.PBPort_na_3)
        Me.GroupBox4.Controls.Add(Me.PBPort3_no)
        Me.GroupBox4.Location = New System.Drawing.Point(1, 164)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(529, 51)
        Me.GroupBox4.TabIndex = 83
        Me.GroupBox4.TabStop = False
        '
        'PBPort3
        '
        Me.PBPort3.Image = My.Resources.Resources.IO_LINK
        Me.PBPort3.Location = New System.Drawing.Point(16, 19)
        Me.PBPort3.Name = "PBPort3"
        Me.PBPort3.Size = New System.Drawing.Size(20, 19)
        Me.PBPort3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort3.TabIndex = 60
        Me.PBPort3.TabStop = False
        '
        'LblPort3
        '
        Me.LblPort3.AutoSize = True
        Me.LblPort3.Location = New System.Drawing.Point(48, 8)
        Me.LblPort3.Name = "LblPort3"
        Me.LblPort3.Size = New System.Drawing.Size(41, 13)
        Me.LblPort3.TabIndex = 65
        Me.LblPort3.Text = "Port 03"
        '
        'tbIOLPort3
        '
        Me.tbIOLPort3.AllowDrop = True
        Me.tbIOLPort3.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbIOLPort3.Location = New System.Drawing.Point(52, 27)
        Me.tbIOLPort3.Margin = New System.Windows.Forms.Padding(2)
        Me.tbIOLPort3.Name = "tbIOLPort3"
        Me.tbIOLPort3.Size = New System.Drawing.Size(474, 19)
        Me.tbIOLPort3.TabIndex = 57
        '
        'lblModul3
        '
        Me.lblModul3.AutoSize = True
        Me.lblModul3.Location = New System.Drawing.Point(162, 8)
        Me.lblModul3.Name = "lblModul3"
        Me.lblModul3.Size = New System.Drawing.Size(97, 13)
        Me.lblModul3.TabIndex = 71
        Me.lblModul3.Text = "Modulbezeichnung"
        '
        'PBPort_na_3
        '
        Me.PBPort_na_3.Image = My.Resources.Resources.SIOmode
        Me.PBPort_na_3.Location = New System.Drawing.Point(17, 19)
        Me.PBPort_na_3.Name = "PBPort_na_3"
        Me.PBPort_na_3.Size = New System.Drawing.Size(20, 19)
        Me.PBPort_na_3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort_na_3.TabIndex = 75
        Me.PBPort_na_3.TabStop = False
        '
        'PBPort3_no
        '
        Me.PBPort3_no.Image = CType(resources.GetObject("PBPort3_no.Image"), System.Drawing.Image)
        Me.PBPort3_no.Location = New System.Drawing.Point(17, 19)
        Me.PBPort3_no.Name = "PBPort3_no"
        Me.PBPort3_no.Size = New System.Drawing.Size(20, 19)
        Me.PBPort3_no.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort3_no.TabIndex = 83
        Me.PBPort3_no.TabStop = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.tbIOLPort1)
        Me.GroupBox2.Controls.Add(Me.lblModul1)
        Me.GroupBox2.Controls.Add(Me.LblPort1)
        Me.GroupBox2.Controls.Add(Me.PBPort1)
        Me.GroupBox2.Controls.Add(Me.PBPort_na_1)
        Me.GroupBox2.Controls.Add(Me.PBPort1_no)
        Me.GroupBox2.Location = New System.Drawing.Point(2, 60)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(531, 50)
        Me.GroupBox2.TabIndex = 81
        Me.GroupBox2.TabStop = False
        '
        'tbIOLPort1
        '
        Me.tbIOLPort1.AllowDrop = True
        Me.tbIOLPort1.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbIOLPort1.Location = New System.Drawing.Point(51, 26)
        Me.tbIOLPort1.Margin = New System.Windows.Forms.Padding(2)
        Me.tbIOLPort1.Name = "tbIOLPort1"
        Me.tbIOLPort1.Size = New System.Drawing.Size(474, 19)
        Me.tbIOLPort1.TabIndex = 55
        '
        'lblModul1
        '
        Me.lblModul1.AutoSize = True
        Me.lblModul1.Location = New System.Drawing.Point(163, 10)
        Me.lblModul1.Name = "lblModul1"
        Me.lblModul1.Size = New System.Drawing.Size(97, 13)
        Me.lblModul1.TabIndex = 69
        Me.lblModul1.Text = "Modulbezeichnung"
        '
        'LblPort1
        '
        Me.LblPort1.AutoSize = True
        Me.LblPort1.Location = New System.Drawing.Point(49, 10)
        Me.LblPort1.Name = "LblPort1"
        Me.LblPort1.Size = New System.Drawing.Size(41, 13)
        Me.LblPort1.TabIndex = 64
        Me.LblPort1.Text = "Port 01"
        '
        'PBPort1
        '
        Me.PBPort1.Image = My.Resources.Resources.IO_LINK
        Me.PBPort1.Location = New System.Drawing.Point(16, 16)
        Me.PBPort1.Name = "PBPort1"
        Me.PBPort1.Size = New System.Drawing.Size(20, 19)
        Me.PBPort1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort1.TabIndex = 59
        Me.PBPort1.TabStop = False
        '
        'PBPort_na_1
        '
        Me.PBPort_na_1.Image = My.Resources.Resources.SIOmode
        Me.PBPort_na_1.Location = New System.Drawing.Point(16, 16)
        Me.PBPort_na_1.Name = "PBPort_na_1"
        Me.PBPort_na_1.Size = New System.Drawing.Size(20, 19)
        Me.PBPort_na_1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort_na_1.TabIndex = 73
        Me.PBPort_na_1.TabStop = False
        '
        'PBPort1_no
        '
        Me.PBPort1_no.Image = CType(resources.GetObject("PBPort1_no.Image"), System.Drawing.Image)
        Me.PBPort1_no.Location = New System.Drawing.Point(16, 16)
        Me.PBPort1_no.Name = "PBPort1_no"
        Me.PBPort1_no.Size = New System.Drawing.Size(20, 19)
        Me.PBPort1_no.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort1_no.TabIndex = 81
        Me.PBPort1_no.TabStop = False
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.LblPort0)
        Me.GroupBox5.Controls.Add(Me.PBPort0)
        Me.GroupBox5.Controls.Add(Me.PBPort0_no)
        Me.GroupBox5.Controls.Add(Me.PBPort_na_0)
        Me.GroupBox5.Controls.Add(Me.tbIOLPort0)
        Me.GroupBox5.Controls.Add(Me.lblModul0)
        Me.GroupBox5.Location = New System.Drawing.Point(2, 9)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(531, 51)
        Me.GroupBox5.TabIndex = 80
        Me.GroupBox5.TabStop = False
        '
        'LblPort0
        '
        Me.LblPort0.AutoSize = True
        Me.LblPort0.Location = New System.Drawing.Point(49, 10)
        Me.LblPort0.Name = "LblPort0"
        Me.LblPort0.Size = New System.Drawing.Size(41, 13)
        Me.LblPort0.TabIndex = 62
        Me.LblPort0.Text = "Port 00"
        '
        'PBPort0
        '
        Me.PBPort0.Image = My.Resources.Resources.IO_LINK
        Me.PBPort0.Location = New System.Drawing.Point(16, 20)
        Me.PBPort0.Name = "PBPort0"
        Me.PBPort0.Size = New System.Drawing.Size(20, 19)
        Me.PBPort0.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort0.TabIndex = 58
        Me.PBPort0.TabStop = False
        '
        'PBPort0_no
        '
        Me.PBPort0_no.Image = CType(resources.GetObject("PBPort0_no.Image"), System.Drawing.Image)
        Me.PBPort0_no.Location = New System.Drawing.Point(17, 20)
        Me.PBPort0_no.Name = "PBPort0_no"
        Me.PBPort0_no.Size = New System.Drawing.Size(20, 19)
        Me.PBPort0_no.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort0_no.TabIndex = 80
        Me.PBPort0_no.TabStop = False
        '
        'PBPort_na_0
        '
        Me.PBPort_na_0.Image = My.Resources.Resources.SIOmode
        Me.PBPort_na_0.Location = New System.Drawing.Point(17, 19)
        Me.PBPort_na_0.Name = "PBPort_na_0"
        Me.PBPort_na_0.Size = New System.Drawing.Size(20, 19)
        Me.PBPort_na_0.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBPort_na_0.TabIndex = 72
        Me.PBPort_na_0.TabStop = False
        '
        'tbIOLPort0
        '
        Me.tbIOLPort0.AcceptsReturn = True
        Me.tbIOLPort0.AllowDrop = True
        Me.tbIOLPort0.BackColor = System.Drawing.SystemColors.Window
        Me.tbIOLPort0.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbIOLPort0.Location = New System.Drawing.Point(52, 29)
        Me.tbIOLPort0.Margin = New System.Windows.Forms.Padding(2)
        Me.tbIOLPort0.Name = "tbIOLPort0"
        Me.tbIOLPort0.Size = New System.Drawing.Size(474, 19)
        Me.tbIOLPort0.TabIndex = 52
        '
        'lblModul0
        '
        Me.lblModul0.AutoSize = True
        Me.lblModul0.Location = New System.Drawing.Point(163, 10)
        Me.lblModul0.Name = "lblModul0"
        Me.lblModul0.Size = New System.Drawing.Size(97, 13)
        Me.lblModul0.TabIndex = 68
        Me.lblModul0.Text = "Modulbezeichnung"
        '
        'CmdCheckConfigSTM
        '
        Me.CmdCheckConfigSTM.Location = New System.Drawing.Point(407, 220)
        Me.CmdCheckConfigSTM.Margin = New System.Windows.Forms.Padding(2)
        Me.CmdCheckConfigSTM.Name = "CmdCheckConfigSTM"
        Me.CmdCheckConfigSTM.Size = New System.Drawing.Size(123, 25)
        Me.CmdCheckConfigSTM.TabIndex = 3
        Me.CmdCheckConfigSTM.Text = "Gerät testen"
        Me.CmdCheckConfigSTM.UseVisualStyleBackColor = True
        '
        'cmd_Actuate
        '
        Me.cmd_Actuate.Location = New System.Drawing.Point(346, 121)
        Me.cmd_Actuate.Margin = New System.Windows.Forms.Padding(2)
        Me.cmd_Actuate.Name = "cmd_Actuate"
        Me.cmd_Actuate.Size = New System.Drawing.Size(115, 20)
        Me.cmd_Actuate.TabIndex = 2
        Me.cmd_Actuate.Text = "Interfaces suchen"
        Me.cmd_Actuate.UseVisualStyleBackColor = True
        '
        'GB_ConnectedDevice
        '
        Me.GB_ConnectedDevice.Controls.Add(Me.cmdDeleteDevice)
        Me.GB_ConnectedDevice.Controls.Add(Me.tb_IOL_DeviceText)
        Me.GB_ConnectedDevice.Controls.Add(Me.lbl_IOL_DeviceText)
        Me.GB_ConnectedDevice.Controls.Add(Me.PBIOLDevice)
        Me.GB_ConnectedDevice.Controls.Add(Me.tb_IOL_VendorID)
        Me.GB_ConnectedDevice.Controls.Add(Me.lbl_IOL_VendorID)
        Me.GB_ConnectedDevice.Controls.Add(Me.lbl_IOL_DeviceID)
        Me.GB_ConnectedDevice.Controls.Add(Me.cmdCheckConfig)
        Me.GB_ConnectedDevice.Controls.Add(Me.tb_IOL_DeviceID)
        Me.GB_ConnectedDevice.Controls.Add(Me.tb_IOL_VendorName)
        Me.GB_ConnectedDevice.Controls.Add(Me.lbl_IOL_VendorName)
        Me.GB_ConnectedDevice.Controls.Add(Me.tb_IOL_DeviceName)
        Me.GB_ConnectedDevice.Controls.Add(Me.lbl_IOL_DeviceName)
        Me.GB_ConnectedDevice.Location = New System.Drawing.Point(2, 159)
        Me.GB_ConnectedDevice.Margin = New System.Windows.Forms.Padding(2)
        Me.GB_ConnectedDevice.Name = "GB_ConnectedDevice"
        Me.GB_ConnectedDevice.Padding = New System.Windows.Forms.Padding(2)
        Me.GB_ConnectedDevice.Size = New System.Drawing.Size(534, 223)
        Me.GB_ConnectedDevice.TabIndex = 39
        Me.GB_ConnectedDevice.TabStop = False
        Me.GB_ConnectedDevice.Text = "Verbundenes Gerät"
        '
        'cmdDeleteDevice
        '
        Me.cmdDeleteDevice.Location = New System.Drawing.Point(399, 185)
        Me.cmdDeleteDevice.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdDeleteDevice.Name = "cmdDeleteDevice"
        Me.cmdDeleteDevice.Size = New System.Drawing.Size(123, 25)
        Me.cmdDeleteDevice.TabIndex = 47
        Me.cmdDeleteDevice.Text = "Gerät entfernen"
        Me.cmdDeleteDevice.UseVisualStyleBackColor = True
        '
        'tb_IOL_DeviceText
        '
        Me.tb_IOL_DeviceText.AllowDrop = True
        Me.tb_IOL_DeviceText.Location = New System.Drawing.Point(93, 72)
        Me.tb_IOL_DeviceText.Margin = New System.Windows.Forms.Padding(2)
        Me.tb_IOL_DeviceText.Multiline = True
        Me.tb_IOL_DeviceText.Name = "tb_IOL_DeviceText"
        Me.tb_IOL_DeviceText.ReadOnly = True
        Me.tb_IOL_DeviceText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tb_IOL_DeviceText.Size = New System.Drawing.Size(296, 51)
        Me.tb_IOL_DeviceText.TabIndex = 46
        Me.tb_IOL_DeviceText.TabStop = False
        '
        'lbl_IOL_DeviceText
        '
        Me.lbl_IOL_DeviceText.AutoSize = True
        Me.lbl_IOL_DeviceText.Location = New System.Drawing.Point(5, 75)
        Me.lbl_IOL_DeviceText.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbl_IOL_DeviceText.Name = "lbl_IOL_DeviceText"
        Me.lbl_IOL_DeviceText.Size = New System.Drawing.Size(72, 13)
        Me.lbl_IOL_DeviceText.TabIndex = 45
        Me.lbl_IOL_DeviceText.Text = "Beschreibung"
        '
        'PBIOLDevice
        '
        Me.PBIOLDevice.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PBIOLDevice.Location = New System.Drawing.Point(399, 48)
        Me.PBIOLDevice.Margin = New System.Windows.Forms.Padding(2)
        Me.PBIOLDevice.Name = "PBIOLDevice"
        Me.PBIOLDevice.Size = New System.Drawing.Size(123, 123)
        Me.PBIOLDevice.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBIOLDevice.TabIndex = 44
        Me.PBIOLDevice.TabStop = False
        '
        'tb_IOL_VendorID
        '
        Me.tb_IOL_VendorID.AllowDrop = True
        Me.tb_IOL_VendorID.Location = New System.Drawing.Point(93, 151)
        Me.tb_IOL_VendorID.Margin = New System.Windows.Forms.Padding(2)
        Me.tb_IOL_VendorID.Name = "tb_IOL_VendorID"
        Me.tb_IOL_VendorID.ReadOnly = True
        Me.tb_IOL_VendorID.Size = New System.Drawing.Size(296, 20)
        Me.tb_IOL_VendorID.TabIndex = 43
        Me.tb_IOL_VendorID.TabStop = False
        '
        'lbl_IOL_VendorID
        '
        Me.lbl_IOL_VendorID.AutoSize = True
        Me.lbl_IOL_VendorID.Location = New System.Drawing.Point(5, 154)
        Me.lbl_IOL_VendorID.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbl_IOL_VendorID.Name = "lbl_IOL_VendorID"
        Me.lbl_IOL_VendorID.Size = New System.Drawing.Size(55, 13)
        Me.lbl_IOL_VendorID.TabIndex = 42
        Me.lbl_IOL_VendorID.Text = "Vendor ID"
        '
        'lbl_IOL_DeviceID
        '
        Me.lbl_IOL_DeviceID.AutoSize = True
        Me.lbl_IOL_DeviceID.Location = New System.Drawing.Point(5, 130)
        Me.lbl_IOL_DeviceID.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbl_IOL_DeviceID.Name = "lbl_IOL_DeviceID"
        Me.lbl_IOL_DeviceID.Size = New System.Drawing.Size(55, 13)
        Me.lbl_IOL_DeviceID.TabIndex = 41
        Me.lbl_IOL_DeviceID.Text = "Device ID"
        '
        'cmdCheckConfig
        '
        Me.cmdCheckConfig.Location = New System.Drawing.Point(266, 185)
        Me.cmdCheckConfig.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdCheckConfig.Name = "cmdCheckConfig"
        Me.cmdCheckConfig.Size = New System.Drawing.Size(123, 25)
        Me.cmdCheckConfig.TabIndex = 3
        Me.cmdCheckConfig.Text = "Gerät testen"
        Me.cmdCheckConfig.UseVisualStyleBackColor = True
        '
        'tb_IOL_DeviceID
        '
        Me.tb_IOL_DeviceID.AllowDrop = True
        Me.tb_IOL_DeviceID.Location = New System.Drawing.Point(93, 127)
        Me.tb_IOL_DeviceID.Margin = New System.Windows.Forms.Padding(2)
        Me.tb_IOL_DeviceID.Name = "tb_IOL_DeviceID"
        Me.tb_IOL_DeviceID.ReadOnly = True
        Me.tb_IOL_DeviceID.Size = New System.Drawing.Size(296, 20)
        Me.tb_IOL_DeviceID.TabIndex = 40
        Me.tb_IOL_DeviceID.TabStop = False
        '
        'tb_IOL_VendorName
        '
        Me.tb_IOL_VendorName.AllowDrop = True
        Me.tb_IOL_VendorName.Location = New System.Drawing.Point(93, 48)
        Me.tb_IOL_VendorName.Margin = New System.Windows.Forms.Padding(2)
        Me.tb_IOL_VendorName.Name = "tb_IOL_VendorName"
        Me.tb_IOL_VendorName.ReadOnly = True
        Me.tb_IOL_VendorName.Size = New System.Drawing.Size(296, 20)
        Me.tb_IOL_VendorName.TabIndex = 39
        Me.tb_IOL_VendorName.TabStop = False
        '
        'lbl_IOL_VendorName
        '
        Me.lbl_IOL_VendorName.AutoSize = True
        Me.lbl_IOL_VendorName.Location = New System.Drawing.Point(5, 51)
        Me.lbl_IOL_VendorName.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbl_IOL_VendorName.Name = "lbl_IOL_VendorName"
        Me.lbl_IOL_VendorName.Size = New System.Drawing.Size(51, 13)
        Me.lbl_IOL_VendorName.TabIndex = 38
        Me.lbl_IOL_VendorName.Text = "Hersteller"
        '
        'tb_IOL_DeviceName
        '
        Me.tb_IOL_DeviceName.AllowDrop = True
        Me.tb_IOL_DeviceName.Location = New System.Drawing.Point(93, 25)
        Me.tb_IOL_DeviceName.Margin = New System.Windows.Forms.Padding(2)
        Me.tb_IOL_DeviceName.Name = "tb_IOL_DeviceName"
        Me.tb_IOL_DeviceName.ReadOnly = True
        Me.tb_IOL_DeviceName.Size = New System.Drawing.Size(429, 20)
        Me.tb_IOL_DeviceName.TabIndex = 37
        Me.tb_IOL_DeviceName.TabStop = False
        '
        'lbl_IOL_DeviceName
        '
        Me.lbl_IOL_DeviceName.AutoSize = True
        Me.lbl_IOL_DeviceName.Location = New System.Drawing.Point(4, 28)
        Me.lbl_IOL_DeviceName.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbl_IOL_DeviceName.Name = "lbl_IOL_DeviceName"
        Me.lbl_IOL_DeviceName.Size = New System.Drawing.Size(35, 13)
        Me.lbl_IOL_DeviceName.TabIndex = 36
        Me.lbl_IOL_DeviceName.Text = "Name"
        '
        'lbl_Version
        '
        Me.lbl_Version.AutoSize = True
        Me.lbl_Version.Location = New System.Drawing.Point(7, 102)
        Me.lbl_Version.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbl_Version.Name = "lbl_Version"
        Me.lbl_Version.Size = New System.Drawing.Size(42, 13)
        Me.lbl_Version.TabIndex = 38
        Me.lbl_Version.Text = "Version"
        '
        'tb_Version
        '
        Me.tb_Version.Location = New System.Drawing.Point(78, 99)
        Me.tb_Version.Margin = New System.Windows.Forms.Padding(2)
        Me.tb_Version.Name = "tb_Version"
        Me.tb_Version.ReadOnly = True
        Me.tb_Version.Size = New System.Drawing.Size(205, 20)
        Me.tb_Version.TabIndex = 37
        Me.tb_Version.TabStop = False
        '
        'cb_COMPort
        '
        Me.cb_COMPort.FormattingEnabled = True
        Me.cb_COMPort.Location = New System.Drawing.Point(78, 122)
        Me.cb_COMPort.Margin = New System.Windows.Forms.Padding(2)
        Me.cb_COMPort.Name = "cb_COMPort"
        Me.cb_COMPort.Size = New System.Drawing.Size(260, 21)
        Me.cb_COMPort.TabIndex = 1
        '
        'lbl_ComPort
        '
        Me.lbl_ComPort.AutoSize = True
        Me.lbl_ComPort.Location = New System.Drawing.Point(7, 124)
        Me.lbl_ComPort.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbl_ComPort.Name = "lbl_ComPort"
        Me.lbl_ComPort.Size = New System.Drawing.Size(49, 13)
        Me.lbl_ComPort.TabIndex = 24
        Me.lbl_ComPort.Text = "Interface"
        '
        'tb_VendorName
        '
        Me.tb_VendorName.Location = New System.Drawing.Point(346, 98)
        Me.tb_VendorName.Margin = New System.Windows.Forms.Padding(2)
        Me.tb_VendorName.Name = "tb_VendorName"
        Me.tb_VendorName.ReadOnly = True
        Me.tb_VendorName.Size = New System.Drawing.Size(190, 20)
        Me.tb_VendorName.TabIndex = 22
        Me.tb_VendorName.TabStop = False
        '
        'lbl_Vendor
        '
        Me.lbl_Vendor.AutoSize = True
        Me.lbl_Vendor.Location = New System.Drawing.Point(287, 102)
        Me.lbl_Vendor.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbl_Vendor.Name = "lbl_Vendor"
        Me.lbl_Vendor.Size = New System.Drawing.Size(51, 13)
        Me.lbl_Vendor.TabIndex = 21
        Me.lbl_Vendor.Text = "Hersteller"
        '
        'PbVendor
        '
        Me.PbVendor.Location = New System.Drawing.Point(392, 11)
        Me.PbVendor.Margin = New System.Windows.Forms.Padding(2)
        Me.PbVendor.Name = "PbVendor"
        Me.PbVendor.Size = New System.Drawing.Size(144, 81)
        Me.PbVendor.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PbVendor.TabIndex = 20
        Me.PbVendor.TabStop = False
        '
        'PbDevice
        '
        Me.PbDevice.Image = My.Resources.Resources.USB_IO_Link_Master
        Me.PbDevice.Location = New System.Drawing.Point(191, 11)
        Me.PbDevice.Margin = New System.Windows.Forms.Padding(2)
        Me.PbDevice.Name = "PbDevice"
        Me.PbDevice.Size = New System.Drawing.Size(92, 57)
        Me.PbDevice.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PbDevice.TabIndex = 19
        Me.PbDevice.TabStop = False
        '
        'tb_DeviceName
        '
        Me.tb_DeviceName.Location = New System.Drawing.Point(78, 76)
        Me.tb_DeviceName.Margin = New System.Windows.Forms.Padding(2)
        Me.tb_DeviceName.Name = "tb_DeviceName"
        Me.tb_DeviceName.ReadOnly = True
        Me.tb_DeviceName.Size = New System.Drawing.Size(205, 20)
        Me.tb_DeviceName.TabIndex = 18
        Me.tb_DeviceName.TabStop = False
        '
        'PbBusType
        '
        Me.PbBusType.Image = My.Resources.Resources.IO_Link_Logo
        Me.PbBusType.Location = New System.Drawing.Point(9, 11)
        Me.PbBusType.Margin = New System.Windows.Forms.Padding(2)
        Me.PbBusType.Name = "PbBusType"
        Me.PbBusType.Size = New System.Drawing.Size(163, 57)
        Me.PbBusType.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PbBusType.TabIndex = 16
        Me.PbBusType.TabStop = False
        '
        'lbl_Device
        '
        Me.lbl_Device.AutoSize = True
        Me.lbl_Device.Location = New System.Drawing.Point(7, 79)
        Me.lbl_Device.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbl_Device.Name = "lbl_Device"
        Me.lbl_Device.Size = New System.Drawing.Size(41, 13)
        Me.lbl_Device.TabIndex = 14
        Me.lbl_Device.Text = "Device"
        '
        'DevTool_Manual
        '
        Me.DevTool_Manual.Controls.Add(Me.GBoxTrace)
        Me.DevTool_Manual.Controls.Add(Me.tbTrace)
        Me.DevTool_Manual.Controls.Add(Me.GBoxProcessData)
        Me.DevTool_Manual.Controls.Add(Me.GBoxParameters)
        Me.DevTool_Manual.Controls.Add(Me.GBoxPortConfig)
        Me.DevTool_Manual.Location = New System.Drawing.Point(4, 22)
        Me.DevTool_Manual.Margin = New System.Windows.Forms.Padding(2)
        Me.DevTool_Manual.Name = "DevTool_Manual"
        Me.DevTool_Manual.Padding = New System.Windows.Forms.Padding(2)
        Me.DevTool_Manual.Size = New System.Drawing.Size(547, 386)
        Me.DevTool_Manual.TabIndex = 1
        Me.DevTool_Manual.Text = "Manueller Test"
        Me.DevTool_Manual.UseVisualStyleBackColor = True
        '
        'GBoxTrace
        '
        Me.GBoxTrace.Controls.Add(Me.RBTraceOn)
        Me.GBoxTrace.Controls.Add(Me.RBTraceOff)
        Me.GBoxTrace.Location = New System.Drawing.Point(334, 7)
        Me.GBoxTrace.Margin = New System.Windows.Forms.Padding(2)
        Me.GBoxTrace.Name = "GBoxTrace"
        Me.GBoxTrace.Padding = New System.Windows.Forms.Padding(2)
        Me.GBoxTrace.Size = New System.Drawing.Size(64, 110)
        Me.GBoxTrace.TabIndex = 20
        Me.GBoxTrace.TabStop = False
        Me.GBoxTrace.Text = "Trace"
        '
        'RBTraceOn
        '
        Me.RBTraceOn.AutoSize = True
        Me.RBTraceOn.Location = New System.Drawing.Point(14, 51)
        Me.RBTraceOn.Margin = New System.Windows.Forms.Padding(2)
        Me.RBTraceOn.Name = "RBTraceOn"
        Me.RBTraceOn.Size = New System.Drawing.Size(37, 17)
        Me.RBTraceOn.TabIndex = 1
        Me.RBTraceOn.Text = "on"
        Me.RBTraceOn.UseVisualStyleBackColor = True
        '
        'RBTraceOff
        '
        Me.RBTraceOff.AutoSize = True
        Me.RBTraceOff.Checked = True
        Me.RBTraceOff.Location = New System.Drawing.Point(14, 76)
        Me.RBTraceOff.Margin = New System.Windows.Forms.Padding(2)
        Me.RBTraceOff.Name = "RBTraceOff"
        Me.RBTraceOff.Size = New System.Drawing.Size(37, 17)
        Me.RBTraceOff.TabIndex = 0
        Me.RBTraceOff.TabStop = True
        Me.RBTraceOff.Text = "off"
        Me.RBTraceOff.UseVisualStyleBackColor = True
        '
        'tbTrace
        '
        Me.tbTrace.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tbTrace.Location = New System.Drawing.Point(406, 14)
        Me.tbTrace.Margin = New System.Windows.Forms.Padding(2)
        Me.tbTrace.Multiline = True
        Me.tbTrace.Name = "tbTrace"
        Me.tbTrace.ReadOnly = True
        Me.tbTrace.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbTrace.Size = New System.Drawing.Size(137, 345)
        Me.tbTrace.TabIndex = 19
        '
        'GBoxProcessData
        '
        Me.GBoxProcessData.Controls.Add(Me.cmdPDWrite)
        Me.GBoxProcessData.Controls.Add(Me.tbOutputsW)
        Me.GBoxProcessData.Controls.Add(Me.lblPDHexDec)
        Me.GBoxProcessData.Controls.Add(Me.RBPDChr)
        Me.GBoxProcessData.Controls.Add(Me.RBPDDec)
        Me.GBoxProcessData.Controls.Add(Me.RBPDHex)
        Me.GBoxProcessData.Controls.Add(Me.cmdPDRead)
        Me.GBoxProcessData.Controls.Add(Me.tbOutputsR)
        Me.GBoxProcessData.Controls.Add(Me.tbInputs)
        Me.GBoxProcessData.Controls.Add(Me.lblOutputs)
        Me.GBoxProcessData.Controls.Add(Me.lblInputs)
        Me.GBoxProcessData.Location = New System.Drawing.Point(4, 123)
        Me.GBoxProcessData.Margin = New System.Windows.Forms.Padding(2)
        Me.GBoxProcessData.Name = "GBoxProcessData"
        Me.GBoxProcessData.Padding = New System.Windows.Forms.Padding(2)
        Me.GBoxProcessData.Size = New System.Drawing.Size(394, 102)
        Me.GBoxProcessData.TabIndex = 17
        Me.GBoxProcessData.TabStop = False
        Me.GBoxProcessData.Text = "Process data"
        '
        'cmdPDWrite
        '
        Me.cmdPDWrite.Location = New System.Drawing.Point(330, 73)
        Me.cmdPDWrite.Name = "cmdPDWrite"
        Me.cmdPDWrite.Size = New System.Drawing.Size(60, 21)
        Me.cmdPDWrite.TabIndex = 23
        Me.cmdPDWrite.Text = "Write"
        Me.cmdPDWrite.UseVisualStyleBackColor = True
        '
        'tbOutputsW
        '
        Me.tbOutputsW.Location = New System.Drawing.Point(100, 75)
        Me.tbOutputsW.Name = "tbOutputsW"
        Me.tbOutputsW.Size = New System.Drawing.Size(224, 20)
        Me.tbOutputsW.TabIndex = 22
        Me.tbOutputsW.Text = "00 01 02 03 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F"
        '
        'lblPDHexDec
        '
        Me.lblPDHexDec.AutoSize = True
        Me.lblPDHexDec.Location = New System.Drawing.Point(100, 9)
        Me.lblPDHexDec.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPDHexDec.Name = "lblPDHexDec"
        Me.lblPDHexDec.Size = New System.Drawing.Size(30, 13)
        Me.lblPDHexDec.TabIndex = 21
        Me.lblPDHexDec.Text = "Data"
        '
        'RBPDChr
        '
        Me.RBPDChr.AutoSize = True
        Me.RBPDChr.Location = New System.Drawing.Point(285, 9)
        Me.RBPDChr.Margin = New System.Windows.Forms.Padding(2)
        Me.RBPDChr.Name = "RBPDChr"
        Me.RBPDChr.Size = New System.Drawing.Size(46, 17)
        Me.RBPDChr.TabIndex = 20
        Me.RBPDChr.Text = "char"
        Me.RBPDChr.UseVisualStyleBackColor = True
        '
        'RBPDDec
        '
        Me.RBPDDec.AutoSize = True
        Me.RBPDDec.Location = New System.Drawing.Point(242, 7)
        Me.RBPDDec.Margin = New System.Windows.Forms.Padding(2)
        Me.RBPDDec.Name = "RBPDDec"
        Me.RBPDDec.Size = New System.Drawing.Size(43, 17)
        Me.RBPDDec.TabIndex = 19
        Me.RBPDDec.Text = "dec"
        Me.RBPDDec.UseVisualStyleBackColor = True
        '
        'RBPDHex
        '
        Me.RBPDHex.AutoSize = True
        Me.RBPDHex.Checked = True
        Me.RBPDHex.Location = New System.Drawing.Point(199, 7)
        Me.RBPDHex.Margin = New System.Windows.Forms.Padding(2)
        Me.RBPDHex.Name = "RBPDHex"
        Me.RBPDHex.Size = New System.Drawing.Size(42, 17)
        Me.RBPDHex.TabIndex = 18
        Me.RBPDHex.TabStop = True
        Me.RBPDHex.Text = "hex"
        Me.RBPDHex.UseVisualStyleBackColor = True
        '
        'cmdPDRead
        '
        Me.cmdPDRead.Location = New System.Drawing.Point(330, 49)
        Me.cmdPDRead.Name = "cmdPDRead"
        Me.cmdPDRead.Size = New System.Drawing.Size(60, 21)
        Me.cmdPDRead.TabIndex = 8
        Me.cmdPDRead.Text = "Read"
        Me.cmdPDRead.UseVisualStyleBackColor = True
        '
        'tbOutputsR
        '
        Me.tbOutputsR.Location = New System.Drawing.Point(100, 50)
        Me.tbOutputsR.Name = "tbOutputsR"
        Me.tbOutputsR.ReadOnly = True
        Me.tbOutputsR.Size = New System.Drawing.Size(224, 20)
        Me.tbOutputsR.TabIndex = 7
        Me.tbOutputsR.Text = "00 01 02 03 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F"
        '
        'tbInputs
        '
        Me.tbInputs.Location = New System.Drawing.Point(100, 28)
        Me.tbInputs.Name = "tbInputs"
        Me.tbInputs.ReadOnly = True
        Me.tbInputs.Size = New System.Drawing.Size(224, 20)
        Me.tbInputs.TabIndex = 6
        Me.tbInputs.Text = "00 01 02 03 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F"
        '
        'lblOutputs
        '
        Me.lblOutputs.AutoSize = True
        Me.lblOutputs.Location = New System.Drawing.Point(8, 53)
        Me.lblOutputs.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblOutputs.Name = "lblOutputs"
        Me.lblOutputs.Size = New System.Drawing.Size(44, 13)
        Me.lblOutputs.TabIndex = 1
        Me.lblOutputs.Text = "Outputs"
        '
        'lblInputs
        '
        Me.lblInputs.AutoSize = True
        Me.lblInputs.Location = New System.Drawing.Point(8, 31)
        Me.lblInputs.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblInputs.Name = "lblInputs"
        Me.lblInputs.Size = New System.Drawing.Size(36, 13)
        Me.lblInputs.TabIndex = 0
        Me.lblInputs.Text = "Inputs"
        '
        'GBoxParameters
        '
        Me.GBoxParameters.Controls.Add(Me.RBchr)
        Me.GBoxParameters.Controls.Add(Me.RBdec)
        Me.GBoxParameters.Controls.Add(Me.RBhex)
        Me.GBoxParameters.Controls.Add(Me.cmdWrite)
        Me.GBoxParameters.Controls.Add(Me.tbDataW)
        Me.GBoxParameters.Controls.Add(Me.lblDataW)
        Me.GBoxParameters.Controls.Add(Me.tbSubIndexW)
        Me.GBoxParameters.Controls.Add(Me.tbIndexW)
        Me.GBoxParameters.Controls.Add(Me.lblSubIndexW)
        Me.GBoxParameters.Controls.Add(Me.lblIndexW)
        Me.GBoxParameters.Controls.Add(Me.cmdRead)
        Me.GBoxParameters.Controls.Add(Me.tbDataR)
        Me.GBoxParameters.Controls.Add(Me.lblDataR)
        Me.GBoxParameters.Controls.Add(Me.tbSubIndexR)
        Me.GBoxParameters.Controls.Add(Me.tbIndexR)
        Me.GBoxParameters.Controls.Add(Me.lblSubIndexR)
        Me.GBoxParameters.Controls.Add(Me.lblIndexR)
        Me.GBoxParameters.Location = New System.Drawing.Point(4, 230)
        Me.GBoxParameters.Name = "GBoxParameters"
        Me.GBoxParameters.Size = New System.Drawing.Size(394, 104)
        Me.GBoxParameters.TabIndex = 16
        Me.GBoxParameters.TabStop = False
        Me.GBoxParameters.Text = "Variables"
        '
        'RBchr
        '
        Me.RBchr.AutoSize = True
        Me.RBchr.Location = New System.Drawing.Point(285, 15)
        Me.RBchr.Margin = New System.Windows.Forms.Padding(2)
        Me.RBchr.Name = "RBchr"
        Me.RBchr.Size = New System.Drawing.Size(46, 17)
        Me.RBchr.TabIndex = 16
        Me.RBchr.Text = "char"
        Me.RBchr.UseVisualStyleBackColor = True
        '
        'RBdec
        '
        Me.RBdec.AutoSize = True
        Me.RBdec.Location = New System.Drawing.Point(242, 15)
        Me.RBdec.Margin = New System.Windows.Forms.Padding(2)
        Me.RBdec.Name = "RBdec"
        Me.RBdec.Size = New System.Drawing.Size(43, 17)
        Me.RBdec.TabIndex = 15
        Me.RBdec.Text = "dec"
        Me.RBdec.UseVisualStyleBackColor = True
        '
        'RBhex
        '
        Me.RBhex.AutoSize = True
        Me.RBhex.Checked = True
        Me.RBhex.Location = New System.Drawing.Point(199, 15)
        Me.RBhex.Margin = New System.Windows.Forms.Padding(2)
        Me.RBhex.Name = "RBhex"
        Me.RBhex.Size = New System.Drawing.Size(42, 17)
        Me.RBhex.TabIndex = 14
        Me.RBhex.TabStop = True
        Me.RBhex.Text = "hex"
        Me.RBhex.UseVisualStyleBackColor = True
        '
        'cmdWrite
        '
        Me.cmdWrite.Location = New System.Drawing.Point(330, 79)
        Me.cmdWrite.Name = "cmdWrite"
        Me.cmdWrite.Size = New System.Drawing.Size(60, 20)
        Me.cmdWrite.TabIndex = 13
        Me.cmdWrite.Text = "Write"
        Me.cmdWrite.UseVisualStyleBackColor = True
        '
        'tbDataW
        '
        Me.tbDataW.Location = New System.Drawing.Point(100, 80)
        Me.tbDataW.Name = "tbDataW"
        Me.tbDataW.Size = New System.Drawing.Size(224, 20)
        Me.tbDataW.TabIndex = 12
        Me.tbDataW.Text = "00 01 02 03 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F"
        '
        'lblDataW
        '
        Me.lblDataW.AutoSize = True
        Me.lblDataW.Location = New System.Drawing.Point(98, 62)
        Me.lblDataW.Name = "lblDataW"
        Me.lblDataW.Size = New System.Drawing.Size(30, 13)
        Me.lblDataW.TabIndex = 11
        Me.lblDataW.Text = "Data"
        '
        'tbSubIndexW
        '
        Me.tbSubIndexW.Location = New System.Drawing.Point(52, 79)
        Me.tbSubIndexW.Name = "tbSubIndexW"
        Me.tbSubIndexW.Size = New System.Drawing.Size(42, 20)
        Me.tbSubIndexW.TabIndex = 10
        '
        'tbIndexW
        '
        Me.tbIndexW.Location = New System.Drawing.Point(6, 79)
        Me.tbIndexW.Name = "tbIndexW"
        Me.tbIndexW.Size = New System.Drawing.Size(42, 20)
        Me.tbIndexW.TabIndex = 9
        '
        'lblSubIndexW
        '
        Me.lblSubIndexW.AutoSize = True
        Me.lblSubIndexW.Location = New System.Drawing.Point(50, 62)
        Me.lblSubIndexW.Name = "lblSubIndexW"
        Me.lblSubIndexW.Size = New System.Drawing.Size(52, 13)
        Me.lblSubIndexW.TabIndex = 8
        Me.lblSubIndexW.Text = "SubIndex"
        '
        'lblIndexW
        '
        Me.lblIndexW.AutoSize = True
        Me.lblIndexW.Location = New System.Drawing.Point(6, 62)
        Me.lblIndexW.Name = "lblIndexW"
        Me.lblIndexW.Size = New System.Drawing.Size(33, 13)
        Me.lblIndexW.TabIndex = 7
        Me.lblIndexW.Text = "Index"
        '
        'cmdRead
        '
        Me.cmdRead.Location = New System.Drawing.Point(330, 34)
        Me.cmdRead.Name = "cmdRead"
        Me.cmdRead.Size = New System.Drawing.Size(60, 20)
        Me.cmdRead.TabIndex = 6
        Me.cmdRead.Text = "Read"
        Me.cmdRead.UseVisualStyleBackColor = True
        '
        'tbDataR
        '
        Me.tbDataR.Location = New System.Drawing.Point(100, 34)
        Me.tbDataR.Name = "tbDataR"
        Me.tbDataR.ReadOnly = True
        Me.tbDataR.Size = New System.Drawing.Size(224, 20)
        Me.tbDataR.TabIndex = 5
        Me.tbDataR.Text = "00 01 02 03 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F"
        '
        'lblDataR
        '
        Me.lblDataR.AutoSize = True
        Me.lblDataR.Location = New System.Drawing.Point(98, 17)
        Me.lblDataR.Name = "lblDataR"
        Me.lblDataR.Size = New System.Drawing.Size(30, 13)
        Me.lblDataR.TabIndex = 4
        Me.lblDataR.Text = "Data"
        '
        'tbSubIndexR
        '
        Me.tbSubIndexR.Location = New System.Drawing.Point(52, 34)
        Me.tbSubIndexR.Name = "tbSubIndexR"
        Me.tbSubIndexR.Size = New System.Drawing.Size(42, 20)
        Me.tbSubIndexR.TabIndex = 3
        '
        'tbIndexR
        '
        Me.tbIndexR.Location = New System.Drawing.Point(6, 34)
        Me.tbIndexR.Name = "tbIndexR"
        Me.tbIndexR.Size = New System.Drawing.Size(42, 20)
        Me.tbIndexR.TabIndex = 2
        '
        'lblSubIndexR
        '
        Me.lblSubIndexR.AutoSize = True
        Me.lblSubIndexR.Location = New System.Drawing.Point(50, 17)
        Me.lblSubIndexR.Name = "lblSubIndexR"
        Me.lblSubIndexR.Size = New System.Drawing.Size(52, 13)
        Me.lblSubIndexR.TabIndex = 1
        Me.lblSubIndexR.Text = "SubIndex"
        '
        'lblIndexR
        '
        Me.lblIndexR.AutoSize = True
        Me.lblIndexR.Location = New System.Drawing.Point(6, 17)
        Me.lblIndexR.Name = "lblIndexR"
        Me.lblIndexR.Size = New System.Drawing.Size(33, 13)
        Me.lblIndexR.TabIndex = 0
        Me.lblIndexR.Text = "Index"
        '
        'GBoxPortConfig
        '
        Me.GBoxPortConfig.Controls.Add(Me.tbMs)
        Me.GBoxPortConfig.Controls.Add(Me.tbCycleTime)
        Me.GBoxPortConfig.Controls.Add(Me.lblCycleTime)
        Me.GBoxPortConfig.Controls.Add(Me.cbOutputsValid)
        Me.GBoxPortConfig.Controls.Add(Me.cmdFallBack)
        Me.GBoxPortConfig.Controls.Add(Me.cmdSIOinput)
        Me.GBoxPortConfig.Controls.Add(Me.cmdConnect)
        Me.GBoxPortConfig.Controls.Add(Me.cmdReset)
        Me.GBoxPortConfig.Location = New System.Drawing.Point(4, 7)
        Me.GBoxPortConfig.Margin = New System.Windows.Forms.Padding(2)
        Me.GBoxPortConfig.Name = "GBoxPortConfig"
        Me.GBoxPortConfig.Padding = New System.Windows.Forms.Padding(2)
        Me.GBoxPortConfig.Size = New System.Drawing.Size(323, 110)
        Me.GBoxPortConfig.TabIndex = 15
        Me.GBoxPortConfig.TabStop = False
        Me.GBoxPortConfig.Text = "Port Configuration"
        '
        'tbMs
        '
        Me.tbMs.AutoSize = True
        Me.tbMs.Enabled = False
        Me.tbMs.Location = New System.Drawing.Point(256, 78)
        Me.tbMs.Name = "tbMs"
        Me.tbMs.Size = New System.Drawing.Size(20, 13)
        Me.tbMs.TabIndex = 17
        Me.tbMs.Text = "ms"
        '
        'tbCycleTime
        '
        Me.tbCycleTime.Location = New System.Drawing.Point(199, 76)
        Me.tbCycleTime.Margin = New System.Windows.Forms.Padding(2)
        Me.tbCycleTime.Name = "tbCycleTime"
        Me.tbCycleTime.Size = New System.Drawing.Size(53, 20)
        Me.tbCycleTime.TabIndex = 15
        '
        'lblCycleTime
        '
        Me.lblCycleTime.AutoSize = True
        Me.lblCycleTime.Location = New System.Drawing.Point(196, 59)
        Me.lblCycleTime.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblCycleTime.Name = "lblCycleTime"
        Me.lblCycleTime.Size = New System.Drawing.Size(55, 13)
        Me.lblCycleTime.TabIndex = 16
        Me.lblCycleTime.Text = "Cycle time"
        '
        'cbOutputsValid
        '
        Me.cbOutputsValid.AutoSize = True
        Me.cbOutputsValid.Enabled = False
        Me.cbOutputsValid.Location = New System.Drawing.Point(100, 51)
        Me.cbOutputsValid.Margin = New System.Windows.Forms.Padding(2)
        Me.cbOutputsValid.Name = "cbOutputsValid"
        Me.cbOutputsValid.Size = New System.Drawing.Size(89, 17)
        Me.cbOutputsValid.TabIndex = 20
        Me.cbOutputsValid.Text = "Outputs Valid"
        Me.cbOutputsValid.UseVisualStyleBackColor = True
        '
        'cmdFallBack
        '
        Me.cmdFallBack.Location = New System.Drawing.Point(100, 74)
        Me.cmdFallBack.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdFallBack.Name = "cmdFallBack"
        Me.cmdFallBack.Size = New System.Drawing.Size(76, 22)
        Me.cmdFallBack.TabIndex = 19
        Me.cmdFallBack.Text = "Fall back"
        Me.cmdFallBack.UseVisualStyleBackColor = True
        '
        'cmdSIOinput
        '
        Me.cmdSIOinput.Location = New System.Drawing.Point(199, 22)
        Me.cmdSIOinput.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdSIOinput.Name = "cmdSIOinput"
        Me.cmdSIOinput.Size = New System.Drawing.Size(73, 20)
        Me.cmdSIOinput.TabIndex = 11
        Me.cmdSIOinput.Text = "SIO Input"
        Me.cmdSIOinput.UseVisualStyleBackColor = True
        '
        'cmdConnect
        '
        Me.cmdConnect.BackColor = System.Drawing.Color.Transparent
        Me.cmdConnect.Location = New System.Drawing.Point(100, 20)
        Me.cmdConnect.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdConnect.Name = "cmdConnect"
        Me.cmdConnect.Size = New System.Drawing.Size(76, 22)
        Me.cmdConnect.TabIndex = 10
        Me.cmdConnect.Text = "IO-Link"
        Me.cmdConnect.UseVisualStyleBackColor = False
        '
        'cmdReset
        '
        Me.cmdReset.BackColor = System.Drawing.Color.Transparent
        Me.cmdReset.Location = New System.Drawing.Point(6, 19)
        Me.cmdReset.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdReset.Name = "cmdReset"
        Me.cmdReset.Size = New System.Drawing.Size(76, 24)
        Me.cmdReset.TabIndex = 9
        Me.cmdReset.Text = "Reset"
        Me.cmdReset.UseVisualStyleBackColor = False
        '
        'DevTool_Mandatory
        '
        Me.DevTool_Mandatory.Location = New System.Drawing.Point(4, 22)
        Me.DevTool_Mandatory.Margin = New System.Windows.Forms.Padding(2)
        Me.DevTool_Mandatory.Name = "DevTool_Mandatory"
        Me.DevTool_Mandatory.Size = New System.Drawing.Size(547, 386)
        Me.DevTool_Mandatory.TabIndex = 2
        Me.DevTool_Mandatory.Text = "IO-Link Parameter"
        Me.DevTool_Mandatory.UseVisualStyleBackColor = True
        '
        'DevTool_DeviceParameter
        '
        Me.DevTool_DeviceParameter.Location = New System.Drawing.Point(4, 22)
        Me.DevTool_DeviceParameter.Margin = New System.Windows.Forms.Padding(2)
        Me.DevTool_DeviceParameter.Name = "DevTool_DeviceParameter"
        Me.DevTool_DeviceParameter.Size = New System.Drawing.Size(547, 386)
        Me.DevTool_DeviceParameter.TabIndex = 3
        Me.DevTool_DeviceParameter.Text = "Geräte Parameter"
        Me.DevTool_DeviceParameter.UseVisualStyleBackColor = True
        '
        'DevTool_ProcessData
        '
        Me.DevTool_ProcessData.Location = New System.Drawing.Point(4, 22)
        Me.DevTool_ProcessData.Margin = New System.Windows.Forms.Padding(2)
        Me.DevTool_ProcessData.Name = "DevTool_ProcessData"
        Me.DevTool_ProcessData.Size = New System.Drawing.Size(547, 386)
        Me.DevTool_ProcessData.TabIndex = 4
        Me.DevTool_ProcessData.Text = "Prozessdaten"
        Me.DevTool_ProcessData.UseVisualStyleBackColor = True
        '
        'cmd_Close
        '
        Me.cmd_Close.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_Close.Location = New System.Drawing.Point(536, 2)
        Me.cmd_Close.Margin = New System.Windows.Forms.Padding(2)
        Me.cmd_Close.Name = "cmd_Close"
        Me.cmd_Close.Size = New System.Drawing.Size(18, 20)
        Me.cmd_Close.TabIndex = 1
        Me.cmd_Close.Text = "X"
        Me.cmd_Close.UseVisualStyleBackColor = True
        Me.cmd_Close.Visible = False
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 10000
        Me.ToolTip.InitialDelay = 250
        Me.ToolTip.ReshowDelay = 100
        '
        'ucDT_USBIOL
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmd_Close)
        Me.Controls.Add(Me.TabControl1)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "ucDT_USBIOL"
        Me.Size = New System.Drawing.Size(560, 417)
        Me.TabControl1.ResumeLayout(False)
        Me.Common.ResumeLayout(False)
        Me.Common.PerformLayout()
        Me.GBSTM32.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.PBPort2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PBPort_na_2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PBPort2_no, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        CType(Me.PBPort3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PBPort_na_3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PBPort3_no, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.PBPort1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PBPort_na_1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PBPort1_no, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        CType(Me.PBPort0, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PBPort0_no, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PBPort_na_0, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GB_ConnectedDevice.ResumeLayout(False)
        Me.GB_ConnectedDevice.PerformLayout()
        CType(Me.PBIOLDevice, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PbVendor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PbDevice, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PbBusType, System.ComponentModel.ISupportInitialize).EndInit()
        Me.DevTool_Manual.ResumeLayout(False)
        Me.DevTool_Manual.PerformLayout()
        Me.GBoxTrace.ResumeLayout(False)
        Me.GBoxTrace.PerformLayout()
        Me.GBoxProcessData.ResumeLayout(False)
        Me.GBoxProcessData.PerformLayout()
        Me.GBoxParameters.ResumeLayout(False)
        Me.GBoxParameters.PerformLayout()
        Me.GBoxPortConfig.ResumeLayout(False)
        Me.GBoxPortConfig.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
