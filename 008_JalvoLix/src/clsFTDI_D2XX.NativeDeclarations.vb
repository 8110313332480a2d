Partial Public Class clsFTDI_D2XX
#Region "FTDI D2XX declarations"
    ' FTDI's D2XX driver library (ftd2xx.dll on Windows, libftd2xx.so elsewhere). Every function
    ' returns FT_STATUS, 0 = FT_OK. A handle (FT_HANDLE) is a pointer, IntPtr, as is the index that
    ' FT_ListDevices takes in its first argument.
    Private Const FTD2XX As String = "ftd2xx"

    ' FT_ListDevices flags
    Public Const FT_LIST_NUMBER_ONLY As Integer = &H80000000
    Public Const FT_LIST_BY_INDEX As Integer = &H40000000
    Public Const FT_LIST_ALL As Integer = &H20000000
    ' FT_OpenEx flags
    Public Const FT_OPEN_BY_SERIAL_NUMBER As Integer = 1
    Public Const FT_OPEN_BY_DESCRIPTION As Integer = 2
    ' FT_Purge mask
    Public Const FT_PURGE_RX As Integer = 1
    Public Const FT_PURGE_TX As Integer = 2

    <DllImport(FTD2XX, EntryPoint:="FT_ListDevices")>
    Private Shared Function FT_GetNumberOfDevices(ByRef NumDevs As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal Unused As String, ByVal Flags As Integer) As Integer
    End Function
    <DllImport(FTD2XX, EntryPoint:="FT_ListDevices")>
    Private Shared Function FT_GetDeviceString(ByVal DeviceIndex As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Buffer As String, ByVal Flags As Integer) As Integer
    End Function
    <DllImport(FTD2XX, EntryPoint:="FT_Open")>
    Private Shared Function FT_OpenByIndex(ByVal DeviceIndex As Integer, ByRef FT_Handle As IntPtr) As Integer
    End Function
    <DllImport(FTD2XX, EntryPoint:="FT_OpenEx")>
    Private Shared Function FT_OpenByDescription(<MarshalAs(UnmanagedType.LPStr)> ByVal Arg As String, ByVal Flags As Integer, ByRef FT_Handle As IntPtr) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_Close(ByVal FT_Handle As IntPtr) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_ResetDevice(ByVal FT_Handle As IntPtr) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_Purge(ByVal FT_Handle As IntPtr, ByVal Mask As Integer) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_SetBaudRate(ByVal FT_Handle As IntPtr, ByVal BaudRate As Integer) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_SetDataCharacteristics(ByVal FT_Handle As IntPtr, ByVal WordLength As Byte, ByVal StopBits As Byte, ByVal Parity As Byte) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_SetFlowControl(ByVal FT_Handle As IntPtr, ByVal FlowControl As Short, ByVal XonChar As Byte, ByVal XoffChar As Byte) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_SetRts(ByVal FT_Handle As IntPtr) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_SetDtr(ByVal FT_Handle As IntPtr) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_GetModemStatus(ByVal FT_Handle As IntPtr, ByRef ModemStatus As Integer) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_GetQueueStatus(ByVal FT_Handle As IntPtr, ByRef AmountInRxQueue As Integer) As Integer
    End Function
    <DllImport(FTD2XX)>
    Private Shared Function FT_SetTimeouts(ByVal FT_Handle As IntPtr, ByVal ReadTimeout As Integer, ByVal WriteTimeout As Integer) As Integer
    End Function
    <DllImport(FTD2XX, EntryPoint:="FT_Write")>
    Private Shared Function FT_Write_Bytes(ByVal FT_Handle As IntPtr, ByRef Buffer As Byte, ByVal BytesToWrite As Integer, ByRef BytesWritten As Integer) As Integer
    End Function
    <DllImport(FTD2XX, EntryPoint:="FT_Read")>
    Private Shared Function FT_Read_Bytes(ByVal FT_Handle As IntPtr, ByRef Buffer As Byte, ByVal BytesToRead As Integer, ByRef BytesReturned As Integer) As Integer
    End Function
#End Region
End Class
