<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDevice
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDevice))
        Me.TS = New System.Windows.Forms.ToolStrip
        Me.TSComm = New System.Windows.Forms.ToolStripButton
        Me.TSSep1 = New System.Windows.Forms.ToolStripSeparator
        Me.TSDownload = New System.Windows.Forms.ToolStripButton
        Me.TSUpload = New System.Windows.Forms.ToolStripButton
        Me.TSCheck = New System.Windows.Forms.ToolStripButton
        Me.TSDynamic = New System.Windows.Forms.ToolStripButton
        Me.TSSep3 = New System.Windows.Forms.ToolStripSeparator
        Me.TSWriteMode = New System.Windows.Forms.ToolStripComboBox
        Me.TSWrite = New System.Windows.Forms.ToolStripButton
        Me.TSSep4 = New System.Windows.Forms.ToolStripSeparator
        Me.TSProgressBar = New System.Windows.Forms.ToolStripProgressBar
        Me.TimerDynamic = New System.Windows.Forms.Timer(Me.components)
        Me.UcDevice1 = New IOLDT_GUI.ucDevice
        Me.TS.SuspendLayout()
        Me.SuspendLayout()
        '
        'TS
        '
        Me.TS.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSComm, Me.TSSep1, Me.TSDownload, Me.TSUpload, Me.TSCheck, Me.TSDynamic, Me.TSSep3, Me.TSWriteMode, Me.TSWrite, Me.TSSep4, Me.TSProgressBar})
        Me.TS.Location = New System.Drawing.Point(0, 0)
        Me.TS.Name = "TS"
        Me.TS.Size = New System.Drawing.Size(944, 25)
        Me.TS.TabIndex = 1
        Me.TS.Text = "ToolStrip1"
        '
        'TSComm
        '
        Me.TSComm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSComm.Image = My.Resources.Device_Comm
        Me.TSComm.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSComm.Name = "TSComm"
        Me.TSComm.Size = New System.Drawing.Size(23, 22)
        Me.TSComm.Text = "Communication state"
        '
        'TSSep1
        '
        Me.TSSep1.Name = "TSSep1"
        Me.TSSep1.Size = New System.Drawing.Size(6, 25)
        '
        'TSDownload
        '
        Me.TSDownload.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSDownload.Image = My.Resources.Download
        Me.TSDownload.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSDownload.Name = "TSDownload"
        Me.TSDownload.Size = New System.Drawing.Size(23, 22)
        Me.TSDownload.Text = "Download to device"
        '
        'TSUpload
        '
        Me.TSUpload.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSUpload.Image = My.Resources.Upload
        Me.TSUpload.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSUpload.Name = "TSUpload"
        Me.TSUpload.Size = New System.Drawing.Size(23, 22)
        Me.TSUpload.Text = "Upload from device"
        '
        'TSCheck
        '
        Me.TSCheck.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSCheck.Image = My.Resources.CheckParameter
        Me.TSCheck.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSCheck.Name = "TSCheck"
        Me.TSCheck.Size = New System.Drawing.Size(23, 22)
        Me.TSCheck.Text = "Compare parametrization of engineering and device"
        Me.TSCheck.Visible = False
        '
        'TSDynamic
        '
        Me.TSDynamic.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSDynamic.Image = My.Resources.ReadDynamic
        Me.TSDynamic.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSDynamic.Name = "TSDynamic"
        Me.TSDynamic.Size = New System.Drawing.Size(23, 22)
        Me.TSDynamic.Text = "activate dynamic refresh of variables"
        '
        'TSSep3
        '
        Me.TSSep3.Name = "TSSep3"
        Me.TSSep3.Size = New System.Drawing.Size(6, 25)
        '
        'TSWriteMode
        '
        Me.TSWriteMode.AutoCompleteCustomSource.AddRange(New String() {"direct write mode", "block write mode"})
        Me.TSWriteMode.AutoSize = False
        Me.TSWriteMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TSWriteMode.Items.AddRange(New Object() {"block write mode", "direct write mode"})
        Me.TSWriteMode.Name = "TSWriteMode"
        Me.TSWriteMode.Size = New System.Drawing.Size(160, 23)
        Me.TSWriteMode.ToolTipText = "selects the write to device mode"
        '
        'TSWrite
        '
        Me.TSWrite.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSWrite.Image = My.Resources.WriteBlock
        Me.TSWrite.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSWrite.Name = "TSWrite"
        Me.TSWrite.Size = New System.Drawing.Size(23, 22)
        Me.TSWrite.Text = "write all changed values to device"
        Me.TSWrite.ToolTipText = "write all changed values to device"
        '
        'TSSep4
        '
        Me.TSSep4.Name = "TSSep4"
        Me.TSSep4.Size = New System.Drawing.Size(6, 25)
        '
        'TSProgressBar
        '
        Me.TSProgressBar.BackColor = System.Drawing.SystemColors.Control
        Me.TSProgressBar.Name = "TSProgressBar"
        Me.TSProgressBar.Size = New System.Drawing.Size(80, 22)
        Me.TSProgressBar.ToolTipText = "Progress Bar"
        '
        'TimerDynamic
        '
        Me.TimerDynamic.Interval = 5000
        '
        'UcDevice1
        '
        Me.UcDevice1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcDevice1.Location = New System.Drawing.Point(0, 25)
        Me.UcDevice1.Name = "UcDevice1"
        Me.UcDevice1.Size = New System.Drawing.Size(944, 616)
        Me.UcDevice1.TabIndex = 0
        '
        'frmDevice
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(944, 641)
        Me.Controls.Add(Me.UcDevice1)
        Me.Controls.Add(Me.TS)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(960, 680)
        Me.Name = "frmDevice"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Title"
        Me.TS.ResumeLayout(False)
        Me.TS.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents UcDevice1 As IOLDT_GUI.ucDevice
    Friend WithEvents TS As System.Windows.Forms.ToolStrip
    Friend WithEvents TSComm As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSUpload As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSDownload As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSCheck As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSDynamic As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSSep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSSep3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSWriteMode As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents TSWrite As System.Windows.Forms.ToolStripButton
    Friend WithEvents TimerDynamic As System.Windows.Forms.Timer
    Friend WithEvents TSSep4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSProgressBar As System.Windows.Forms.ToolStripProgressBar
End Class
