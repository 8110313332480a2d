''' <summary>
''' Behaves exactly as ClsIM_Valdalio_Cube67_0xB8F, including piggy-back communication and slot capacity
''' 255.
''' </summary>
Public Class ClsVALDALIO0x0B3D
    Inherits ClsIM_Valdalio_Cube67_0xB8F
End Class
