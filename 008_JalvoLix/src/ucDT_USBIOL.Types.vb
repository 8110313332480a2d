' Declares private command, data-format and port-state enums, a structure holding a device's
' identity strings, and a nested event class whose CallEvent forwards a key-down call to the
' control instance it stores.
#Region "IMPORTS"
#End Region

Partial Public Class ucDT_USBIOL
   Inherits UserControl

#Region "PRIVATE ENUMS"
   Private Enum e_Commands
      None = 0
      ReadParameter = 1
      WriteParameter = 2
      SetProcessOutputs = 3
      ReadProcessOutputs = 4
      TraceOff = 5
      TraceOn = 6
   End Enum

   Private Enum e_DataFormat
      hex = 0
      dec = 1
      chr = 2
   End Enum

   Private Enum e_PortState
      Reset = 0
      IOLink = 1
      IOLinkWithoutWakeup = 2
      SIOin = 3
      SIOout = 4
   End Enum
#End Region

#Region "PRIVATE STRUCTS"
   Private Structure s_USBIOLDevice
      Public VendorID As String
      Public DeviceID As String
      Public Name As String
      Public Version As String
      Public SerialNumber As String
   End Structure
#End Region

   Partial Private Class CEventIOLP_KeyDown
      Inherits CEvent
      ''' <summary>
      ''' Must be assigned before CallEvent runs, or the call throws NullReferenceException.
      ''' </summary>
      Public Instance As ucDT_USBIOL
      Public Overrides Sub CallEvent()
         ' CType throws InvalidCastException unless e is a KeyEventArgs.
         Instance.IOLP_KeyDown1(s, CType(e, KeyEventArgs))
      End Sub
   End Class

End Class
