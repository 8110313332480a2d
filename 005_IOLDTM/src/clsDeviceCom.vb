' Wraps one master port for a device. Every request method forwards to vMCI with the port number
' vPort, which is fixed at construction, and passes the caller's completion delegate through
' unchanged. The port's connection state is kept on the master-port object vMP. IOL_GetCommState
' reads that state and, when it is offline, starts an asynchronous port-mode request whose reply
' IOL_GetCommState1 may use to update it. CommStateChanged writes a new state to vMP and hands it
' to the one delegate registered through IOL_RegisterCommStateChanged.
Imports IOLDT_IODI
Imports IOLDT_D
Imports IOLDT_CI

Public Class clsDeviceCom
    Implements Device_Comm_Interface
    Private vMCI As CI
    Private vCommRef As String
    Private vPort As UInt32
    Private vMP As Master_Interface.clsIOL_Master_Port
    ''' <summary>
    ''' Only one listener is kept, and each registration replaces the previous one.
    ''' </summary>
    Private D_CommStateChangedCon As Device_Comm_Interface.IOL_CommStateChangedCon

    Sub New( _
        ByRef MasterPort As Master_Interface.clsIOL_Master_Port, _
        ByRef MCI As CI, _
        ByVal CommRef As String, _
        ByVal port As UInt32)
        vMP = MasterPort
        vMCI = MCI
        vCommRef = CommRef
        vPort = port
    End Sub

    Public Sub AssignNewCommRef(ByVal CommRef As String) Implements Device_Comm_Interface.AssignNewCommRef

        vCommRef = CommRef

    End Sub

    ''' <summary>
    ''' Answers at once from the cached state. In the offline case it also starts a mode request, so
    ''' a change shows only on a later call or through the registered listener.
    ''' </summary>
    Public Function IOL_GetCommState() As CI.eDeviceConnected Implements Device_Comm_Interface.IOL_GetCommState
        If vMCI.IOL_IsConnected Then

            Select Case vMP.DeviceConnected
                Case CI.eDeviceConnected.online, CI.eDeviceConnected.tryToConnect, CI.eDeviceConnected.inComing
                    Return vMP.DeviceConnected

                Case CI.eDeviceConnected.offline
                    ' The reply arrives in IOL_GetCommState1. Offline is returned now, whatever
                    ' that reply later says.
                    vMCI.IOL_GetModeReq(vPort, AddressOf IOL_GetCommState1)
                    Return CI.eDeviceConnected.offline


                ' noBaudrate on the port is reported as offline. noBaudrate itself is returned
                ' only when the master is not connected at all.
                Case CI.eDeviceConnected.noBaudrate
                    Return CI.eDeviceConnected.offline
            End Select



        Else
            Return CI.eDeviceConnected.noBaudrate
        End If

    End Function

    ''' <summary>
    ''' Only an error-free reply whose state differs from vMP calls CommStateChanged, so repeated
    ''' offline replies raise no notification.
    ''' </summary>
    Private Sub IOL_GetCommState1(ByVal Port As UInt32, ByRef PortMode As CI.clsPortMode, ByRef err As CI.eError)
        If (err = CI.eError.NOERROR) AndAlso
            (vMP.DeviceConnected <> PortMode.DeviceConnected) Then

            vMP.DeviceConnected = PortMode.DeviceConnected

            CommStateChanged(vMP.DeviceConnected)
        End If

    End Sub

    Public Function IOL_RegisterCommStateChanged(ByVal d As Device_Comm_Interface.IOL_CommStateChangedCon) As CI.eError Implements Device_Comm_Interface.IOL_RegisterCommStateChanged
        'Note: Device_Comm_Interface.IOL_RegisterCommStateChanged is used by the DL only for DL application parameter

        D_CommStateChangedCon = d


    End Function

    ''' <summary>
    ''' vMP is updated before the listener runs, so a listener that calls IOL_GetCommState already
    ''' sees the new state. With no listener registered, only vMP changes.
    ''' </summary>
    Public Sub CommStateChanged(ByVal CommState As CI.eDeviceConnected) Implements Device_Comm_Interface.CommStateChanged

        vMP.DeviceConnected = CommState

        If Not IsNothing(D_CommStateChangedCon) Then
            D_CommStateChangedCon.Invoke(CommState)
        End If

    End Sub

    Public Function IOL_ReadReq( _
                                ByVal Index As Integer, _
                                ByVal subindex As Integer, _
                                ByVal d As CI.IOL_ReadCon) As CI.eError Implements Device_Comm_Interface.IOL_ReadReq

        ' Read and write requests add only vPort. Index, subindex, data and the delegate go to
        ' vMCI unchanged.
        vMCI.IOL_ReadReq(vPort, Index, subindex, d)

    End Function

    Public Function IOL_WriteReq( _
                                ByVal Index As Integer, _
                                ByVal subindex As Integer, _
                                ByRef data() As Byte, _
                                ByVal d As CI.IOL_WriteCon) As CI.eError Implements Device_Comm_Interface.IOL_WriteReq


        vMCI.IOL_WriteReq(vPort, Index, subindex, data, d)

    End Function

    Public Function IOL_ReadProcessDataInputsReq( _
                                                ByVal d As CI.IOL_ReadProcessDataInputsCon) _
                                            As CI.eError Implements Device_Comm_Interface.IOL_ReadProcessDataInputsReq

        vMCI.IOL_ReadProcessDataInputsReq(vPort, d)
    End Function

    Public Function IOL_ReadProcessDataOutputsReq( _
                                                ByVal d As CI.IOL_ReadProcessDataOutputsCon) _
                                            As CI.eError Implements Device_Comm_Interface.IOL_ReadProcessDataOutputsReq

        vMCI.IOL_ReadProcessDataOutputsReq(vPort, d)
    End Function

    Public Function IOL_WriteProcessDataOutputsReq( _
                                                ByRef ProcessData() As Byte, _
                                                ByVal d As CI.IOL_WriteProcessDataOutputsCon) _
                                            As CI.eError Implements Device_Comm_Interface.IOL_WriteProcessDataOutputsReq

        vMCI.IOL_WriteProcessDataOutputsReq(vPort, ProcessData, d)

    End Function

    Public Sub IOL_SetCommandReq( _
                    ByVal Command As CI.eCommand, _
                    ByVal CycleTime As System.UInt32, _
                    ByVal d As CI.IOL_SetCommandCon) Implements Device_Comm_Interface.IOL_SetCommandReq

        vMCI.IOL_SetCommandReq(vPort, Command, CycleTime, d)

    End Sub
End Class
