<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.MS = New System.Windows.Forms.MenuStrip
        Me.MS_File = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_File_New = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_File_Open = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_File_Save = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_File_SaveAs = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_File_Reset = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_File_Sep1 = New System.Windows.Forms.ToolStripSeparator
        Me.MS_File_OpenLast1 = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_File_OpenLast2 = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_File_OpenLast3 = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_File_Sep2 = New System.Windows.Forms.ToolStripSeparator
        Me.MS_File_Exit = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Options = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Options_Language = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Options_EN = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Options_DE = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Options_Sep1 = New System.Windows.Forms.ToolStripSeparator
        Me.MS_Options_LoginState = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Options_UserMan = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Options_Sep3 = New System.Windows.Forms.ToolStripSeparator
        Me.MS_Options_Log = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Options_UpdateRegistryTCI = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Options_Sep2 = New System.Windows.Forms.ToolStripSeparator
        Me.MS_Options_ImportIODD = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Options_ImportIOLM = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Help = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Content = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Help_Sep1 = New System.Windows.Forms.ToolStripSeparator
        Me.MS_FWUpdate = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_FWUpdate1 = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_FWUpdate2 = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_FWUpdate3 = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_SWUpdate = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_Help_Sep2 = New System.Windows.Forms.ToolStripSeparator
        Me.MS_About = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_TB_Space = New System.Windows.Forms.ToolStripTextBox
        Me.MS_CB_UserRole = New System.Windows.Forms.ToolStripComboBox
        Me.TC = New System.Windows.Forms.TabControl
        Me.CMSTC = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CMSTC_Close = New System.Windows.Forms.ToolStripMenuItem
        Me.CMSTC_CloseAllWO = New System.Windows.Forms.ToolStripMenuItem
        Me.CMSTC_CloseAll = New System.Windows.Forms.ToolStripMenuItem
        Me.SC = New System.Windows.Forms.SplitContainer
        Me.UcTopology1 = New IOLDT_GUI.ucTopology
        Me.UcCatalog1 = New IOLDT_GUI.ucCatalog
        Me.TimerCloseCmd = New System.Windows.Forms.Timer(Me.components)
        Me.MS_View = New System.Windows.Forms.ToolStripMenuItem
        Me.MS_View_Collapse_T_C = New System.Windows.Forms.ToolStripMenuItem
        Me.MS.SuspendLayout()
        Me.CMSTC.SuspendLayout()
        Me.SC.Panel1.SuspendLayout()
        Me.SC.Panel2.SuspendLayout()
        Me.SC.SuspendLayout()
        Me.SuspendLayout()
        '
        'MS
        '
        Me.MS.BackColor = System.Drawing.SystemColors.Control
        Me.MS.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MS_File, Me.MS_Options, Me.MS_View, Me.MS_Help, Me.MS_TB_Space, Me.MS_CB_UserRole})
        Me.MS.Location = New System.Drawing.Point(0, 0)
        Me.MS.Name = "MS"
        Me.MS.Padding = New System.Windows.Forms.Padding(8, 2, 0, 2)
        Me.MS.Size = New System.Drawing.Size(1356, 27)
        Me.MS.TabIndex = 1
        Me.MS.Text = "MenuStrip1"
        '
        'MS_File
        '
        Me.MS_File.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MS_File_New, Me.MS_File_Open, Me.MS_File_Save, Me.MS_File_SaveAs, Me.MS_File_Reset, Me.MS_File_Sep1, Me.MS_File_OpenLast1, Me.MS_File_OpenLast2, Me.MS_File_OpenLast3, Me.MS_File_Sep2, Me.MS_File_Exit})
        Me.MS_File.Name = "MS_File"
        Me.MS_File.Size = New System.Drawing.Size(37, 23)
        Me.MS_File.Text = "File"
        '
        'MS_File_New
        '
        Me.MS_File_New.Name = "MS_File_New"
        Me.MS_File_New.Size = New System.Drawing.Size(188, 22)
        Me.MS_File_New.Text = "New Project"
        '
        'MS_File_Open
        '
        Me.MS_File_Open.Name = "MS_File_Open"
        Me.MS_File_Open.Size = New System.Drawing.Size(188, 22)
        Me.MS_File_Open.Text = "Open Project"
        '
        'MS_File_Save
        '
        Me.MS_File_Save.Name = "MS_File_Save"
        Me.MS_File_Save.Size = New System.Drawing.Size(188, 22)
        Me.MS_File_Save.Text = "Save Project"
        '
        'MS_File_SaveAs
        '
        Me.MS_File_SaveAs.Name = "MS_File_SaveAs"
        Me.MS_File_SaveAs.Size = New System.Drawing.Size(188, 22)
        Me.MS_File_SaveAs.Text = "Save Project as"
        '
        'MS_File_Reset
        '
        Me.MS_File_Reset.Name = "MS_File_Reset"
        Me.MS_File_Reset.Size = New System.Drawing.Size(188, 22)
        Me.MS_File_Reset.Text = "Reset Project Content"
        Me.MS_File_Reset.Visible = False
        '
        'MS_File_Sep1
        '
        Me.MS_File_Sep1.Name = "MS_File_Sep1"
        Me.MS_File_Sep1.Size = New System.Drawing.Size(185, 6)
        '
        'MS_File_OpenLast1
        '
        Me.MS_File_OpenLast1.Name = "MS_File_OpenLast1"
        Me.MS_File_OpenLast1.Size = New System.Drawing.Size(188, 22)
        Me.MS_File_OpenLast1.Text = "Project 1"
        Me.MS_File_OpenLast1.Visible = False
        '
        'MS_File_OpenLast2
        '
        Me.MS_File_OpenLast2.Name = "MS_File_OpenLast2"
        Me.MS_File_OpenLast2.Size = New System.Drawing.Size(188, 22)
        Me.MS_File_OpenLast2.Text = "Project 2"
        Me.MS_File_OpenLast2.Visible = False
        '
        'MS_File_OpenLast3
        '
        Me.MS_File_OpenLast3.Name = "MS_File_OpenLast3"
        Me.MS_File_OpenLast3.Size = New System.Drawing.Size(188, 22)
        Me.MS_File_OpenLast3.Text = "Project 3"
        Me.MS_File_OpenLast3.Visible = False
        '
        'MS_File_Sep2
        '
        Me.MS_File_Sep2.Name = "MS_File_Sep2"
        Me.MS_File_Sep2.Size = New System.Drawing.Size(185, 6)
        Me.MS_File_Sep2.Visible = False
        '
        'MS_File_Exit
        '
        Me.MS_File_Exit.Name = "MS_File_Exit"
        Me.MS_File_Exit.Size = New System.Drawing.Size(188, 22)
        Me.MS_File_Exit.Text = "Exit"
        '
        'MS_Options
        '
        Me.MS_Options.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MS_Options_Language, Me.MS_Options_Sep1, Me.MS_Options_LoginState, Me.MS_Options_UserMan, Me.MS_Options_Sep3, Me.MS_Options_Log, Me.MS_Options_UpdateRegistryTCI, Me.MS_Options_Sep2, Me.MS_Options_ImportIODD, Me.MS_Options_ImportIOLM})
        Me.MS_Options.Name = "MS_Options"
        Me.MS_Options.Size = New System.Drawing.Size(61, 23)
        Me.MS_Options.Text = "Options"
        '
        'MS_Options_Language
        '
        Me.MS_Options_Language.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MS_Options_EN, Me.MS_Options_DE})
        Me.MS_Options_Language.Name = "MS_Options_Language"
        Me.MS_Options_Language.Size = New System.Drawing.Size(248, 22)
        Me.MS_Options_Language.Text = "Change Language"
        '
        'MS_Options_EN
        '
        Me.MS_Options_EN.Checked = True
        Me.MS_Options_EN.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MS_Options_EN.Name = "MS_Options_EN"
        Me.MS_Options_EN.Size = New System.Drawing.Size(116, 22)
        Me.MS_Options_EN.Text = "English"
        '
        'MS_Options_DE
        '
        Me.MS_Options_DE.Name = "MS_Options_DE"
        Me.MS_Options_DE.Size = New System.Drawing.Size(116, 22)
        Me.MS_Options_DE.Text = "German"
        '
        'MS_Options_Sep1
        '
        Me.MS_Options_Sep1.Name = "MS_Options_Sep1"
        Me.MS_Options_Sep1.Size = New System.Drawing.Size(245, 6)
        Me.MS_Options_Sep1.Visible = False
        '
        'MS_Options_LoginState
        '
        Me.MS_Options_LoginState.Name = "MS_Options_LoginState"
        Me.MS_Options_LoginState.Size = New System.Drawing.Size(248, 22)
        Me.MS_Options_LoginState.Text = "Change Login State"
        '
        'MS_Options_UserMan
        '
        Me.MS_Options_UserMan.Name = "MS_Options_UserMan"
        Me.MS_Options_UserMan.Size = New System.Drawing.Size(248, 22)
        Me.MS_Options_UserMan.Text = "User Management"
        '
        'MS_Options_Sep3
        '
        Me.MS_Options_Sep3.Name = "MS_Options_Sep3"
        Me.MS_Options_Sep3.Size = New System.Drawing.Size(245, 6)
        '
        'MS_Options_Log
        '
        Me.MS_Options_Log.Name = "MS_Options_Log"
        Me.MS_Options_Log.Size = New System.Drawing.Size(248, 22)
        Me.MS_Options_Log.Text = "Show Log"
        '
        'MS_Options_UpdateRegistryTCI
        '
        Me.MS_Options_UpdateRegistryTCI.Name = "MS_Options_UpdateRegistryTCI"
        Me.MS_Options_UpdateRegistryTCI.Size = New System.Drawing.Size(248, 22)
        Me.MS_Options_UpdateRegistryTCI.Text = "Update Windows Registry for TCI"
        '
        'MS_Options_Sep2
        '
        Me.MS_Options_Sep2.Name = "MS_Options_Sep2"
        Me.MS_Options_Sep2.Size = New System.Drawing.Size(245, 6)
        '
        'MS_Options_ImportIODD
        '
        Me.MS_Options_ImportIODD.Name = "MS_Options_ImportIODD"
        Me.MS_Options_ImportIODD.Size = New System.Drawing.Size(248, 22)
        Me.MS_Options_ImportIODD.Text = "Import IODD"
        '
        'MS_Options_ImportIOLM
        '
        Me.MS_Options_ImportIOLM.Name = "MS_Options_ImportIOLM"
        Me.MS_Options_ImportIOLM.Size = New System.Drawing.Size(248, 22)
        Me.MS_Options_ImportIOLM.Text = "Import IOLM"
        Me.MS_Options_ImportIOLM.Visible = False
        '
        'MS_Help
        '
        Me.MS_Help.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MS_Content, Me.MS_Help_Sep1, Me.MS_FWUpdate, Me.MS_SWUpdate, Me.MS_Help_Sep2, Me.MS_About})
        Me.MS_Help.Name = "MS_Help"
        Me.MS_Help.Size = New System.Drawing.Size(44, 23)
        Me.MS_Help.Text = "Help"
        '
        'MS_Content
        '
        Me.MS_Content.Name = "MS_Content"
        Me.MS_Content.Size = New System.Drawing.Size(164, 22)
        Me.MS_Content.Text = "Content"
        '
        'MS_Help_Sep1
        '
        Me.MS_Help_Sep1.Name = "MS_Help_Sep1"
        Me.MS_Help_Sep1.Size = New System.Drawing.Size(161, 6)
        '
        'MS_FWUpdate
        '
        Me.MS_FWUpdate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MS_FWUpdate1, Me.MS_FWUpdate2, Me.MS_FWUpdate3})
        Me.MS_FWUpdate.Name = "MS_FWUpdate"
        Me.MS_FWUpdate.Size = New System.Drawing.Size(164, 22)
        Me.MS_FWUpdate.Text = "Firmware Update"
        Me.MS_FWUpdate.Visible = False
        '
        'MS_FWUpdate1
        '
        Me.MS_FWUpdate1.Name = "MS_FWUpdate1"
        Me.MS_FWUpdate1.Size = New System.Drawing.Size(235, 22)
        Me.MS_FWUpdate1.Text = "Elnovex-BNI-USB-901-013-A501"
        Me.MS_FWUpdate1.Visible = False
        '
        'MS_FWUpdate2
        '
        Me.MS_FWUpdate2.Name = "MS_FWUpdate2"
        Me.MS_FWUpdate2.Size = New System.Drawing.Size(235, 22)
        Me.MS_FWUpdate2.Text = "Master2"
        Me.MS_FWUpdate2.Visible = False
        '
        'MS_FWUpdate3
        '
        Me.MS_FWUpdate3.Name = "MS_FWUpdate3"
        Me.MS_FWUpdate3.Size = New System.Drawing.Size(235, 22)
        Me.MS_FWUpdate3.Text = "Master3"
        Me.MS_FWUpdate3.Visible = False
        '
        'MS_SWUpdate
        '
        Me.MS_SWUpdate.Name = "MS_SWUpdate"
        Me.MS_SWUpdate.Size = New System.Drawing.Size(164, 22)
        Me.MS_SWUpdate.Text = "Software Update"
        Me.MS_SWUpdate.Visible = False
        '
        'MS_Help_Sep2
        '
        Me.MS_Help_Sep2.Name = "MS_Help_Sep2"
        Me.MS_Help_Sep2.Size = New System.Drawing.Size(161, 6)
        Me.MS_Help_Sep2.Visible = False
        '
        'MS_About
        '
        Me.MS_About.Name = "MS_About"
        Me.MS_About.Size = New System.Drawing.Size(164, 22)
        Me.MS_About.Text = "About"
        '
        'MS_TB_Space
        '
        Me.MS_TB_Space.Name = "MS_TB_Space"
        Me.MS_TB_Space.ReadOnly = True
        Me.MS_TB_Space.Size = New System.Drawing.Size(199, 23)
        Me.MS_TB_Space.Text = "Logged in as"
        Me.MS_TB_Space.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'MS_CB_UserRole
        '
        Me.MS_CB_UserRole.AutoCompleteCustomSource.AddRange(New String() {"Operator", "Maintenance", "Specialist"})
        Me.MS_CB_UserRole.Items.AddRange(New Object() {"Specialist", "Maintenance", "Operator"})
        Me.MS_CB_UserRole.Name = "MS_CB_UserRole"
        Me.MS_CB_UserRole.Size = New System.Drawing.Size(132, 23)
        Me.MS_CB_UserRole.Text = "Specialist"
        '
        'TC
        '
        Me.TC.Appearance = System.Windows.Forms.TabAppearance.FlatButtons
        Me.TC.ContextMenuStrip = Me.CMSTC
        Me.TC.Dock = System.Windows.Forms.DockStyle.Top
        Me.TC.Location = New System.Drawing.Point(0, 27)
        Me.TC.Margin = New System.Windows.Forms.Padding(4)
        Me.TC.Multiline = True
        Me.TC.Name = "TC"
        Me.TC.SelectedIndex = 0
        Me.TC.Size = New System.Drawing.Size(1147, 30)
        Me.TC.TabIndex = 3
        '
        'CMSTC
        '
        Me.CMSTC.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CMSTC_Close, Me.CMSTC_CloseAllWO, Me.CMSTC_CloseAll})
        Me.CMSTC.Name = "CMSTC"
        Me.CMSTC.Size = New System.Drawing.Size(185, 70)
        '
        'CMSTC_Close
        '
        Me.CMSTC_Close.Name = "CMSTC_Close"
        Me.CMSTC_Close.Size = New System.Drawing.Size(184, 22)
        Me.CMSTC_Close.Text = "Close"
        '
        'CMSTC_CloseAllWO
        '
        Me.CMSTC_CloseAllWO.Name = "CMSTC_CloseAllWO"
        Me.CMSTC_CloseAllWO.Size = New System.Drawing.Size(184, 22)
        Me.CMSTC_CloseAllWO.Text = "Close all without this"
        '
        'CMSTC_CloseAll
        '
        Me.CMSTC_CloseAll.Name = "CMSTC_CloseAll"
        Me.CMSTC_CloseAll.Size = New System.Drawing.Size(184, 22)
        Me.CMSTC_CloseAll.Text = "Close all"
        '
        'SC
        '
        Me.SC.Dock = System.Windows.Forms.DockStyle.Right
        Me.SC.Location = New System.Drawing.Point(1147, 27)
        Me.SC.Margin = New System.Windows.Forms.Padding(4)
        Me.SC.Name = "SC"
        Me.SC.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SC.Panel1
        '
        Me.SC.Panel1.Controls.Add(Me.UcTopology1)
        Me.SC.Panel1MinSize = 100
        '
        'SC.Panel2
        '
        Me.SC.Panel2.Controls.Add(Me.UcCatalog1)
        Me.SC.Panel2MinSize = 100
        Me.SC.Size = New System.Drawing.Size(209, 715)
        Me.SC.SplitterDistance = 231
        Me.SC.SplitterWidth = 5
        Me.SC.TabIndex = 1
        '
        'UcTopology1
        '
        Me.UcTopology1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcTopology1.Location = New System.Drawing.Point(0, 0)
        Me.UcTopology1.Margin = New System.Windows.Forms.Padding(5)
        Me.UcTopology1.Name = "UcTopology1"
        Me.UcTopology1.Size = New System.Drawing.Size(209, 231)
        Me.UcTopology1.TabIndex = 0
        '
        'UcCatalog1
        '
        Me.UcCatalog1.AutoSize = True
        Me.UcCatalog1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.UcCatalog1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcCatalog1.Location = New System.Drawing.Point(0, 0)
        Me.UcCatalog1.Margin = New System.Windows.Forms.Padding(5)
        Me.UcCatalog1.Name = "UcCatalog1"
        Me.UcCatalog1.Size = New System.Drawing.Size(209, 479)
        Me.UcCatalog1.TabIndex = 0
        '
        'TimerCloseCmd
        '
        Me.TimerCloseCmd.Interval = 500
        '
        'MS_View
        '
        Me.MS_View.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MS_View_Collapse_T_C})
        Me.MS_View.Name = "MS_View"
        Me.MS_View.Size = New System.Drawing.Size(44, 23)
        Me.MS_View.Text = "View"
        '
        'MS_View_Collapse_T_C
        '
        Me.MS_View_Collapse_T_C.Name = "MS_View_Collapse_T_C"
        Me.MS_View_Collapse_T_C.Size = New System.Drawing.Size(240, 22)
        Me.MS_View_Collapse_T_C.Text = "Collapse Topology and Catalog"
        '
        'frmMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(1356, 742)
        Me.Controls.Add(Me.TC)
        Me.Controls.Add(Me.SC)
        Me.Controls.Add(Me.MS)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MS
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimumSize = New System.Drawing.Size(1061, 724)
        Me.Name = "frmMain"
        Me.Text = "IO-Link Device Tool"
        Me.MS.ResumeLayout(False)
        Me.MS.PerformLayout()
        Me.CMSTC.ResumeLayout(False)
        Me.SC.Panel1.ResumeLayout(False)
        Me.SC.Panel2.ResumeLayout(False)
        Me.SC.Panel2.PerformLayout()
        Me.SC.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MS As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents TC As System.Windows.Forms.TabControl
    Friend WithEvents MS_File As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Help As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SC As System.Windows.Forms.SplitContainer
    Friend WithEvents MS_Content As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Help_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MS_About As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_File_OpenLast1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UcCatalog1 As IOLDT_GUI.ucCatalog
    Friend WithEvents CMSTC As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CMSTC_Close As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMSTC_CloseAllWO As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMSTC_CloseAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Options As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_File_New As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_File_Open As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_File_Save As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_File_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MS_File_Sep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MS_File_Exit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_File_SaveAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Options_Language As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Options_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MS_Options_LoginState As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Options_UserMan As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Options_Sep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MS_Options_EN As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Options_DE As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Options_ImportIODD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_TB_Space As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents MS_CB_UserRole As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents UcTopology1 As IOLDT_GUI.ucTopology
    Friend WithEvents MS_File_OpenLast2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_File_OpenLast3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TimerCloseCmd As System.Windows.Forms.Timer
    Friend WithEvents MS_Options_ImportIOLM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Help_Sep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MS_FWUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_FWUpdate1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_FWUpdate2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_FWUpdate3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_SWUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_File_Reset As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Options_Log As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_Options_Sep3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MS_Options_UpdateRegistryTCI As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_View As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MS_View_Collapse_T_C As System.Windows.Forms.ToolStripMenuItem

End Class
