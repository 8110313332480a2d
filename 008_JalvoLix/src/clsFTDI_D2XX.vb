Public Class clsFTDI_D2XX
    'Class wrapper for basic commands to FTDI USB device
    'USB chip used: FT232BM

    '------------------------------------------------------------------------------------------------------------------------------------------------
    'FTDI Class library wrapper methods...
    '------------------------------------------------------------------------------------------------------------------------------------------------
    Function GetFTDeviceCount() As Integer
        'FTDI DLL: FT_ListDevices
        'Get number of attached ftdi devices.
        'Returns -1 if unable to complete operation
        'Returns number of attached FTDI devices if successful
        Dim iCount As Integer
        Dim sNull As String

        Try
            ' A one-character null string is passed because the driver call expects a buffer
            ' argument here.
            sNull = Chr(0)
            ' A nonzero driver status and any exception both give -1. A count of 0 means no device
            ' was found, not a failure.
            If FT_GetNumberOfDevices(iCount, sNull, &H80000000) <> 0 Then Return -1
        Catch
            Return -1
        End Try

        Return iCount
    End Function
    Function GetFTDeviceSerialNumber(ByVal DeviceIndex As Integer) As String
        'Get serial number of device at device index (base zero)
        'Returns serial number of device if successful
        'Returns "" if unable to complete operation
        Dim strSerialNumber As String
        ' The driver writes into this preallocated 16-character buffer. The result is cut at the
        ' first null character, so the driver must terminate the string.
        strSerialNumber = Space(16)
        If FT_GetDeviceString(New IntPtr(DeviceIndex), strSerialNumber, FT_LIST_BY_INDEX Or FT_OPEN_BY_SERIAL_NUMBER) <> 0 Then Return ""
        Return Left(strSerialNumber, InStr(1, strSerialNumber, Chr(0)) - 1)
    End Function
    Function GetFTDeviceDescription(ByVal DeviceIndex As Integer) As String
        'Get device description of device at device index (base zero)
        'Returns device description if successful
        'Returns "" if unable to complete operation
        Dim strDescription As String
        ' Same pattern as the serial number, with a 64-character buffer.
        strDescription = Space(64)
        If FT_GetDeviceString(New IntPtr(DeviceIndex), strDescription, FT_LIST_BY_INDEX Or FT_OPEN_BY_DESCRIPTION) <> 0 Then Return ""
        Return Left(strDescription, InStr(1, strDescription, Chr(0)) - 1)
    End Function
    Function Open_USB_Device_By_Index(ByVal DeviceIndex As Integer) As IntPtr
        'Open comm with USB device at attached at device index (base zero)
        'Returns device handle if able to complete operation
        'Use device handle to communicate with device.
        'Returns -1 if unable to complete operation.
        Dim FT_Handle As IntPtr
        ' Only a nonzero driver status counts as failure. Any other result is returned as the
        ' handle.
        If FT_OpenByIndex(DeviceIndex, FT_Handle) <> 0 Then Return New IntPtr(-1)
        Return FT_Handle
    End Function
    Function Open_USB_Device_By_Serial_Number(ByVal SerialNumber As String) As IntPtr
        'Open comm with USB device at attached at device Serial Number
        'Returns device handle if able to complete operation
        'Use device handle to communicate with device.
        'Returns -1 if unable to complete operation.
        Dim FT_Handle As IntPtr
        ' The same driver call opens by serial number or by description. The flag decides which
        ' field is matched.
        If FT_OpenByDescription(SerialNumber, FT_OPEN_BY_SERIAL_NUMBER, FT_Handle) <> 0 Then Return New IntPtr(-1)
        Return FT_Handle
    End Function
    Function Open_USB_Device_By_Description(ByVal Description As String) As IntPtr
        'Open comm with USB device at attached at device Description
        'Returns device handle if able to complete operation
        'Use device handle to communicate with device.
        'Returns -1 if unable to complete operation.
        Dim FT_Handle As IntPtr
        If FT_OpenByDescription(Description, FT_OPEN_BY_DESCRIPTION, FT_Handle) <> 0 Then Return New IntPtr(-1)
        Return FT_Handle
    End Function

    Function Close_USB_Device(ByVal FT_Handle As IntPtr) As Boolean
        'Close the USB device
        'Returns false if unable to complete operation
        'Returns true if successful
        If FT_Close(FT_Handle) <> 0 Then Return False
        Return True
    End Function
    Function Reset_USB_Device(ByVal FT_Handle As IntPtr) As Boolean
        'Reset the USB device
        'Returns false if unable to complete operation
        'Returns true if successful
        If FT_ResetDevice(FT_Handle) <> 0 Then Return False
        Return True
    End Function
    Function Purge_USB_Device(ByVal FT_Handle As IntPtr) As Boolean
        'Purge the USB receive and transmit data buffers
        'Returns false if unable to complete operation
        'Returns true if successful
        If FT_Purge(FT_Handle, FT_PURGE_RX Or FT_PURGE_TX) <> 0 Then Return False
        Return True
    End Function
    Function Set_USB_Device_Characteristics(ByVal FT_Handle As IntPtr, ByVal FT_Current_Baud As Integer, ByVal FT_Current_DataBits As Byte, ByVal FT_Current_StopBits As Byte, ByVal FT_Current_Parity As Byte, ByVal FT_Current_FlowControl As Integer, ByVal FT_Current_XOn_Char As Byte, ByVal FT_Current_XOff_Char As Byte) As Boolean
        'Set serial USB characteristics
        'Returns false if unable to complete operation
        'Returns true if successful
        If FT_SetBaudRate(FT_Handle, FT_Current_Baud) <> 0 Then Return False
        If FT_SetDataCharacteristics(FT_Handle, FT_Current_DataBits, FT_Current_StopBits, FT_Current_Parity) <> 0 Then Return False
        If FT_SetFlowControl(FT_Handle, FT_Current_FlowControl, FT_Current_XOn_Char, FT_Current_XOff_Char) <> 0 Then Return False
        If FT_SetRts(FT_Handle) <> 0 Then Return False
        If FT_SetDtr(FT_Handle) <> 0 Then Return False
        Return True
    End Function
    Function Get_USB_Device_Modem_Status(ByVal FT_Handle As IntPtr) As Integer
        'Get the USB device modem status
        'Returns -1 if unable to complete operation
        'Othewise returns non-negative value
        Dim status As Integer
        If FT_GetModemStatus(FT_Handle, status) <> 0 Then Return -1
        Return status
    End Function
    Function Get_USB_Device_Queue_Status(ByVal FT_Handle As IntPtr) As Integer
        'Get the USB device recieve buffer queue status
        'Returns -1 if unable to complete operation
        'Othewise returns number of bytes in receive buffer
        Dim amountInRxQueue As Integer
        If FT_GetQueueStatus(FT_Handle, amountInRxQueue) <> 0 Then Return -1
        Return amountInRxQueue
    End Function
    Function Set_USB_Device_Timeouts(ByVal FT_Handle As IntPtr, ByVal ReadTimeOut As Integer, ByVal WriteTimeout As Integer) As Integer
        'Set the USB driver to return from read or write in the given number of milliseconds
        'Returns -1 if unable to complete operation
        'Othewise returns non-negative value
        If FT_SetTimeouts(FT_Handle, ReadTimeOut, WriteTimeout) <> 0 Then Return -1
        Return 0
    End Function
    Function Write_Data_Bytes(ByVal FT_Handle As IntPtr, ByRef Bytes() As Byte) As Integer
        'Write data from the given array to the given file handle
        'Returns -1 if unable to complete operation
        'Othewise returns number of bytes written
        Dim bytesWritten As Integer
		' Bytes(0) is passed so the driver reads from the start of the array, and the whole array
		' length is sent. An empty array throws before the call, and Nothing throws as well. The
		' count written can be less than the array length.
		If FT_Write_Bytes(FT_Handle, Bytes(0), Bytes.Length, bytesWritten) <> 0 Then Return -1
        Return bytesWritten
    End Function
	Function Read_Data_Bytes(ByVal FT_Handle As IntPtr, ByRef Bytes() As Byte, ByVal Offset As Integer, ByVal Read_Count As Integer) As Integer
        'Read data into given array from given file handle, reading maximum of numberOfBytesToRead
        'Returns -1 if unable to complete operation
        'Othewise returns number of bytes read
        Dim bytesRead As Integer
        ' The driver fills the array starting at Bytes(Offset), so Offset + Read_Count must not
        ' exceed the array length. The returned count, not Read_Count, tells how many bytes were
        ' filled.
        If FT_Read_Bytes(FT_Handle, Bytes(Offset), Read_Count, bytesRead) <> 0 Then Return -1
        Return bytesRead
    End Function


#Region "USB Device Structures"
    ''' <summary>
    ''' Field order and field widths set this structure's memory layout. Reordering fields or
    ''' changing a type changes that layout.
    ''' </summary>
    Structure s_FT_PROGRAM_DATA
        Dim Signature1 As Integer
        Dim Signature2 As Integer
        Dim Version As Integer                 '2=High Speed device
        Dim VendorID As Short
        Dim ProductID As Short
        Dim Manufacturer As Integer
        Dim ManufacturerID As Integer
        Dim Description As Integer
        Dim SerialNumber As Integer
        Dim MaxPower As Short
        Dim PnP As Short
        Dim SelfPowered As Short
        Dim RemoteWakeup As Short
        Dim Rev4 As Byte
        Dim IsoIn As Byte
        Dim IsoOut As Byte
        Dim PullDownEnable As Byte
        Dim SerNumEnable As Byte
        Dim USBVersionEnable As Byte
        Dim USBVersion As Short

        'FT2232D Extensions (Optional)
        Dim Rev5 As Byte
        Dim IsoInA As Byte
        Dim IsoInB As Byte
        Dim IsoOutA As Byte
        Dim IsoOutB As Byte
        Dim PullDownEnable5 As Byte
        Dim SerNumEnable5 As Byte
        Dim USBVersionEnable5 As Byte
        Dim USBVersion5 As Short
        Dim AIsHighCurrent As Byte
        Dim BIsHighCurrent As Byte
        Dim IFAIsFifo As Byte
        Dim IFAIsFifoTar As Byte
        Dim IFAIsFastSer As Byte
        Dim AIsVCP As Byte
        Dim IFBIsFifo As Byte
        Dim IFBIsFifoTar As Byte
        Dim IFBIsFastSer As Byte
        Dim BIsVCP As Byte
    End Structure
#End Region

End Class
