' Creates the application-wide objects in one startup step and keeps them in shared fields: data
' folders, settings, master and device catalogs, UDP and USB layers, and a project wired to them
' all. Settings come first because the catalogs need their languages, and the catalogs come before
' the USB layer and project that receive them.
Imports IOLDT_CI
Imports IOLDT_D
Imports IOLDT_GUI
Imports IOLDT_P.clsProject
Imports IOLDT_P

Module modMain
	Public Ini As IOLDT_P.clsIni
	Public MCtg_UI As IOLDT_C.CatalogUIInterface
	Public DCtg_UI As IOLDT_C.CatalogUIInterface
	Public MCtg_BL As IOLDT_MC.MasterCatalogBLInterface
	Public DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface
	Public c_UDP_Timeout As Byte
	Public LLI_UDP As IOLDT_CI.CI_LLI
	Public LLI_USB As IOLDT_CI.CI_LLI
	Public Project As IOLDT_P.clsProject
	Public FixedConfiguration As Boolean = False

	''' <summary>
	''' Creates what the main window works on: the data folders, the settings, both catalogs, the
	''' two communication layers and an empty project.
	''' </summary>
	Public Sub Startup()
		' Existing folders are left as they are, so repeated startups are harmless.
		For Each F As String In {"", "\Temp", "\Devices", "\Devices\Master", "\Devices\IO-Link"}
			My.Computer.FileSystem.CreateDirectory(IOLDT_C.modCommon.PathUserData & F)
		Next
		Ini = New IOLDT_P.clsIni
		IOLDT_C.modCommon.Texts.Language = Ini.Language
		Dim MC As New IOLDT_MC.clsMasterCatalog(IO.Path.Combine(IOLDT_C.modCommon.PathUserData, "Devices", "Master"), Ini.Language)
		' One catalog object fills both interface fields, so they share state.
		MCtg_UI = MC
		MCtg_BL = MC
		' This catalog uses the IODD language setting, not the general one.
		Dim DC As New IOLDT_DC.clsDeviceCatalog(IO.Path.Combine(IOLDT_C.modCommon.PathUserData, "Devices", "IO-Link"), Ini.IODDLanguage)
		DCtg_UI = DC
		DCtg_BL = DC
		LLI_UDP = New IOLDT_CIUDP.clsLLI_UDP
		LLI_USB = New IOLDT_CIUSB.clsLLI_USB(MCtg_UI, MCtg_BL)
		' The project reuses the shared catalogs and layers.
		Project = New IOLDT_P.clsProject(MCtg_BL, MCtg_UI, DCtg_BL, DCtg_UI, LLI_UDP, LLI_USB, IO.Path.Combine(IOLDT_C.modCommon.PathUserData, "Devices"), AddressOf IOLDT_C.modCommon.msg, Ini.Language.ToString)
	End Sub
End Module
