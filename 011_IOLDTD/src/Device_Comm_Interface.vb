' Declares the layer a device talks through: reads and writes by index and subindex, access to
' process data inputs and outputs, and a command with a cycle time. Each request takes a callback
' delegate of a CI type, and all but IOL_SetCommandReq return a CI.eError.
' IOL_RegisterCommStateChanged registers the delegate for connection-state changes.
Imports IOLDT_CI

Public Interface Device_Comm_Interface

    'This interface declaration contains the communication layer interface, to communicate with devices or the infrastructure

    Function IOL_GetCommState() As CI.eDeviceConnected

    Delegate Sub IOL_CommStateChangedCon(ByVal DeviceConnected As CI.eDeviceConnected)
    Function IOL_RegisterCommStateChanged(d As IOL_CommStateChangedCon) As CI.eError
    Sub CommStateChanged(ByVal DeviceConnected As CI.eDeviceConnected)
    Function IOL_ReadReq(Index As Integer,
                         subindex As Integer,
                         d As CI.IOL_ReadCon) As CI.eError

    ''' <summary>
    ''' data is passed ByRef, so an implementation may replace the caller's array.
    ''' </summary>
    Function IOL_WriteReq(Index As Integer,
                          subindex As Integer,
                          ByRef data() As Byte,
                          d As CI.IOL_WriteCon) As CI.eError

    Function IOL_ReadProcessDataInputsReq(d As CI.IOL_ReadProcessDataInputsCon) As CI.eError

    Function IOL_ReadProcessDataOutputsReq(d As CI.IOL_ReadProcessDataOutputsCon) As CI.eError

    Function IOL_WriteProcessDataOutputsReq(ByRef ProcessData() As Byte,
                                            d As CI.IOL_WriteProcessDataOutputsCon) As CI.eError

    Sub IOL_SetCommandReq(Command As CI.eCommand,
                          CycleTime As UInteger,
                          d As CI.IOL_SetCommandCon)

    Sub AssignNewCommRef(CommRef As String)
End Interface
