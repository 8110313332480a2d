' Declares the contract between the program and a device catalog UI: importing device descriptions
' from a path over a chosen range, deleting a device type by key, stepping through catalog
' entries, and setting the display language. The nested classes carry one catalog entry and its
' variants.
Imports System.Windows.Forms
Imports System.Drawing
Imports IOLDT_C.modArray

Public Interface CatalogUIInterface

    ''' <summary>
    ''' Each alias shares the value of one of the three base members, so FromFile, thisIODDOnly and
    ''' oneFile compare equal. ToString on such a value may return any of its names.
    ''' </summary>
    Enum eRange
        FromFile
        FromDir
        FromDirAndSubDir
        ' The names the catalogs and the project use
        thisIODDOnly = FromFile
        oneFile = FromFile
        allIODD = FromDir
        currentDirectory = FromDir
        allIODDRekursive = FromDirAndSubDir
        recursive = FromDirAndSubDir
        RangeAll = FromDirAndSubDir
    End Enum

    Class clsVariant
        Public Name As String = ""
        Public Description As String = ""
        Public Picture As System.Drawing.Image = Nothing
    End Class

    Class clsCatalogInfo
        Public IOLCommNetworkProfile As New IOLDT_C.modCommNetProfile.clsIOLCommNetProfile(modCommNetProfile.eIOLCommNetProfile.unknown)
        Public FBCommNetworkProfile As New modCommNetProfile.clsFBCommNetProfile(modCommNetProfile.eFBCommNetProfile.unknown)
        Public VendorName As String = ""
        Public DeviceFamily As String = ""
        Public DeviceName As String = ""
        Public DeviceVariant() As clsVariant
        Public StandAloneModeSupported As Boolean = True
    End Class
    Property Language() As clsText.e_Language
    Function ImportDeviceTypes(ByVal Path As String, ByVal Range As CatalogUIInterface.eRange, _
                               Optional ByVal DDFile As String = "") _
                               As clsErr.Code
    Function DeleteDeviceType(ByVal Key As String) As Boolean
    Function GetCatalogInfoDeviceType(ByRef NextKey As String) As clsCatalogInfo
End Interface
