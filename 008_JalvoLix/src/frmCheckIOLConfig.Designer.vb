<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCheckIOLConfig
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.DGV_Config = New System.Windows.Forms.DataGridView
        Me.Port = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Config = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.online = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdAbbruch = New System.Windows.Forms.Button
        CType(Me.DGV_Config, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DGV_Config
        '
        Me.DGV_Config.AllowUserToAddRows = False
        Me.DGV_Config.AllowUserToDeleteRows = False
        Me.DGV_Config.AllowUserToResizeColumns = False
        Me.DGV_Config.AllowUserToResizeRows = False
        Me.DGV_Config.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DGV_Config.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DGV_Config.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Config.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Port, Me.Config, Me.online})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DGV_Config.DefaultCellStyle = DataGridViewCellStyle2
        Me.DGV_Config.Location = New System.Drawing.Point(0, 1)
        Me.DGV_Config.Name = "DGV_Config"
        Me.DGV_Config.ReadOnly = True
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DGV_Config.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.DGV_Config.RowHeadersVisible = False
        Me.DGV_Config.RowTemplate.Height = 24
        Me.DGV_Config.Size = New System.Drawing.Size(653, 124)
        Me.DGV_Config.TabIndex = 0
        '
        'Port
        '
        Me.Port.HeaderText = "Port"
        Me.Port.MinimumWidth = 50
        Me.Port.Name = "Port"
        Me.Port.ReadOnly = True
        Me.Port.Width = 50
        '
        'Config
        '
        Me.Config.HeaderText = "Projektierung"
        Me.Config.MinimumWidth = 260
        Me.Config.Name = "Config"
        Me.Config.ReadOnly = True
        Me.Config.Width = 260
        '
        'online
        '
        Me.online.HeaderText = "Online"
        Me.online.MinimumWidth = 260
        Me.online.Name = "online"
        Me.online.ReadOnly = True
        Me.online.Width = 260
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.Location = New System.Drawing.Point(168, 131)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(405, 25)
        Me.cmdOk.TabIndex = 1
        Me.cmdOk.Text = "Gerätetyp(en) in Projektierung übernehmen"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdAbbruch
        '
        Me.cmdAbbruch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAbbruch.Location = New System.Drawing.Point(51, 131)
        Me.cmdAbbruch.Name = "cmdAbbruch"
        Me.cmdAbbruch.Size = New System.Drawing.Size(111, 25)
        Me.cmdAbbruch.TabIndex = 2
        Me.cmdAbbruch.Text = "Abbrechen"
        Me.cmdAbbruch.UseVisualStyleBackColor = True
        '
        'frmCheckIOLConfig
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(654, 160)
        Me.Controls.Add(Me.cmdAbbruch)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.DGV_Config)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCheckIOLConfig"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Konfiguration vergleichen"
        Me.TopMost = True
        CType(Me.DGV_Config, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DGV_Config As System.Windows.Forms.DataGridView
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdAbbruch As System.Windows.Forms.Button
    Friend WithEvents Port As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Config As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents online As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
