Partial Public Class clsDeviceType

End Class
