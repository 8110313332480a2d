Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents TSM_View As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_View_Catalog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Help As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Content As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSM_Info As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents TSB_Save As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSB_Online As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSB_Offline As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSB_Properties As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSB_Upload As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSB_Download As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSB_Info As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSProgressbar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents TSB_OnOffline As System.Windows.Forms.ToolStripButton
    Friend WithEvents TimerOnline As System.Windows.Forms.Timer
    Friend WithEvents TSB_ReadConfig As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSB_CheckParameter As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSM_ChangeLanguage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Language As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ContextMenuStripCatalog As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents TSMCtg_Delete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSB_User As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents TSM_DevSupport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSB_Simulation As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSS_TCI_Invocation As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSM_TCI_Invocation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_TCI_OnlySelectedDevice As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_TCI_OnlySelectedSubsystem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_TCI_AllSubsystems As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContextMenuStripTopology As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents TSM_Topology_Delete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents TSS_Import_IODD As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSM_Import_IODD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PBCatalog As System.Windows.Forms.PictureBox
    Friend WithEvents tbCatalogText As System.Windows.Forms.TextBox
    Friend WithEvents TSB_Dynamic As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSB_Dynamic_LED As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSS_Prpperties As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSM_Project_Properties As System.Windows.Forms.ToolStripMenuItem

End Class
