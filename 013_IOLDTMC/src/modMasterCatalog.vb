' Module-wide shared state: one XML helper, a device path starting empty, and a language
' defaulting to English.
Option Explicit On 
Module modMasterCatalog
    Friend Const C1 As UInt32 = 1400000000UI
    Friend xlib As New IOLDT_C.clsXML
    Friend vPathToDevices As String = ""
    Friend vLanguage As IOLDT_C.clsText.e_Language = IOLDT_C.clsText.e_Language.en
End Module
