<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.DateiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.NeuToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ÖffnenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.StandAloneProjekteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TCIProjekteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SpeichernToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SpeichernUnterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem7 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator
        Me.BeendenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ProjektToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EigenschaftenToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ExtrasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.LoginStatusÄndernToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.BenutzerkontenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem10 = New System.Windows.Forms.ToolStripSeparator
        Me.KommunikationSimulierenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem9 = New System.Windows.Forms.ToolStripSeparator
        Me.ImportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.KatalogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HilfeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SuchenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InhaltToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.IndexToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem8 = New System.Windows.Forms.ToolStripSeparator
        Me.InfoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TreeViewTopologie = New System.Windows.Forms.TreeView
        Me.ContextMenuStripTopology = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TSM_Topology_Delete = New System.Windows.Forms.ToolStripMenuItem
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lblTopology = New System.Windows.Forms.Label
        Me.lblKatalog = New System.Windows.Forms.Label
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.tbCatalogText = New System.Windows.Forms.TextBox
        Me.PBCatalog = New System.Windows.Forms.PictureBox
        Me.TreeViewKatalog = New System.Windows.Forms.TreeView
        Me.ContextMenuStripCatalog = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TSMCtg_Delete = New System.Windows.Forms.ToolStripMenuItem
        Me.cmd_HideKatalog = New System.Windows.Forms.Button
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.TSM_Datei = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_New = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Open = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Save = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_SaveAs = New System.Windows.Forms.ToolStripMenuItem
        Me.TSS_OpenArray = New System.Windows.Forms.ToolStripSeparator
        Me.TSM_Open1 = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Open2 = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Open3 = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Open4 = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Open5 = New System.Windows.Forms.ToolStripMenuItem
        Me.TSS_Beenden = New System.Windows.Forms.ToolStripSeparator
        Me.TSS_Prpperties = New System.Windows.Forms.ToolStripSeparator
        Me.TSM_Exit = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Project_Properties = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Options = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_ChangeLanguage = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Language = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem11 = New System.Windows.Forms.ToolStripSeparator
        Me.TSM_LoginStatus = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_UserManagement = New System.Windows.Forms.ToolStripMenuItem
        Me.TSS_Simulation = New System.Windows.Forms.ToolStripSeparator
        Me.TSM_Simulation = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_DevSupport = New System.Windows.Forms.ToolStripMenuItem
        Me.TSS_TCI_Invocation = New System.Windows.Forms.ToolStripSeparator
        Me.TSM_TCI_Invocation = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_TCI_OnlySelectedDevice = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_TCI_OnlySelectedSubsystem = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_TCI_AllSubsystems = New System.Windows.Forms.ToolStripMenuItem
        Me.TSS_Import_IODD = New System.Windows.Forms.ToolStripSeparator
        Me.TSM_Import_IODD = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_View = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_View_Catalog = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Help = New System.Windows.Forms.ToolStripMenuItem
        Me.TSM_Content = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.TSM_Info = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.TSB_Save = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator
        Me.TSB_Properties = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.TSB_Online = New System.Windows.Forms.ToolStripButton
        Me.TSB_OnOffline = New System.Windows.Forms.ToolStripButton
        Me.TSB_Simulation = New System.Windows.Forms.ToolStripButton
        Me.TSB_Offline = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator
        Me.TSB_ReadConfig = New System.Windows.Forms.ToolStripButton
        Me.TSB_Dynamic_LED = New System.Windows.Forms.ToolStripButton
        Me.TSB_Dynamic = New System.Windows.Forms.ToolStripButton
        Me.TSB_Upload = New System.Windows.Forms.ToolStripButton
        Me.TSB_CheckParameter = New System.Windows.Forms.ToolStripButton
        Me.TSB_Download = New System.Windows.Forms.ToolStripButton
        Me.TSProgressbar = New System.Windows.Forms.ToolStripProgressBar
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator
        Me.TSB_User = New System.Windows.Forms.ToolStripComboBox
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator
        Me.TSB_Info = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator
        Me.TimerOnline = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStripTopology.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.PBCatalog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStripCatalog.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'DateiToolStripMenuItem
        '
        Me.DateiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NeuToolStripMenuItem, Me.ÖffnenToolStripMenuItem, Me.SpeichernToolStripMenuItem, Me.SpeichernUnterToolStripMenuItem, Me.ToolStripMenuItem2, Me.ToolStripMenuItem3, Me.ToolStripMenuItem4, Me.ToolStripMenuItem5, Me.ToolStripMenuItem6, Me.ToolStripMenuItem7, Me.ToolStripMenuItem1, Me.BeendenToolStripMenuItem})
        Me.DateiToolStripMenuItem.Name = "DateiToolStripMenuItem"
        Me.DateiToolStripMenuItem.Size = New System.Drawing.Size(53, 22)
        Me.DateiToolStripMenuItem.Text = "Datei"
        '
        'NeuToolStripMenuItem
        '
        Me.NeuToolStripMenuItem.Name = "NeuToolStripMenuItem"
        Me.NeuToolStripMenuItem.Size = New System.Drawing.Size(161, 22)
        Me.NeuToolStripMenuItem.Text = "Neu"
        '
        'ÖffnenToolStripMenuItem
        '
        Me.ÖffnenToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StandAloneProjekteToolStripMenuItem, Me.TCIProjekteToolStripMenuItem})
        Me.ÖffnenToolStripMenuItem.Name = "ÖffnenToolStripMenuItem"
        Me.ÖffnenToolStripMenuItem.Size = New System.Drawing.Size(161, 22)
        Me.ÖffnenToolStripMenuItem.Text = "Öffnen"
        '
        'StandAloneProjekteToolStripMenuItem
        '
        Me.StandAloneProjekteToolStripMenuItem.Name = "StandAloneProjekteToolStripMenuItem"
        Me.StandAloneProjekteToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.StandAloneProjekteToolStripMenuItem.Text = "Stand Alone Projekte"
        '
        'TCIProjekteToolStripMenuItem
        '
        Me.TCIProjekteToolStripMenuItem.Name = "TCIProjekteToolStripMenuItem"
        Me.TCIProjekteToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.TCIProjekteToolStripMenuItem.Text = "TCI Projekte"
        '
        'SpeichernToolStripMenuItem
        '
        Me.SpeichernToolStripMenuItem.Name = "SpeichernToolStripMenuItem"
        Me.SpeichernToolStripMenuItem.Size = New System.Drawing.Size(161, 22)
        Me.SpeichernToolStripMenuItem.Text = "Speichern"
        '
        'SpeichernUnterToolStripMenuItem
        '
        Me.SpeichernUnterToolStripMenuItem.Name = "SpeichernUnterToolStripMenuItem"
        Me.SpeichernUnterToolStripMenuItem.Size = New System.Drawing.Size(161, 22)
        Me.SpeichernUnterToolStripMenuItem.Text = "Speichern unter"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(158, 6)
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(161, 22)
        Me.ToolStripMenuItem3.Text = "1"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(161, 22)
        Me.ToolStripMenuItem4.Text = "2"
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        Me.ToolStripMenuItem5.Size = New System.Drawing.Size(161, 22)
        Me.ToolStripMenuItem5.Text = "3"
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(161, 22)
        Me.ToolStripMenuItem6.Text = "4"
        '
        'ToolStripMenuItem7
        '
        Me.ToolStripMenuItem7.Name = "ToolStripMenuItem7"
        Me.ToolStripMenuItem7.Size = New System.Drawing.Size(161, 22)
        Me.ToolStripMenuItem7.Text = "5"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(158, 6)
        '
        'BeendenToolStripMenuItem
        '
        Me.BeendenToolStripMenuItem.Name = "BeendenToolStripMenuItem"
        Me.BeendenToolStripMenuItem.Size = New System.Drawing.Size(161, 22)
        Me.BeendenToolStripMenuItem.Text = "Beenden"
        '
        'ProjektToolStripMenuItem
        '
        Me.ProjektToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EigenschaftenToolStripMenuItem1})
        Me.ProjektToolStripMenuItem.Name = "ProjektToolStripMenuItem"
        Me.ProjektToolStripMenuItem.Size = New System.Drawing.Size(65, 22)
        Me.ProjektToolStripMenuItem.Text = "Projekt"
        '
        'EigenschaftenToolStripMenuItem1
        '
        Me.EigenschaftenToolStripMenuItem1.Name = "EigenschaftenToolStripMenuItem1"
        Me.EigenschaftenToolStripMenuItem1.Size = New System.Drawing.Size(153, 22)
        Me.EigenschaftenToolStripMenuItem1.Text = "Eigenschaften"
        '
        'ExtrasToolStripMenuItem
        '
        Me.ExtrasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LoginStatusÄndernToolStripMenuItem, Me.BenutzerkontenToolStripMenuItem, Me.ToolStripMenuItem10, Me.KommunikationSimulierenToolStripMenuItem, Me.ToolStripMenuItem9, Me.ImportToolStripMenuItem})
        Me.ExtrasToolStripMenuItem.Name = "ExtrasToolStripMenuItem"
        Me.ExtrasToolStripMenuItem.Size = New System.Drawing.Size(61, 22)
        Me.ExtrasToolStripMenuItem.Text = "Extras"
        '
        'LoginStatusÄndernToolStripMenuItem
        '
        Me.LoginStatusÄndernToolStripMenuItem.Name = "LoginStatusÄndernToolStripMenuItem"
        Me.LoginStatusÄndernToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.LoginStatusÄndernToolStripMenuItem.Text = "Login Status ändern"
        '
        'BenutzerkontenToolStripMenuItem
        '
        Me.BenutzerkontenToolStripMenuItem.Name = "BenutzerkontenToolStripMenuItem"
        Me.BenutzerkontenToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.BenutzerkontenToolStripMenuItem.Text = "Benutzer verwalten"
        '
        'ToolStripMenuItem10
        '
        Me.ToolStripMenuItem10.Name = "ToolStripMenuItem10"
        Me.ToolStripMenuItem10.Size = New System.Drawing.Size(203, 6)
        '
        'KommunikationSimulierenToolStripMenuItem
        '
        Me.KommunikationSimulierenToolStripMenuItem.Name = "KommunikationSimulierenToolStripMenuItem"
        Me.KommunikationSimulierenToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.KommunikationSimulierenToolStripMenuItem.Text = "Kommunikation simulieren"
        '
        'ToolStripMenuItem9
        '
        Me.ToolStripMenuItem9.Name = "ToolStripMenuItem9"
        Me.ToolStripMenuItem9.Size = New System.Drawing.Size(203, 6)
        '
        'ImportToolStripMenuItem
        '
        Me.ImportToolStripMenuItem.Name = "ImportToolStripMenuItem"
        Me.ImportToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.ImportToolStripMenuItem.Text = "Gerätekatalog verwalten"
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.KatalogToolStripMenuItem})
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Size = New System.Drawing.Size(66, 22)
        Me.ViewToolStripMenuItem.Text = "Ansicht"
        '
        'KatalogToolStripMenuItem
        '
        Me.KatalogToolStripMenuItem.Checked = True
        Me.KatalogToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.KatalogToolStripMenuItem.Name = "KatalogToolStripMenuItem"
        Me.KatalogToolStripMenuItem.Size = New System.Drawing.Size(121, 22)
        Me.KatalogToolStripMenuItem.Text = "Katalog"
        '
        'HilfeToolStripMenuItem
        '
        Me.HilfeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SuchenToolStripMenuItem, Me.InhaltToolStripMenuItem, Me.IndexToolStripMenuItem, Me.ToolStripMenuItem8, Me.InfoToolStripMenuItem})
        Me.HilfeToolStripMenuItem.Name = "HilfeToolStripMenuItem"
        Me.HilfeToolStripMenuItem.Size = New System.Drawing.Size(47, 22)
        Me.HilfeToolStripMenuItem.Text = "Hilfe"
        '
        'SuchenToolStripMenuItem
        '
        Me.SuchenToolStripMenuItem.Name = "SuchenToolStripMenuItem"
        Me.SuchenToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.SuchenToolStripMenuItem.Text = "Suchen"
        '
        'InhaltToolStripMenuItem
        '
        Me.InhaltToolStripMenuItem.Name = "InhaltToolStripMenuItem"
        Me.InhaltToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.InhaltToolStripMenuItem.Text = "Inhalt"
        '
        'IndexToolStripMenuItem
        '
        Me.IndexToolStripMenuItem.Name = "IndexToolStripMenuItem"
        Me.IndexToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.IndexToolStripMenuItem.Text = "Index"
        '
        'ToolStripMenuItem8
        '
        Me.ToolStripMenuItem8.Name = "ToolStripMenuItem8"
        Me.ToolStripMenuItem8.Size = New System.Drawing.Size(117, 6)
        '
        'InfoToolStripMenuItem
        '
        Me.InfoToolStripMenuItem.Name = "InfoToolStripMenuItem"
        Me.InfoToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.InfoToolStripMenuItem.Text = "Info"
        '
        'TreeViewTopologie
        '
        Me.TreeViewTopologie.AllowDrop = True
        Me.TreeViewTopologie.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TreeViewTopologie.ContextMenuStrip = Me.ContextMenuStripTopology
        Me.TreeViewTopologie.HideSelection = False
        Me.TreeViewTopologie.ImageIndex = 0
        Me.TreeViewTopologie.ImageList = Me.ImageList1
        Me.TreeViewTopologie.ItemHeight = 24
        Me.TreeViewTopologie.Location = New System.Drawing.Point(2, 24)
        Me.TreeViewTopologie.Margin = New System.Windows.Forms.Padding(2)
        Me.TreeViewTopologie.Name = "TreeViewTopologie"
        Me.TreeViewTopologie.SelectedImageIndex = 0
        Me.TreeViewTopologie.Size = New System.Drawing.Size(199, 614)
        Me.TreeViewTopologie.TabIndex = 0
        Me.TreeViewTopologie.TabStop = False
        '
        'ContextMenuStripTopology
        '
        Me.ContextMenuStripTopology.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_Topology_Delete})
        Me.ContextMenuStripTopology.Name = "ContextMenuStripTopology"
        Me.ContextMenuStripTopology.Size = New System.Drawing.Size(125, 26)
        '
        'TSM_Topology_Delete
        '
        Me.TSM_Topology_Delete.Name = "TSM_Topology_Delete"
        Me.TSM_Topology_Delete.Size = New System.Drawing.Size(124, 22)
        Me.TSM_Topology_Delete.Text = "Löschen"
        '
        'ImageList1
        '
        For Each k In {"ELNERO", "CATALOG", "COMPUTER", "INTERFACE", "PLC", "IOL", "IOLsel", "DP_Device", "PN_Device", "PN", "DP", "CubeModule", "CubeBus", "CubeIOLModule"} : Me.ImageList1.Images.Add(k, CType(resources.GetObject("ImageList1." & k), System.Drawing.Image)) : Next
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "ELNERO")
        Me.ImageList1.Images.SetKeyName(1, "CATALOG")
        Me.ImageList1.Images.SetKeyName(2, "COMPUTER")
        Me.ImageList1.Images.SetKeyName(3, "INTERFACE")
        Me.ImageList1.Images.SetKeyName(4, "PLC")
        Me.ImageList1.Images.SetKeyName(5, "IOL")
        Me.ImageList1.Images.SetKeyName(6, "IOLsel")
        Me.ImageList1.Images.SetKeyName(7, "DP_Device")
        Me.ImageList1.Images.SetKeyName(8, "PN_Device")
        Me.ImageList1.Images.SetKeyName(9, "PN")
        Me.ImageList1.Images.SetKeyName(10, "DP")
        Me.ImageList1.Images.SetKeyName(11, "CubeModule")
        Me.ImageList1.Images.SetKeyName(12, "CubeBus")
        Me.ImageList1.Images.SetKeyName(13, "CubeIOLModule")
        '
        'lblTopology
        '
        Me.lblTopology.AutoSize = True
        Me.lblTopology.Location = New System.Drawing.Point(2, 8)
        Me.lblTopology.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTopology.Name = "lblTopology"
        Me.lblTopology.Size = New System.Drawing.Size(54, 13)
        Me.lblTopology.TabIndex = 2
        Me.lblTopology.Text = "Topologie"
        '
        'lblKatalog
        '
        Me.lblKatalog.AutoSize = True
        Me.lblKatalog.Location = New System.Drawing.Point(1, 9)
        Me.lblKatalog.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblKatalog.Name = "lblKatalog"
        Me.lblKatalog.Size = New System.Drawing.Size(43, 13)
        Me.lblKatalog.TabIndex = 3
        Me.lblKatalog.Text = "Katalog"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 44)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(2)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblTopology)
        Me.SplitContainer1.Panel1.Controls.Add(Me.TreeViewTopologie)
        Me.SplitContainer1.Panel1MinSize = 200
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(996, 644)
        Me.SplitContainer1.SplitterDistance = 205
        Me.SplitContainer1.SplitterWidth = 3
        Me.SplitContainer1.TabIndex = 5
        '
        'SplitContainer2
        '
        Me.SplitContainer2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Panel1MinSize = 560
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.tbCatalogText)
        Me.SplitContainer2.Panel2.Controls.Add(Me.PBCatalog)
        Me.SplitContainer2.Panel2.Controls.Add(Me.TreeViewKatalog)
        Me.SplitContainer2.Panel2.Controls.Add(Me.cmd_HideKatalog)
        Me.SplitContainer2.Panel2.Controls.Add(Me.lblKatalog)
        Me.SplitContainer2.Size = New System.Drawing.Size(788, 644)
        Me.SplitContainer2.SplitterDistance = 575
        Me.SplitContainer2.TabIndex = 0
        '
        'tbCatalogText
        '
        Me.tbCatalogText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbCatalogText.Location = New System.Drawing.Point(58, 589)
        Me.tbCatalogText.Multiline = True
        Me.tbCatalogText.Name = "tbCatalogText"
        Me.tbCatalogText.ReadOnly = True
        Me.tbCatalogText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbCatalogText.Size = New System.Drawing.Size(144, 49)
        Me.tbCatalogText.TabIndex = 7
        '
        'PBCatalog
        '
        Me.PBCatalog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PBCatalog.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PBCatalog.Location = New System.Drawing.Point(4, 589)
        Me.PBCatalog.Name = "PBCatalog"
        Me.PBCatalog.Size = New System.Drawing.Size(48, 48)
        Me.PBCatalog.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBCatalog.TabIndex = 6
        Me.PBCatalog.TabStop = False
        '
        'TreeViewKatalog
        '
        Me.TreeViewKatalog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TreeViewKatalog.ContextMenuStrip = Me.ContextMenuStripCatalog
        Me.TreeViewKatalog.HideSelection = False
        Me.TreeViewKatalog.ImageIndex = 0
        Me.TreeViewKatalog.ImageList = Me.ImageList1
        Me.TreeViewKatalog.Location = New System.Drawing.Point(4, 25)
        Me.TreeViewKatalog.Margin = New System.Windows.Forms.Padding(2)
        Me.TreeViewKatalog.Name = "TreeViewKatalog"
        Me.TreeViewKatalog.SelectedImageIndex = 0
        Me.TreeViewKatalog.Size = New System.Drawing.Size(198, 559)
        Me.TreeViewKatalog.TabIndex = 4
        Me.TreeViewKatalog.TabStop = False
        '
        'ContextMenuStripCatalog
        '
        Me.ContextMenuStripCatalog.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMCtg_Delete})
        Me.ContextMenuStripCatalog.Name = "ContextMenuStripCatalog"
        Me.ContextMenuStripCatalog.Size = New System.Drawing.Size(125, 26)
        '
        'TSMCtg_Delete
        '
        Me.TSMCtg_Delete.Name = "TSMCtg_Delete"
        Me.TSMCtg_Delete.Size = New System.Drawing.Size(124, 22)
        Me.TSMCtg_Delete.Text = "Löschen"
        '
        'cmd_HideKatalog
        '
        Me.cmd_HideKatalog.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_HideKatalog.Location = New System.Drawing.Point(186, 4)
        Me.cmd_HideKatalog.Margin = New System.Windows.Forms.Padding(2)
        Me.cmd_HideKatalog.Name = "cmd_HideKatalog"
        Me.cmd_HideKatalog.Size = New System.Drawing.Size(18, 19)
        Me.cmd_HideKatalog.TabIndex = 5
        Me.cmd_HideKatalog.TabStop = False
        Me.cmd_HideKatalog.Text = "X"
        Me.cmd_HideKatalog.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_Datei, Me.TSM_Options, Me.TSM_View, Me.TSM_Help})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Padding = New System.Windows.Forms.Padding(4, 2, 0, 2)
        Me.MenuStrip1.Size = New System.Drawing.Size(996, 24)
        Me.MenuStrip1.TabIndex = 8
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'TSM_Datei
        '
        Me.TSM_Datei.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_New, Me.TSM_Open, Me.TSM_Save, Me.TSM_SaveAs, Me.TSS_OpenArray, Me.TSM_Open1, Me.TSM_Open2, Me.TSM_Open3, Me.TSM_Open4, Me.TSM_Open5, Me.TSS_Beenden, Me.TSM_Project_Properties, Me.TSS_Prpperties, Me.TSM_Exit})
        Me.TSM_Datei.Name = "TSM_Datei"
        Me.TSM_Datei.Size = New System.Drawing.Size(44, 20)
        Me.TSM_Datei.Text = "Datei"
        '
        'TSM_New
        '
        Me.TSM_New.Name = "TSM_New"
        Me.TSM_New.Size = New System.Drawing.Size(161, 22)
        Me.TSM_New.Text = "Neu"
        '
        'TSM_Open
        '
        Me.TSM_Open.Name = "TSM_Open"
        Me.TSM_Open.Size = New System.Drawing.Size(161, 22)
        Me.TSM_Open.Text = "Öffnen"
        '
        'TSM_Save
        '
        Me.TSM_Save.Name = "TSM_Save"
        Me.TSM_Save.Size = New System.Drawing.Size(161, 22)
        Me.TSM_Save.Text = "Speichern"
        '
        'TSM_SaveAs
        '
        Me.TSM_SaveAs.Name = "TSM_SaveAs"
        Me.TSM_SaveAs.Size = New System.Drawing.Size(161, 22)
        Me.TSM_SaveAs.Text = "Speichern unter"
        '
        'TSS_OpenArray
        '
        Me.TSS_OpenArray.Name = "TSS_OpenArray"
        Me.TSS_OpenArray.Size = New System.Drawing.Size(158, 6)
        '
        'TSM_Open1
        '
        Me.TSM_Open1.Name = "TSM_Open1"
        Me.TSM_Open1.Size = New System.Drawing.Size(161, 22)
        Me.TSM_Open1.Text = "1"
        Me.TSM_Open1.Visible = False
        '
        'TSM_Open2
        '
        Me.TSM_Open2.Name = "TSM_Open2"
        Me.TSM_Open2.Size = New System.Drawing.Size(161, 22)
        Me.TSM_Open2.Text = "2"
        Me.TSM_Open2.Visible = False
        '
        'TSM_Open3
        '
        Me.TSM_Open3.Name = "TSM_Open3"
        Me.TSM_Open3.Size = New System.Drawing.Size(161, 22)
        Me.TSM_Open3.Text = "3"
        Me.TSM_Open3.Visible = False
        '
        'TSM_Open4
        '
        Me.TSM_Open4.Name = "TSM_Open4"
        Me.TSM_Open4.Size = New System.Drawing.Size(161, 22)
        Me.TSM_Open4.Text = "4"
        Me.TSM_Open4.Visible = False
        '
        'TSM_Open5
        '
        Me.TSM_Open5.Name = "TSM_Open5"
        Me.TSM_Open5.Size = New System.Drawing.Size(161, 22)
        Me.TSM_Open5.Text = "5"
        Me.TSM_Open5.Visible = False
        '
        'TSS_Beenden
        '
        Me.TSS_Beenden.Name = "TSS_Beenden"
        Me.TSS_Beenden.Size = New System.Drawing.Size(158, 6)
        '
        'TSS_Prpperties
        '
        Me.TSS_Prpperties.Name = "TSS_Prpperties"
        Me.TSS_Prpperties.Size = New System.Drawing.Size(158, 6)
        '
        'TSM_Exit
        '
        Me.TSM_Exit.Name = "TSM_Exit"
        Me.TSM_Exit.Size = New System.Drawing.Size(161, 22)
        Me.TSM_Exit.Text = "Beenden"
        '
        'TSM_Project_Properties
        '
        Me.TSM_Project_Properties.Name = "TSM_Project_Properties"
        Me.TSM_Project_Properties.Size = New System.Drawing.Size(161, 22)
        Me.TSM_Project_Properties.Text = "Eigenschaften"
        '
        'TSM_Options
        '
        Me.TSM_Options.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_ChangeLanguage, Me.ToolStripMenuItem11, Me.TSM_LoginStatus, Me.TSM_UserManagement, Me.TSS_Simulation, Me.TSM_Simulation, Me.TSM_DevSupport, Me.TSS_TCI_Invocation, Me.TSM_TCI_Invocation, Me.TSS_Import_IODD, Me.TSM_Import_IODD})
        Me.TSM_Options.Name = "TSM_Options"
        Me.TSM_Options.Size = New System.Drawing.Size(50, 20)
        Me.TSM_Options.Text = "Extras"
        '
        'TSM_ChangeLanguage
        '
        Me.TSM_ChangeLanguage.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_Language})
        Me.TSM_ChangeLanguage.Name = "TSM_ChangeLanguage"
        Me.TSM_ChangeLanguage.Size = New System.Drawing.Size(239, 22)
        Me.TSM_ChangeLanguage.Text = "Sprachumschaltung"
        '
        'TSM_Language
        '
        Me.TSM_Language.Name = "TSM_Language"
        Me.TSM_Language.Size = New System.Drawing.Size(118, 22)
        Me.TSM_Language.Text = "English"
        '
        'ToolStripMenuItem11
        '
        Me.ToolStripMenuItem11.Name = "ToolStripMenuItem11"
        Me.ToolStripMenuItem11.Size = New System.Drawing.Size(236, 6)
        '
        'TSM_LoginStatus
        '
        Me.TSM_LoginStatus.Name = "TSM_LoginStatus"
        Me.TSM_LoginStatus.Size = New System.Drawing.Size(239, 22)
        Me.TSM_LoginStatus.Text = "Login Status ändern"
        '
        'TSM_UserManagement
        '
        Me.TSM_UserManagement.Name = "TSM_UserManagement"
        Me.TSM_UserManagement.Size = New System.Drawing.Size(239, 22)
        Me.TSM_UserManagement.Text = "Benutzer verwalten"
        '
        'TSS_Simulation
        '
        Me.TSS_Simulation.Name = "TSS_Simulation"
        Me.TSS_Simulation.Size = New System.Drawing.Size(236, 6)
        '
        'TSM_Simulation
        '
        Me.TSM_Simulation.Name = "TSM_Simulation"
        Me.TSM_Simulation.Size = New System.Drawing.Size(239, 22)
        Me.TSM_Simulation.Text = "Kommunikation simulieren"
        '
        'TSM_DevSupport
        '
        Me.TSM_DevSupport.Name = "TSM_DevSupport"
        Me.TSM_DevSupport.Size = New System.Drawing.Size(239, 22)
        Me.TSM_DevSupport.Text = "Entwicklungsunterstützung"
        Me.TSM_DevSupport.Visible = False
        '
        'TSS_TCI_Invocation
        '
        Me.TSS_TCI_Invocation.Name = "TSS_TCI_Invocation"
        Me.TSS_TCI_Invocation.Size = New System.Drawing.Size(236, 6)
        '
        'TSM_TCI_Invocation
        '
        Me.TSM_TCI_Invocation.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_TCI_OnlySelectedDevice, Me.TSM_TCI_OnlySelectedSubsystem, Me.TSM_TCI_AllSubsystems})
        Me.TSM_TCI_Invocation.Name = "TSM_TCI_Invocation"
        Me.TSM_TCI_Invocation.Size = New System.Drawing.Size(239, 22)
        Me.TSM_TCI_Invocation.Text = "TCI Aufruf"
        '
        'TSM_TCI_OnlySelectedDevice
        '
        Me.TSM_TCI_OnlySelectedDevice.Checked = True
        Me.TSM_TCI_OnlySelectedDevice.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TSM_TCI_OnlySelectedDevice.Name = "TSM_TCI_OnlySelectedDevice"
        Me.TSM_TCI_OnlySelectedDevice.Size = New System.Drawing.Size(215, 22)
        Me.TSM_TCI_OnlySelectedDevice.Text = "Nur selektiertes Device"
        '
        'TSM_TCI_OnlySelectedSubsystem
        '
        Me.TSM_TCI_OnlySelectedSubsystem.Name = "TSM_TCI_OnlySelectedSubsystem"
        Me.TSM_TCI_OnlySelectedSubsystem.Size = New System.Drawing.Size(215, 22)
        Me.TSM_TCI_OnlySelectedSubsystem.Text = "Nur selektiertes Subsystem"
        '
        'TSM_TCI_AllSubsystems
        '
        Me.TSM_TCI_AllSubsystems.Name = "TSM_TCI_AllSubsystems"
        Me.TSM_TCI_AllSubsystems.Size = New System.Drawing.Size(215, 22)
        Me.TSM_TCI_AllSubsystems.Text = "Alle Subsysteme"
        '
        'TSS_Import_IODD
        '
        Me.TSS_Import_IODD.Name = "TSS_Import_IODD"
        Me.TSS_Import_IODD.Size = New System.Drawing.Size(236, 6)
        '
        'TSM_Import_IODD
        '
        Me.TSM_Import_IODD.Name = "TSM_Import_IODD"
        Me.TSM_Import_IODD.Size = New System.Drawing.Size(239, 22)
        Me.TSM_Import_IODD.Text = "Gerätebeschreibung importieren"
        '
        'TSM_View
        '
        Me.TSM_View.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_View_Catalog})
        Me.TSM_View.Name = "TSM_View"
        Me.TSM_View.Size = New System.Drawing.Size(54, 20)
        Me.TSM_View.Text = "Ansicht"
        '
        'TSM_View_Catalog
        '
        Me.TSM_View_Catalog.Checked = True
        Me.TSM_View_Catalog.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TSM_View_Catalog.Name = "TSM_View_Catalog"
        Me.TSM_View_Catalog.Size = New System.Drawing.Size(121, 22)
        Me.TSM_View_Catalog.Text = "Katalog"
        '
        'TSM_Help
        '
        Me.TSM_Help.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_Content, Me.ToolStripSeparator5, Me.TSM_Info})
        Me.TSM_Help.Name = "TSM_Help"
        Me.TSM_Help.Size = New System.Drawing.Size(40, 20)
        Me.TSM_Help.Text = "Hilfe"
        '
        'TSM_Content
        '
        Me.TSM_Content.Name = "TSM_Content"
        Me.TSM_Content.Size = New System.Drawing.Size(113, 22)
        Me.TSM_Content.Text = "Inhalt"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(110, 6)
        '
        'TSM_Info
        '
        Me.TSM_Info.Name = "TSM_Info"
        Me.TSM_Info.Size = New System.Drawing.Size(113, 22)
        Me.TSM_Info.Text = "Info"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.BackgroundImage = My.Resources.Resources.ToolStripBackground
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSB_Save, Me.ToolStripSeparator6, Me.TSB_Properties, Me.ToolStripSeparator4, Me.TSB_Online, Me.TSB_OnOffline, Me.TSB_Simulation, Me.TSB_Offline, Me.ToolStripSeparator9, Me.TSB_ReadConfig, Me.TSB_Dynamic_LED, Me.TSB_Dynamic, Me.TSB_Upload, Me.TSB_CheckParameter, Me.TSB_Download, Me.TSProgressbar, Me.ToolStripSeparator7, Me.TSB_User, Me.ToolStripSeparator10, Me.TSB_Info, Me.ToolStripSeparator8})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(996, 25)
        Me.ToolStrip1.TabIndex = 9
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'TSB_Save
        '
        Me.TSB_Save.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_Save.Image = CType(resources.GetObject("TSB_Save.Image"), System.Drawing.Image)
        Me.TSB_Save.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_Save.Name = "TSB_Save"
        Me.TSB_Save.Size = New System.Drawing.Size(23, 22)
        Me.TSB_Save.Text = "ToolStripButton1"
        Me.TSB_Save.ToolTipText = "Geräteparameter speichern"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'TSB_Properties
        '
        Me.TSB_Properties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_Properties.Image = CType(resources.GetObject("TSB_Properties.Image"), System.Drawing.Image)
        Me.TSB_Properties.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_Properties.Name = "TSB_Properties"
        Me.TSB_Properties.Size = New System.Drawing.Size(23, 22)
        Me.TSB_Properties.Text = "ToolStripButton1"
        Me.TSB_Properties.ToolTipText = "Projekteigenschaften festlegen"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'TSB_Online
        '
        Me.TSB_Online.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_Online.Image = CType(resources.GetObject("TSB_Online.Image"), System.Drawing.Image)
        Me.TSB_Online.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_Online.Name = "TSB_Online"
        Me.TSB_Online.Size = New System.Drawing.Size(23, 22)
        Me.TSB_Online.Text = "ToolStripButton1"
        Me.TSB_Online.ToolTipText = "Online Verbindung herstellen"
        '
        'TSB_OnOffline
        '
        Me.TSB_OnOffline.AutoSize = False
        Me.TSB_OnOffline.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.TSB_OnOffline.Font = New System.Drawing.Font("Tahoma", 8.400001!)
        Me.TSB_OnOffline.Image = CType(resources.GetObject("TSB_OnOffline.Image"), System.Drawing.Image)
        Me.TSB_OnOffline.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_OnOffline.Name = "TSB_OnOffline"
        Me.TSB_OnOffline.Size = New System.Drawing.Size(80, 22)
        Me.TSB_OnOffline.Text = "Offline"
        Me.TSB_OnOffline.ToolTipText = "Online Status"
        '
        'TSB_Simulation
        '
        Me.TSB_Simulation.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.TSB_Simulation.Image = CType(resources.GetObject("TSB_Simulation.Image"), System.Drawing.Image)
        Me.TSB_Simulation.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_Simulation.Name = "TSB_Simulation"
        Me.TSB_Simulation.Size = New System.Drawing.Size(59, 22)
        Me.TSB_Simulation.Text = "Simulation"
        '
        'TSB_Offline
        '
        Me.TSB_Offline.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_Offline.Image = CType(resources.GetObject("TSB_Offline.Image"), System.Drawing.Image)
        Me.TSB_Offline.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_Offline.Name = "TSB_Offline"
        Me.TSB_Offline.Size = New System.Drawing.Size(23, 22)
        Me.TSB_Offline.Text = "ToolStripButton1"
        Me.TSB_Offline.ToolTipText = "Online Verbindung unterbrechen"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(6, 25)
        '
        'TSB_ReadConfig
        '
        Me.TSB_ReadConfig.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_ReadConfig.Enabled = False
        Me.TSB_ReadConfig.Image = CType(resources.GetObject("TSB_ReadConfig.Image"), System.Drawing.Image)
        Me.TSB_ReadConfig.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_ReadConfig.Name = "TSB_ReadConfig"
        Me.TSB_ReadConfig.Size = New System.Drawing.Size(23, 22)
        Me.TSB_ReadConfig.Text = "ToolStripButton1"
        Me.TSB_ReadConfig.ToolTipText = "Erreichbare Teilnehmer"
        '
        'TSB_Dynamic_LED
        '
        Me.TSB_Dynamic_LED.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_Dynamic_LED.Enabled = False
        Me.TSB_Dynamic_LED.Image = CType(resources.GetObject("TSB_Dynamic_LED.Image"), System.Drawing.Image)
        Me.TSB_Dynamic_LED.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_Dynamic_LED.Name = "TSB_Dynamic_LED"
        Me.TSB_Dynamic_LED.Size = New System.Drawing.Size(23, 22)
        '
        'TSB_Dynamic
        '
        Me.TSB_Dynamic.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_Dynamic.Enabled = False
        Me.TSB_Dynamic.Image = CType(resources.GetObject("TSB_Dynamic.Image"), System.Drawing.Image)
        Me.TSB_Dynamic.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_Dynamic.Name = "TSB_Dynamic"
        Me.TSB_Dynamic.Size = New System.Drawing.Size(23, 22)
        Me.TSB_Dynamic.Text = "ToolStripButton1"
        '
        'TSB_Upload
        '
        Me.TSB_Upload.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_Upload.Enabled = False
        Me.TSB_Upload.Image = CType(resources.GetObject("TSB_Upload.Image"), System.Drawing.Image)
        Me.TSB_Upload.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_Upload.Name = "TSB_Upload"
        Me.TSB_Upload.Size = New System.Drawing.Size(23, 22)
        Me.TSB_Upload.Text = "ToolStripButton1"
        Me.TSB_Upload.ToolTipText = "Alle Parameter des Gerätes auf den PC laden"
        '
        'TSB_CheckParameter
        '
        Me.TSB_CheckParameter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_CheckParameter.Enabled = False
        Me.TSB_CheckParameter.Image = CType(resources.GetObject("TSB_CheckParameter.Image"), System.Drawing.Image)
        Me.TSB_CheckParameter.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_CheckParameter.Name = "TSB_CheckParameter"
        Me.TSB_CheckParameter.Size = New System.Drawing.Size(23, 22)
        Me.TSB_CheckParameter.Text = "Parameter in Projektierung und Gerät vergleichen"
        '
        'TSB_Download
        '
        Me.TSB_Download.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_Download.Enabled = False
        Me.TSB_Download.Image = CType(resources.GetObject("TSB_Download.Image"), System.Drawing.Image)
        Me.TSB_Download.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_Download.Name = "TSB_Download"
        Me.TSB_Download.Size = New System.Drawing.Size(23, 22)
        Me.TSB_Download.Text = "ToolStripButton1"
        Me.TSB_Download.ToolTipText = "Alle Parameter vom PC in das Gerät laden"
        '
        'TSProgressbar
        '
        Me.TSProgressbar.Name = "TSProgressbar"
        Me.TSProgressbar.Size = New System.Drawing.Size(75, 22)
        Me.TSProgressbar.ToolTipText = "Fortschrittsanzeige"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(6, 25)
        '
        'TSB_User
        '
        Me.TSB_User.AutoCompleteCustomSource.AddRange(New String() {"Bediener", "Wartung", "Spezialist"})
        Me.TSB_User.BackColor = System.Drawing.SystemColors.MenuBar
        Me.TSB_User.Items.AddRange(New Object() {"Bediener", "Wartung", "Spezialist"})
        Me.TSB_User.Name = "TSB_User"
        Me.TSB_User.Size = New System.Drawing.Size(84, 25)
        Me.TSB_User.Text = "Maintenance"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(6, 25)
        '
        'TSB_Info
        '
        Me.TSB_Info.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSB_Info.Image = CType(resources.GetObject("TSB_Info.Image"), System.Drawing.Image)
        Me.TSB_Info.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSB_Info.Name = "TSB_Info"
        Me.TSB_Info.Size = New System.Drawing.Size(23, 22)
        Me.TSB_Info.Text = "ToolStripButton1"
        Me.TSB_Info.ToolTipText = "Info über das Tool"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(6, 25)
        '
        'TimerOnline
        '
        Me.TimerOnline.Interval = 500
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(996, 690)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MinimumSize = New System.Drawing.Size(8, 450)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "IO-Link Device Tool"
        Me.ContextMenuStripTopology.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.Panel2.PerformLayout()
        Me.SplitContainer2.ResumeLayout(False)
        CType(Me.PBCatalog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStripCatalog.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BeendenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BenutzerkontenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DateiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EigenschaftenToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExtrasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HilfeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ImportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IndexToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InfoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InhaltToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents KatalogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents KommunikationSimulierenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoginStatusÄndernToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents NeuToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ProjektToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SpeichernToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SpeichernUnterToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StandAloneProjekteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SuchenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TCIProjekteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Datei As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Exit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_LoginStatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Options As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSS_Beenden As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem7 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ViewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmd_HideKatalog As System.Windows.Forms.Button
    Friend WithEvents lblTopology As System.Windows.Forms.Label
    Friend WithEvents ÖffnenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
