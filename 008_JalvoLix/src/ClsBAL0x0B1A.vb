' Reads and writes parameters and process data of a master over a DP subnet, always at slot 0,
' subslot 1. A parameter call writes a request to index 255 and then polls that index until the
' result code is not 194. Process data come from one read of index 200. Outputs are written at the
' owning module's output offset. InitializeTopology must succeed first, because it stores the
' subnet that every other method uses.
Imports JalvoLix.ClsIIolinkCommunication

Public Class ClsBAL0x0B1A
    Inherits ClsTopMaster

    Private myDPNet As ClsTopSubnetDP

    ''' <summary>
    ''' Returns the reply bytes after the 8-byte header, or Nothing when the write or a poll fails.
    ''' LastComError is set to success before any result is checked.
    ''' </summary>
    Public Overrides Function ReadParameter(Port As Integer, Index As Integer, Subindex As Integer) As Byte()
        Dim request() As Byte
        Dim tempresult As Byte()
        Dim ErrResult As Integer

        ReDim request(7)
        request(0) = 8
        request(1) = Port
        request(2) = 250
        request(3) = 0
        request(4) = 3
        ' Index is sent high byte first, so Index 300 gives 1 and 44. Byte 4 is 3 here and 2 in
        ' WriteParameter.
        request(5) = Index \ 256
        request(6) = Index Mod 256
        request(7) = Subindex

        ' Arguments are slot 0, subslot 1 and index 255.
        myDPNet.DP_Write(Me, 0, 1, 255, request, ErrResult)
        If ErrResult = 182 Then
            'Some subnets interrupt the first message 
            'e.g. the the first read returns oc due to polling time
            'In this case the request will be repeated.
            myDPNet.DP_Read(Me, 0, 1, 255, ErrResult)
            myDPNet.DP_Write(Me, 0, 1, 255, request, ErrResult)
        End If
        LastComError = eIOL_Error.IOL_SUCCESS
        If (ErrResult = 0) Then

            Dim valid As Boolean = False
            ' valid is never changed, so the loop ends only through a Return. A result of 194
            ' makes it poll again.
            While Not valid
                request = myDPNet.DP_Read(Me, 0, 1, 255, ErrResult)

                If (ErrResult = 194) Then
                Else
                    If (ErrResult = 0) Then
                        ' Drops the first 8 reply bytes: a 12-byte reply gives 4 data bytes, and
                        ' an 8-byte reply gives an empty array.
                        ReDim tempresult(request.Length - 8 - 1)
                        For i As Integer = 8 To request.Length - 1
                            tempresult(i - 8) = request(i)
                        Next
                        Return tempresult
                    Else
                        Return Nothing
                    End If

                End If
            End While
        End If
        Return Nothing
    End Function

  
    Public Overrides Function InitializeTopology(Name As String, ByRef T As clsProject, subnet As ClsTopSubnet, ByRef ActualDevice As clsProject.s_Device) As Boolean
        ' The subnet is stored only when the base set-up succeeds.
        Dim res As Boolean = MyBase.InitializeTopology(Name, T, subnet, ActualDevice)
        If res Then
            myDPNet = subnet
        End If
        Return res
    End Function

    Public Overrides Function ReadProcessInputs(Port As Integer, Pin As Integer) As Byte()
        Dim tempresult As Byte()
        Dim result As Byte() = Nothing
        Dim ErrResult As Integer
        ' Record 200 starts with the input length n, followed by n input bytes.
        tempresult = myDPNet.DP_Read(Me, 0, 1, 200, ErrResult)
        If ErrResult = 0 Then
            Dim Bytes(tempresult(0) - 1) As Byte
            For i As Integer = 0 To tempresult(0) - 1
                Bytes(i) = tempresult(i + 1)
            Next

            ' The slot of the port's Pin4 entry tells GetModuleInputs which module the bytes
            ' belong to.
            result = GetModuleInputs(Invokation.IOL_Master_Ports(Port).Pin4.SlotNumber, Bytes)
        Else

            ' Any read error yields 32 zero bytes rather than Nothing.
            ReDim result(31)

            For i As Integer = 0 To 31
                result(i) = &H0
            Next
        End If
        Return result
    End Function

    Public Overrides Function ReadProcessOutputs(Port As Integer, Pin As Integer) As Byte()
        Dim tempresult As Byte()
        Dim result As Byte() = Nothing
        Dim ErrResult As Integer

        tempresult = myDPNet.DP_Read(Me, 0, 1, 200, ErrResult)
        If ErrResult = 0 Then
            ' The output block follows the inputs. For [2, a, b, 3, x, y, z], temp is 3, the
            ' output length is 3 and the bytes are x, y, z.
            Dim temp As Integer = tempresult(0) + 1
            Dim Bytes(tempresult(temp) - 1) As Byte
            For i As Integer = 0 To tempresult(temp) - 1
                Bytes(i) = tempresult(temp + i + 1)
            Next
            result = GetModuleInputs(Invokation.IOL_Master_Ports(Port).Pin4.SlotNumber, Bytes)

        Else

            ReDim result(31)
            For i As Integer = 0 To 31
                result(i) = &H0
            Next

        End If
        Return result
    End Function

    Public Overrides Function WriteParameter(Port As Integer, Index As Integer, Subindex As Integer, Bytes() As Byte) As Boolean
        ' An upper bound of 7 + Bytes.Length holds the 8 header bytes plus the payload.
        Dim Frame(6 + Bytes.Length + 1) As Byte
        Frame(0) = 8
        Frame(1) = Port
        Frame(2) = 250
        Frame(3) = 0
        Frame(4) = 2
        Frame(5) = Index \ 256
        Frame(6) = Index Mod 256
        Frame(7) = Subindex
        For i As Integer = 0 To Bytes.Length - 1
            Frame(8 + i) = Bytes(i)
        Next
        Dim errr As Integer
        LastComError = eIOL_Error.IOL_SUCCESS
        myDPNet.DP_Write(Me, 0, 1, 255, Frame, errr)

        ' Same retry as in ReadParameter: after 182, one read and then one more write.
        If errr = 182 Then
            myDPNet.DP_Read(Me, 0, 1, 255, errr)
            myDPNet.DP_Write(Me, 0, 1, 255, Frame, errr)
        End If

        ' Returns True once a poll gives 0 and False on any other code except 194. The polled data
        ' are not used.
        If (errr = 0) Then

            Dim valid As Boolean = False
            While Not valid
                Frame = myDPNet.DP_Read(Me, 0, 1, 255, errr)
                If (errr = 194) Then
                Else
                    If (errr = 0) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End While

        End If

        Return False

    End Function

    ''' <summary>
    ''' Passes through the subnet's result of writing at the output offset of the module in the
    ''' port's Pin4 slot.
    ''' </summary>
    Public Overrides Function WriteProcessOutputs(Port As Integer, Bytes() As Byte) As Boolean
        If (myDPNet.WriteProcessData(Me, Bytes, ModuleList(Invokation.IOL_Master_Ports(Port).Pin4.SlotNumber).OffsetOutputs)) Then
            Return True
        End If
        Return False

    End Function
End Class
