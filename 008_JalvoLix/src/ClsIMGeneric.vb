' Provides a DP master whose addressing comes from overridable hooks that subclasses replace.
' mySlot gives the slot of entry Port - 1 in IOL_Master_Ports, mySubSlot gives 1 and mycap gives
' 255. Process data are read from index 200 at that slot and subslot. A parameter call writes its
' request to the mycap index and polls it until the result is not 194. InitializeTopology must
' succeed first, because it stores the subnet used by every call.
Imports JalvoLix.ClsIIolinkCommunication

Public Class ClsIMGeneric
    Inherits ClsTopMaster

    Private myDPNet As ClsTopSubnetDP


    ''' <summary>
    ''' Load all Children
    ''' </summary>
    Public Overrides Function InitializeTopology(Name As String, ByRef T As clsProject, subnet As ClsTopSubnet, ByRef ActualDevice As clsProject.s_Device) As Boolean
        ' Every other method uses the stored subnet, so it is kept only on success.
        Dim res As Boolean = MyBase.InitializeTopology(Name, T, subnet, ActualDevice)
        If res Then
            myDPNet = subnet
        End If
        Return res
    End Function

    Public Overrides Function ReadProcessOutputs(Port As Integer, Pin As Integer) As Byte()
        Dim tempresult As Byte()
        Dim result As Byte() = Nothing
        Dim ErrResult As Integer
        ' Slot and subslot come from the hooks, so a subclass changes the address without changing
        ' this code.
        tempresult = myDPNet.DP_Read(Me, mySlot(Port), mySubSlot(Port), &HC8, ErrResult)

        If ErrResult = 0 Then

            ' Outputs follow the input block: with input length n, the output length sits at
            ' position n + 1.
            Dim temp As Integer = tempresult(0) + 1

            ' If there is no byte at n + 1, there is no output length, so Nothing is returned.
            If (tempresult.Length <= tempresult(0) + 1) Then
                Return Nothing
            End If

            ' The m output bytes end at temp + m. For example, n = 2 and m = 3 need at least 7
            ' bytes.
            If (tempresult.Length <= temp + tempresult(temp)) Then
                Return Nothing
            End If

            ' A zero output length yields 32 zero bytes, the same as a read error.
            If tempresult(temp) = 0 Then
                ReDim result(31)

                For i As Integer = 0 To 31
                    result(i) = &H0
                Next
            Else

                Dim Bytes(tempresult(temp) - 1) As Byte
                For i As Integer = 0 To tempresult(temp) - 1
                    Bytes(i) = tempresult(temp + i + 1)
                Next

                ' Decoded by GetModuleOutputs using the slot of IOL_Master_Ports(Port), not
                ' mySlot.
                result = GetModuleOutputs(Invokation.IOL_Master_Ports(Port).Pin4.SlotNumber, Bytes)

            End If

        Else
            ReDim result(31)

            For i As Integer = 0 To 31
                result(i) = &H0
            Next
        End If

        Return result
    End Function

    Public Overrides Function WriteProcessOutputs(Port As Integer, Bytes() As Byte) As Boolean
        ' Port indexes IOL_Master_Ports directly, as in ReadProcessOutputs.
        If (myDPNet.WriteProcessData(Me, Bytes, ModuleList(Invokation.IOL_Master_Ports(Port).Pin4.SlotNumber).OffsetOutputs)) Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function ReadProcessInputs(Port As Integer, Pin As Integer) As Byte()
        Dim PDIN As Byte()
        Dim result As Byte() = Nothing
        Dim ErrResult As Integer
        PDIN = myDPNet.DP_Read(Me, mySlot(Port), mySubSlot(Port), &HC8, ErrResult)

        If ErrResult = 0 Then

            ' A zero input length yields 32 zero bytes.
            If PDIN(0) = 0 Then
                ReDim result(31)

                For i As Integer = 0 To 31
                    result(i) = &H0
                Next
            Else
                Dim Bytes(PDIN(0) - 1) As Byte
                ' PDIN(n) must exist: with n = 4 the reply must hold at least 5 bytes.
                If (PDIN.Length <= PDIN(0)) Then
                    Return Nothing
                End If
                For i As Integer = 0 To PDIN(0) - 1
                    Bytes(i) = PDIN(i + 1)
                Next

                result = GetModuleInputs(Invokation.IOL_Master_Ports(Port).Pin4.SlotNumber, Bytes)

            End If

        Else

            ReDim result(31)

            For i As Integer = 0 To 31
                result(i) = &H0
            Next

        End If
        Return result
    End Function

    ''' <summary>
    ''' Overrides the portnumber due to the fact, that commport begins with 2
    ''' but the DP interface with 1
    ''' </summary>
    Public Overrides Function ReadParameter(Port As Integer, Index As Integer, Subindex As Integer) As Byte()
        Dim request() As Byte
        Dim tempresult As Byte()
        Dim ErrResult As Integer

        Port += 1
        ReDim request(7)
        request(0) = 8
        ' After the increment, mySlot reads entry Port - 1, which is the caller's own port. Port 2
        ' becomes 3 and resolves IOL_Master_Ports(2).
        request(1) = Port
        request(2) = 254
        ' Header bytes 2 and 3 are 254 and 74 here, against 250 and 0 in ClsBAL0x0B1A. Byte 4 is 3
        ' for a read and 2 for a write.
        request(3) = 74
        request(4) = 3
        request(5) = Index \ 256
        request(6) = Index Mod 256
        request(7) = Subindex

        LastComError = eIOL_Error.IOL_SUCCESS
        myDPNet.DP_Write(Me, mySlot(Port), mySubSlot(Port), mycap, request, ErrResult)
        If ErrResult = 182 Then
            'Some subnets interrupt the first message 
            'e.g. the the first read returns oc due to polling time
            'In this case the request will be repeated.
            myDPNet.DP_Read(Me, mySlot(Port), mySubSlot(Port), mycap, ErrResult)
            myDPNet.DP_Write(Me, mySlot(Port), mySubSlot(Port), mycap, request, ErrResult)
        End If

        If (ErrResult = 0) Then
            Dim valid As Boolean = False
            While Not valid
                request = myDPNet.DP_Read(Me, mySlot(Port), mySubSlot(Port), mycap, ErrResult)

                If (ErrResult = 194) Then
                Else
                    ' A successful poll that returns Nothing ends the call with Nothing.
                    If ((ErrResult = 0) And Not (IsNothing(request))) Then

                        ' Data are returned only when reply byte 4 is zero. Any other value falls
                        ' through to Nothing.
                        If request(4) = &H0 Then
                            ReDim tempresult(request.Length - 8 - 1)
                            For i As Integer = 8 To request.Length - 1
                                tempresult(i - 8) = request(i)
                            Next
                            Return tempresult
                        End If
                    Else
                        Return Nothing
                    End If
                    Return Nothing
                End If
            End While
        End If

        Return Nothing
    End Function

    Public Overrides Function WriteParameter(Port As Integer, Index As Integer, Subindex As Integer, Bytes() As Byte) As Boolean
        ' Overrides the portnumber due to the fact, that commport begins with 2
        ' but the DP interface with 1
        Port += 1
        ' Uses the same 8-byte header as ReadParameter, with 2 in byte 4, followed by the payload.
        Dim Frame(6 + Bytes.Length + 1) As Byte
        Frame(0) = 8
        Frame(1) = Port
        Frame(2) = 254
        Frame(3) = 74
        Frame(4) = 2
        Frame(5) = Index \ 256
        Frame(6) = Index Mod 256
        Frame(7) = Subindex
        For i As Integer = 0 To Bytes.Length - 1
            Frame(8 + i) = Bytes(i)
        Next
        Dim errr As Integer
        LastComError = eIOL_Error.IOL_SUCCESS
        myDPNet.DP_Write(Me, mySlot(Port), mySubSlot(Port), mycap, Frame, errr)
        If errr = 182 Then
            'Some subnets interrupt the first message 
            'e.g. the the first read returns oc due to polling time
            'In this case the request will be repeated.
            myDPNet.DP_Read(Me, mySlot(Port), mySubSlot(Port), mycap, errr)
            myDPNet.DP_Write(Me, mySlot(Port), mySubSlot(Port), mycap, Frame, errr)
        End If

        ' Returns True once a poll gives 0 and False on any other code except 194. The polled
        ' frame is not used.
        If (errr = 0) Then
            Dim valid As Boolean = False
            While Not valid
                Frame = myDPNet.DP_Read(Me, mySlot(Port), mySubSlot(Port), mycap, errr)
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
    ''' default, because not all children have a fixed slot subslot mapping
    ''' </summary>
    Public Overridable Function mySlot(Port As Integer) As Integer
        ' Parameter calls add 1 to Port first, so Port - 1 leads back to the entry of the caller's
        ' port.
        Return Invokation.IOL_Master_Ports(Port - 1).Pin4.SlotNumber
    End Function

    ''' <summary>
    ''' Default Implementation: by default 1
    ''' </summary>
    Public Overridable Function mySubSlot(Port As Integer) As Integer
        ' ClsIM_Valdalio_Cube20PN_0x25E overrides this with Port + 1.
        Return 1
    End Function

    ''' <summary>
    ''' Default Implementation: by default 255
    ''' </summary>
    Public Overridable Function mycap() As Integer
        Return &HFF
    End Function

    ''' <summary>
    ''' Forwards to the subnet with this object as owner and turns any non-zero result into Nothing.
    ''' The Cube67 Sub methods rely on this to fall back to zero bytes.
    ''' </summary>
    Public Function DP_Read(Slot As Integer, subslot As Integer, Index As Integer, ByRef ErrResult As Integer) As Byte()
        DP_Read = myDPNet.DP_Read(Me, Slot, subslot, Index, ErrResult)
        If (ErrResult = 0) Then
            Return DP_Read
        End If
        Return Nothing
    End Function
End Class
