' Contract for a catalog layer that loads by integer key, lists master types, and finds one by
' vendor/device IDs or catalog key.
Imports System.Windows.Forms

Public Interface MasterCatalogBLInterface

    Sub LoadDDComplete(ByVal Key As Integer)

    ReadOnly Property MasterTypes() As clsMasterType()

    Function GetMasterType(ByVal VendorID As String, ByVal DeviceID As String) As clsMasterType

    Function GetMasterType(ByVal CatalogKey As String) As clsMasterType

End Interface
