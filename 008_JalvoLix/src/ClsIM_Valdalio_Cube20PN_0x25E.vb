Public Class ClsIM_Valdalio_Cube20PN_0x25E
    Inherits ClsIM_Valdalio_Cube67_0xB8F

    ''' <summary>
    ''' Slot capacity of a device
    ''' </summary>
    Public Overrides Function mycap() As Integer

        ' Same capacity as the Cube67 base class.
        Return &HFF
    End Function

    ''' <summary>
    ''' Port to IL port
    ''' </summary>
    Public Overrides Function mySubSlot(Port As Integer) As Integer
        ' Port 1 maps to subslot 2.
        Return Port + 1
    End Function

    ''' <summary>
    ''' Passed to each submodule as PB_Net.
    ''' </summary>
    Public Overrides Function isPB() As Boolean
        Return False
    End Function
End Class
