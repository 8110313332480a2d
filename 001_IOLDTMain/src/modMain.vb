Imports IOLDT_CI.CI_LLI
Imports IOLDT_CIG
Imports IOLDT_CI
Imports IOLDT_D.CTypeDefinitions
Imports IOLDT_D
Imports IOLDT_GUI
Imports IOLDT_P.clsProject
Imports IOLDT_P

''' <summary>
''' Module members are shared, so every caller sees one copy of this state.
''' </summary>
Module modMain
	Public Ini As IOLDT_P.clsIni
	Public MCtg_UI As IOLDT_C.CatalogUIInterface
	Public DCtg_UI As IOLDT_C.CatalogUIInterface
	Public MCtg_BL As IOLDT_MC.MasterCatalogBLInterface
	Public DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface
	''' <summary>
	''' Stored as Byte, so the timeout can only hold values from 0 to 255.
	''' </summary>
	Public c_UDP_Timeout As Byte
	Public LLI_UDP As IOLDT_CI.CI_LLI
	Public LLI_USB As IOLDT_CI.CI_LLI
	Public Project As IOLDT_P.clsProject
	Public FixedConfiguration As Boolean = False
End Module
