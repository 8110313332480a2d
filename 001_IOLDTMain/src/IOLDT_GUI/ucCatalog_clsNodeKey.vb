Namespace Global.IOLDT_GUI

    ''' <summary>
    ''' Key of a catalog tree node: the catalog key ("D_n" device, "M_n" master) followed by
    ''' "_V" and the variant index for a device variant. The catalogs read the key with Val from
    ''' character 3, so the suffix does not disturb them.
    ''' </summary>
    Public Class ucCatalog_clsNodeKey
        Public Enum eDeviceType
            LogicalDevice
            IOmodule
        End Enum

        Public Class clsCodes
            Public DeviceType As eDeviceType
            Public CatalogKey As String = ""
            Public VariantIndex As Integer
        End Class

        Public Function GetNodeKey(ByVal CatalogKey As String, ByVal VariantIndex As Integer) As String
            Return CatalogKey & "_V" & VariantIndex
        End Function

        Public Function GetCodesFromNode(ByVal NodeKey As String) As clsCodes
            Dim C As New clsCodes
            Dim p As Integer = InStr(NodeKey, "_V")
            C.CatalogKey = If(p > 0, Strings.Left(NodeKey, p - 1), NodeKey)
            If p > 0 Then C.VariantIndex = CInt(Val(Mid(NodeKey, p + 2)))
            C.DeviceType = If(Left(NodeKey, 2) = "M_", eDeviceType.IOmodule, eDeviceType.LogicalDevice)
            Return C
        End Function
    End Class
End Namespace
