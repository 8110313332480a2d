Namespace My.Resources

    ''' <summary>
    ''' The images of modCommNetProfile (blank placeholders) in IOLDT_C.Resources.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("IOLDT_C.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property _Interface() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_Interface", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Catalog() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Catalog", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property None() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("None", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SIO() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("SIO", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property empty() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("empty", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IOLINK() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IOLINK", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IOLINK_Safety() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IOLINK_Safety", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IOLINK_Wireless() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IOLINK_Wireless", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IOLINK_FB() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IOLINK_FB", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PROFINET() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PROFINET", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PROFIBUS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PROFIBUS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property USB() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("USB", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property EtherNetIP() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("EtherNetIP", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property EtherCAT() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("EtherCAT", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IndustrialEthernet() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IndustrialEthernet", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tech_RFID() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Tech_RFID", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tech_BTL() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Tech_BTL", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tech_VISION() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Tech_VISION", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NoBitmap() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("NoBitmap", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property EtherCAT_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("EtherCAT_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property EtherNetIP_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("EtherNetIP_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IndustrialEthernet_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IndustrialEthernet_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PROFIBUS_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PROFIBUS_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PROFINET_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PROFINET_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property USB_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("USB_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IOLINK_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IOLINK_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IOLINK_FB_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IOLINK_FB_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IOLINK_Safety_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IOLINK_Safety_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IOLINK_Wireless_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IOLINK_Wireless_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tech_BTL_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Tech_BTL_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tech_RFID_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Tech_RFID_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tech_VISION_PIC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Tech_VISION_PIC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
