Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The toolbar and state images of the device window (blank placeholders in Resources\Blank.png).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("IOLDT_Main.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property CheckParameter() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("CheckParameter"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Device_Comm() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Device_Comm"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Device_Comm_Err() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Device_Comm_Err"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Device_Comm_Offline() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Device_Comm_Offline"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Device_Comm_Preoperate() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Device_Comm_Preoperate"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Device_Comm_WrongDevice() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Device_Comm_WrongDevice"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Download() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Download"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ReadDynamic() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ReadDynamic"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ReadDynamic_ON() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ReadDynamic_ON"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Upload() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Upload"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property WriteBlock() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("WriteBlock"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
