''' <summary>
''' Modules the IOLDT parts name in their Imports (CatalogUIInterface, the device catalog's
''' standard definitions); they call no member of them.
''' </summary>
Public Module modArray
End Module

Public Module modErr
End Module
