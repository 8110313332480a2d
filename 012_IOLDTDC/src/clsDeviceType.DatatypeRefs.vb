Partial Public Class clsDeviceType

    ''' <summary>
    ''' Datatype given by reference: the datatype with that id in the device's or the standard
    ''' DatatypeCollection, read like an inline datatype.
    ''' </summary>
    Public Class clsDatatypeRef
        Inherits clsDatatype1

        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef DatatypeRef As clsIODD.s_DatatypeRef, ByVal defaultValue As String, _
                       ByRef recordItemInfo() As clsIODD.s_RecordItemInfo, ByRef conditionSubindex() As Integer, _
                       ByVal VarName As String, ByVal VarDescription As String, ByVal IsDirParOverlay As Boolean)
            MyBase.New(DeviceT, DeviceT.GetDataType(DatatypeRef.datatypeId), defaultValue, Nothing, recordItemInfo, conditionSubindex, _
                       Nothing, Nothing, Nothing, VarName, VarDescription, IsDirParOverlay)
        End Sub
    End Class

    ''' <summary>
    ''' Simple datatype of a record item or array element given by reference.
    ''' </summary>
    Public Class clsSimpleDatatypeRefT
        Inherits clsSimpleDatatype1

        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef DatatypeRef As clsIODD.s_DatatypeRef)
            MyBase.New(DeviceT, DeviceT.GetDataType(DatatypeRef.datatypeId), Nothing, Nothing, Nothing)
        End Sub
    End Class

End Class
