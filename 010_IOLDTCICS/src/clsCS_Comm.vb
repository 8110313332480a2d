Imports IOLDT_CI
Imports Fdt100
''' <summary>
''' Builds the request frames for device parameter access and runs the write-then-poll handshake
''' through ClsCSTCI. The bus category given to the constructor decides how the subslot byte is
''' encoded.
''' </summary>
Public Class clsCS_Comm
    Dim iBuscategory As CI.eBuscategory
    Dim inwork As Boolean = False
    ''' <summary>
    ''' Constructor for clsCS_Comm
    ''' </summary>
    Public Sub New(ByVal Buscategory As CI.eBuscategory)
        iBuscategory = Buscategory
    End Sub
    ''' <summary>
    ''' Reads parameter from connected field-device
    ''' </summary>
    ''' <param name="iTCI">Reference to TCIObject (<see cref="ClsCSTCI">ClsCSTCI</see>) for communication</param>
    ''' <param name="DeviceCommReference">Reference to instance of class <see cref="clsDevice">CS.clsDevice</see></param>
    ''' <param name="Slot">Device slot (2)</param>
    ''' <param name="SubSlot">Device subslot (1)</param>
    ''' <param name="Index">Parameter index (0x17)</param>
    ''' <param name="Subindex">Parameter subindex (0x00)</param>
    ''' <param name="Data">(out) Parameter value as array of bytes</param>
    ''' <returns>0000 or errorcode</returns>
    ''' <remarks>Processes the full handshake with slave device.
    ''' <para>In case of an sub-level error code (80c2) it tries the handshake again</para></remarks>
    Public Function ReadParameter(ByRef iTCI As ClsCSTCI, ByVal DeviceCommReference As String, ByVal Slot As Integer, ByVal SubSlot As Integer, ByVal Index As Integer, ByVal Subindex As Integer, ByRef Data() As Byte) As UInt16
        ' Catches a nested call, which can happen because the polling below pumps Windows
        ' messages. Finally clears the flag again on every way out, also when a read throws.
        If inwork Then System.Diagnostics.Debugger.Break()
        inwork = True
        Try
        Dim SendBytes(7) As Byte
        Dim Response() As Byte
        Dim Errc As Integer
        SendBytes(0) = &H8
        If iBuscategory = CI.eBuscategory.Profibus Then
            ' Profibus frames count the subslot from zero, so SubSlot 1 is sent as 0. SubSlot 0
            ' would overflow CByte.
            SendBytes(1) = CByte(SubSlot - 1)
            SendBytes(2) = &HFE
            SendBytes(3) = &H4A
        Else
            SendBytes(1) = CByte(SubSlot)
            SendBytes(2) = &HFE
            SendBytes(3) = &H4A
        End If
        ' ReadParameter sends 3 in this byte and WriteParameter sends 2.
        SendBytes(4) = 3
        ' Index goes big-endian into two bytes, e.g. 0x1234 gives 0x12 then 0x34. Values above
        ' 65535 overflow CByte.
        SendBytes(5) = CByte(Index \ 256)
        SendBytes(6) = CByte(Index Mod 256)
        SendBytes(7) = CByte(Subindex)
        Errc = iTCI.TCI_WriteReq(DeviceCommReference, Slot, SubSlot, 255, SendBytes, 0)
        'Check for 80c2 error condition
        If Errc = 182 Then
            Response = iTCI.TCI_ReadReq(DeviceCommReference, Slot, SubSlot, 255, Errc)
            Errc = iTCI.TCI_WriteReq(DeviceCommReference, Slot, SubSlot, 255, SendBytes, Errc)
        End If
        If Errc = 0 Then
            ' Up to 61 polls. A busy (&HC2) or failed (-1) read waits 100 ms, so the timeout comes
            ' after roughly 6 seconds.
            For counter = 0 To 60
                Response = iTCI.TCI_ReadReq(DeviceCommReference, Slot, SubSlot, 255, Errc)
                Select Case Errc
                    Case Is = &HC2, -1
                        Threading.Thread.Sleep(100)
                    Case Is = 0
                        Dim WaitForBytes As Boolean = False
                        If Not IsNothing(Response) Then
                            'Test for at least 8 bytes (3 sent plus 5 as XMLHeader)
                            If Response.Length >= 8 Then
                                ' Byte 4 of the reply selects the kind: 0 carries data, 1 is an
                                ' acknowledge that keeps the loop polling, and anything else is an
                                ' error.
                                If Response(4) = &H0 Then 'Read-Response
                                    ' The value starts after the 8-byte header. A 12-byte reply
                                    ' gives 4 data bytes and an 8-byte reply gives an empty array.
                                    ReDim Data(Response.Length - 8 - 1)
                                    Array.ConstrainedCopy(Response, 8, Data, 0, Response.Length - 8)
                                    Return &H0
                                ElseIf Response(4) = &H1 Then 'Read-request acknowledge
                                    WaitForBytes = True
                                    Threading.Thread.Sleep(100)
                                Else
                                    If Response.Length = 10 Then
                                        ' A 10-byte reply carries the device error code big-endian
                                        ' in bytes 8 and 9, e.g. 0x80, 0x11 gives &H8011.
                                        Dim rt As UInt16 = Response(8) * 256 + Response(9)
                                        Return rt 'ErrorCode from Slave-Device
                                    Else
                                        Dim rt As UInt16 = &HE123
                                        Return rt ' Error: No Response data
                                    End If
                                End If
                            End If
                        End If
                        ' Reached with no response, fewer than 8 bytes or an acknowledge. Only the
                        ' acknowledge keeps the loop polling.
                        If Not WaitForBytes Then
                            Return &H1000 ' Default reply error in case of missing response
                        End If
                    Case Else
                        If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
                        Threading.Thread.Sleep(100)
                End Select
            Next
            Return &H1100 'Timeout
        Else
            Return &HFFF0
        End If 'if write-request ok
        Finally
            inwork = False
        End Try
    End Function
    ''' <summary>
    ''' Writes parameter to connected field-device
    ''' </summary>
    ''' <param name="iTCI">Reference to TCIObject (<see cref="ClsCSTCI">ClsCSTCI</see>) for communication</param>
    ''' <param name="DeviceCommReference">Reference to instance of class <see cref="clsDevice">CS.clsDevice</see></param>
    ''' <param name="Slot">Device slot (2)</param>
    ''' <param name="SubSlot">Device subslot (1)</param>
    ''' <param name="Index">Parameter index (0x17)</param>
    ''' <param name="Subindex">Parameter subindex (0x00)</param>
    ''' <param name="Bytes">(ref) Parameter value as array of bytes</param>
    ''' <returns>0000 or errorcode</returns>
    ''' <remarks>Processes the full handshake with slave device
    ''' <para>In case of an sub-level error code (80c2) it tries the handshake again</para></remarks>
    Public Function WriteParameter(ByRef iTCI As ClsCSTCI, ByVal DeviceCommReference As String, ByVal Slot As Integer, ByVal SubSlot As Integer, ByVal Index As Integer, ByVal Subindex As Integer, ByVal Bytes() As Byte) As UInt16
        ' The 8-byte header is followed by the value, so 2 value bytes give a 10-byte frame.
        Dim SendBytes(7 + Bytes.Length) As Byte
        Dim Response() As Byte
        Dim Errc As Integer
        SendBytes(0) = &H8
        If iBuscategory = IOLDT_CI.CI.eBuscategory.Profibus Then
            SendBytes(1) = CByte(SubSlot - 1)
        Else SendBytes(1) = CByte(SubSlot)
        End If
        SendBytes(2) = &HFE
        SendBytes(3) = &H4A
        SendBytes(4) = 2
        SendBytes(5) = CByte(Index \ 256)
        SendBytes(6) = CByte(Index Mod 256)
        SendBytes(7) = CByte(Subindex)
        For ctr As Integer = 0 To Bytes.Length - 1
            SendBytes(8 + ctr) = Bytes(ctr)
        Next
        Errc = iTCI.TCI_WriteReq(DeviceCommReference, Slot, SubSlot, 255, SendBytes, 0)
        'Check for 80c2 error condition
        If Errc = 182 Then
            Response = iTCI.TCI_ReadReq(DeviceCommReference, Slot, SubSlot, 255, Errc)
            Errc = iTCI.TCI_WriteReq(DeviceCommReference, Slot, SubSlot, 255, SendBytes, Errc)
        End If
        If Errc = 0 Then
            ' 60 polls at 100 ms each. Unlike ReadParameter, a zero result with no response keeps
            ' polling, and any other unexpected result ends at once with &H1000.
            For counter = 1 To 60
                Response = iTCI.TCI_ReadReq(DeviceCommReference, Slot, SubSlot, 255, Errc)
                Select Case Errc
                    Case Is = &HC2, -1
                        Threading.Thread.Sleep(100)
                    Case Is = 0
                        If Not IsNothing(Response) Then
                            ' An 8-byte reply is the positive acknowledge. A 10-byte reply carries
                            ' the device error code in bytes 8 and 9.
                            If Response.Length = 8 Then
                                Return &H0
                            ElseIf Response.Length = 10 Then 'Check for ERROR-Response from Slave-Device
                                Dim rt As UInt16 = Response(8) * 256 + Response(9)
                                Return rt
                            Else
                                Return &H1000 'Default error
                            End If
                        Else
                            Threading.Thread.Sleep(100)
                        End If
                    Case Else
                        Return &H1000 'Default error
                End Select
            Next
            Return &H1000 'Default error
        Else
            Return &H1000 'Default error
        End If 'if write-request ok
    End Function
End Class
