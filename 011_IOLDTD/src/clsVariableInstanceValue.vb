' Keeps the current value of one device variable as an array of item slots and converts it to and
' from the device's byte form. A simple datatype gets one slot with subindex 0; a record or array
' gets slot 0 for the whole plus one slot per record item, in RecordItem order. Reading the whole
' value packs each item's bytes at its bit offset into one buffer, and writing it cuts each item's
' bit field out of the incoming bytes and hands it to that item. Clear and
' ResetValueToFactorySettings copy from another instance built for the same variable, matching
' slots by position.
Partial Public Class clsVariableInstanceValue
    Private vInstanceItemValue() As clsVariableInstanceItemValue
    Private vVar As IOLDT_DC.clsDeviceType.clsVariable
    Friend Sub New(ByRef var As IOLDT_DC.clsDeviceType.clsVariable)
        Dim i As Integer
        Dim DT As IOLDT_DC.clsDeviceType.clsSimpleDatatype

        vVar = var
        Select Case var.Datatype.ComplexDataTypeT

            Case IOLDT_DC.clsDeviceType.eComplexDataType.RecordT, IOLDT_DC.clsDeviceType.eComplexDataType.ArrayT

                ' ReDim takes the upper bound, so n record items give n + 1 slots; slot 0 has no
                ' datatype and only carries state for the whole record or array.
                ReDim vInstanceItemValue(var.Datatype.RecordItem.Length)
                DT = Nothing
                vInstanceItemValue(0) = New clsVariableInstanceItemValue(DT, 0, var.index)
                For i = 0 To var.Datatype.RecordItem.Length - 1
                    DT = var.Datatype.RecordItem(i).SimpleDatatype
                    vInstanceItemValue(i + 1) = New clsVariableInstanceItemValue(DT, var.Datatype.RecordItem(i).subindex, var.index)
                Next
            Case IOLDT_DC.clsDeviceType.eComplexDataType.SimpleDataTypeT
                ReDim vInstanceItemValue(0)
                DT = var.Datatype.SimpleDataType
                vInstanceItemValue(0) = New clsVariableInstanceItemValue(DT, 0, var.index)

            Case Else
                ' Other complex types (a device without that process data) get no slots.
                ReDim vInstanceItemValue(-1)
        End Select
    End Sub

    ''' <summary>
    ''' A linear search by subindex: slot 0 answers subindex 0, and an unknown subindex returns
    ''' Nothing.
    ''' </summary>
    Default Public ReadOnly Property InstanceItemValue(ByVal subindex As Integer) As clsVariableInstanceItemValue
        Get
            Dim i As Integer
            For i = 0 To vInstanceItemValue.Length - 1
                If vInstanceItemValue(i).subindex = subindex Then
                    Return vInstanceItemValue(i)
                End If
            Next
            Return Nothing
        End Get
    End Property


    Public ReadOnly Property GetInstanceBytes() As Byte()
        Get

            Return ReadBytesFromVar()

        End Get
    End Property

    Public Function PutInstanceBytes(ByRef data() As Byte) As Datatype_Interface.eDataReadError

        Return WriteBytesToVar(data)

    End Function

    Friend ReadOnly Property InstanceItemValues() As clsVariableInstanceItemValue()
        Get
            Return vInstanceItemValue
        End Get
    End Property
    Friend Sub Clear(ByRef DefaultValue As clsVariableInstanceValue)
        Dim i As Integer
        ' Slots are matched by position, so DefaultValue needs at least as many slots; a default
        ' slot in any state other than initial, empty or database leaves this slot unchanged.
        For i = 0 To InstanceItemValues.Length - 1
            Select Case DefaultValue.InstanceItemValues(i).State
                Case e_VariableState.initial
                    InstanceItemValues(i).Value = DefaultValue.InstanceItemValues(i).Value
                    InstanceItemValues(i).State = e_VariableState.initial
                Case e_VariableState.empty
                    InstanceItemValues(i).Value = Nothing
                    InstanceItemValues(i).State = e_VariableState.empty
                Case e_VariableState.database
                    InstanceItemValues(i).Value = Nothing
                    InstanceItemValues(i).State = e_VariableState.database
            End Select
        Next
    End Sub
    Public Sub ResetValueToFactorySettings(ByRef DefaultValue As clsVariableInstanceValue)
        Dim i As Integer
        For i = 0 To InstanceItemValues.Length - 1
            ' And binds tighter than Or, so this reads (i = 0 And one slot) Or i > 0: slot 0 is
            ' reset only for a simple value, and a record's slot 0, which has no handler for
            ' GetInitial, is skipped.
            If i = 0 And InstanceItemValues.Length = 1 Or i > 0 Then
                If DefaultValue.InstanceItemValues(i).State = e_VariableState.initial Then
                    InstanceItemValues(i).Value = DefaultValue.InstanceItemValues(i).Value
                    InstanceItemValues(i).State = e_VariableState.database
                Else
                    ' Without an initial default, the handler's own initial text is used, e.g.
                    ' "false" for a boolean; both branches mark the slot as coming from the
                    ' database.
                    InstanceItemValues(i).Value = InstanceItemValues(i).GetInitial
                    InstanceItemValues(i).State = e_VariableState.database

                End If
            End If
        Next
    End Sub



    ''' <summary>
    ''' Bit offsets count from the end of Bytes, whose last byte holds bits 0 to 7; data uses the
    ''' same layout and is ORed into place, so the target bits must already be zero.
    ''' </summary>
    Private Sub PutBitStringToBytes(ByRef Bytes() As Byte, ByVal data() As Byte, ByVal bitOffset As Integer, ByVal bitLength As Integer)
        Dim extBytes As Integer
        Dim i As Integer
        For i = 0 To data.Length - 1

            ' Clears data bytes lying wholly above bitLength and masks the top partial byte; e.g.
            ' with 2 bytes and bitLength 5, byte 0 is cleared and byte 1 keeps its low 5 bits
            ' through a shift left and then right by 3.
            If (data.Length - i - 1) * 8 > bitLength Then
                data(i) = 0
            ElseIf (data.Length - i) * 8 > bitLength Then
                data(i) = (data(i) << (8 - (bitLength Mod 8)))
                data(i) = (data(i) >> (8 - (bitLength Mod 8)))
                Exit For
            End If
        Next

        ' When the field ends past the buffer, the buffer grows at the front: existing bytes move
        ' toward the end, keeping their bit positions, and the new front bytes are zeroed.
        If (bitOffset + bitLength - 1) \ 8 > Bytes.Length - 1 Then
            extBytes = (bitOffset + bitLength - 1) \ 8 - (Bytes.Length - 1)
            Dim preLength As Integer = Bytes.Length
            ReDim Preserve Bytes((bitOffset + bitLength - 1) \ 8)
            For i = 0 To preLength - 1
                Bytes(Bytes.Length - 1 - i) = Bytes(Bytes.Length - 1 - i - extBytes)
            Next
            For i = 0 To extBytes - 1
                Bytes(i) = 0
            Next
        End If
        Dim startOffset As Integer
        Dim LastByteMask As Byte
        Dim j As Integer
        startOffset = bitOffset Mod 8
        ' A shift by startOffset can spill into one more byte, at the front (the more significant end).
        If (startOffset + bitLength - 1) \ 8 > data.Length - 1 Then
            ReDim Preserve data(data.Length)
            Array.Copy(data, 0, data, 1, data.Length - 1)
            data(0) = 0
        End If
        If startOffset > 0 Then
            LastByteMask = 0
            ' Works from the last byte forward, carrying each byte's top startOffset bits into the
            ' byte before it. Example: data {&H1F}, bitOffset 3, bitLength 5 into one zero byte
            ' gives &HF8, which fills bits 3 to 7.
            For j = data.Length - 1 To 0 Step -1
                Dim maskByte As Byte
                maskByte = (data(j) >> (8 - startOffset))
                data(j) = (data(j) << startOffset)
                data(j) = data(j) Or LastByteMask
                LastByteMask = maskByte
                ' This index lines up data's last byte with the byte that sits bitOffset \ 8 bytes
                ' before the end of Bytes.
                Bytes(Bytes.Length - bitOffset \ 8 - data.Length + j) = Bytes(Bytes.Length - bitOffset \ 8 - data.Length + j) Or data(j)
            Next
        Else
            For j = data.Length - 1 To 0 Step -1
                Bytes(Bytes.Length - bitOffset \ 8 - data.Length + j) = Bytes(Bytes.Length - bitOffset \ 8 - data.Length + j) Or data(j)
            Next
        End If

    End Sub

    Private Function WriteBytesToVar(ByRef bytes() As Byte) As Datatype_Interface.eDataReadError
        Dim i As Integer
        Dim readError As Datatype_Interface.eDataReadError

        If IsNothing(bytes) Then
            ' A missing buffer marks every slot as a read error with Err 1.
            For i = 0 To vInstanceItemValue.Length - 1

                vInstanceItemValue(i).Value = Nothing
                vInstanceItemValue(i).State = e_VariableState.readerror
                vInstanceItemValue(i).Err = 1
            Next
            Return Datatype_Interface.eDataReadError.outOfRange
        End If

        ' Every slot is reset first, so for a record or array slot 0 ends with no value and state
        ' device; each item then overwrites its own slot.
        For i = 0 To vInstanceItemValue.Length - 1
            vInstanceItemValue(i).Value = Nothing
            vInstanceItemValue(i).State = e_VariableState.device
            vInstanceItemValue(i).Err = 0
        Next
        Select Case vVar.Datatype.ComplexDataTypeT

            Case IOLDT_DC.clsDeviceType.eComplexDataType.SimpleDataTypeT
                readError = vInstanceItemValue(0).PutBytes(bytes)
                If readError <> Datatype_Interface.eDataReadError.ok Then
                    vInstanceItemValue(0).State = e_VariableState.readerror
                    ' The item's own &H80xx code is replaced by the numeric value of the error
                    ' enum, and a slot without a handler, which reports illegalAccess, also ends
                    ' as a read error here.
                    vInstanceItemValue(0).Err = CByte(readError)

                End If
                Return readError

            Case IOLDT_DC.clsDeviceType.eComplexDataType.RecordT, IOLDT_DC.clsDeviceType.eComplexDataType.ArrayT
                For i = 0 To vVar.Datatype.RecordItem.Length - 1
                    WriteBytesToVar_RecordItem(bytes, i)
                Next
            Case Else
                Return Datatype_Interface.eDataReadError.outOfRange
        End Select
        ' Records and arrays reach this point whatever their items decoded to; a simple value
        ' returned its own result above.
        Return Datatype_Interface.eDataReadError.ok
    End Function

    Private Function GetBitStringFromBytes(ByRef Bytes() As Byte, ByVal bitOffset As Integer, ByVal bitlength As Integer) As Byte()
        Dim startOffset As Integer
        Dim i As Integer
        Dim data() As Byte
        Dim byteCount As Integer
        If IsNothing(Bytes) Then
            Return Nothing
        End If

        ' Nothing is returned when the field's first or last byte lies outside Bytes.
        If bitOffset \ 8 + 1 > Bytes.Length OrElse ((bitOffset + bitlength - 1) \ 8 > Bytes.Length - 1) Then
            Return Nothing
        End If
        startOffset = bitOffset Mod 8
        ' One output byte per started 8 bits, e.g. a bitlength of 12 gives 2 bytes.
        ReDim data((bitlength - 1) \ 8)
        byteCount = 0
        For i = Bytes.Length - 1 To 0 Step -1
            Dim startByte As Byte
            ' Walks from the end, skipping the bitOffset \ 8 bytes below the field; each kept byte
            ' is shifted down by startOffset and, when the field crosses a byte boundary, takes
            ' the low bits of the byte before it into its top.
            If (Bytes.Length - 1 - i) < bitOffset \ 8 Then
                Continue For
            Else
                data(data.Length - 1 - byteCount) = Bytes(i)
                data(data.Length - 1 - byteCount) = data(data.Length - 1 - byteCount) >> startOffset
                If byteCount < data.Length And i > 0 AndAlso startOffset > 0 And (startOffset + bitlength > 8) Then
                    startByte = Bytes(i - 1)
                    startByte = startByte << (8 - startOffset)
                    data(data.Length - 1 - byteCount) = data(data.Length - 1 - byteCount) Or startByte
                End If

                If byteCount = data.Length - 1 Then

                    ' The last output byte is masked to bitlength Mod 8 bits. Example: Bytes
                    ' {&HAB, &HCD}, bitOffset 4, bitlength 8 gives &HCD >> 4 = &H0C ORed with &HAB
                    ' << 4 = &HB0, so &HBC.
                    If bitlength Mod 8 > 0 Then
                        data(data.Length - 1 - byteCount) = data(data.Length - 1 - byteCount) And ((2 ^ (bitlength Mod 8) - 1))
                    End If
                    Exit For
                Else
                    byteCount += 1
                End If
            End If


        Next i

        Return data
    End Function
    Public Sub PutInstanceReadError(ByVal IOL_ErrorCode As UShort)
        Dim i As Integer
        For i = 0 To vInstanceItemValue.Length - 1
            vInstanceItemValue(i).Value = Nothing
            vInstanceItemValue(i).State = e_VariableState.readerror
            vInstanceItemValue(i).Err = IOL_ErrorCode
        Next
    End Sub

    ''' <summary>
    ''' Stores what a read returned, for the whole value (subindex 0) or one item: the device's error
    ''' code when the read failed, else the bytes.
    ''' </summary>
    Public Sub PutReadResult(ByVal subindex As Integer, ByVal Failed As Boolean, ByVal IOL_ErrorCode As UShort, ByRef data() As Byte)
        ' Only a failed read of subindex 0 clears values; a failed item read keeps the item's
        ' Value and sets only its state and code.
        If Failed And subindex = 0 Then
            PutInstanceReadError(IOL_ErrorCode)
        ElseIf Failed Then
            ' subindex is used directly as an array position here, so it must equal the slot's
            ' position, not just match its subindex.
            vInstanceItemValue(subindex).State = e_VariableState.readerror
            vInstanceItemValue(subindex).Err = IOL_ErrorCode
        ElseIf subindex = 0 Then
            PutInstanceBytes(data)
        Else
            ' A single item's read result is taken as that item's bytes directly, with no bit
            ' field cut out.
            vInstanceItemValue(subindex).PutBytes(data)
        End If
    End Sub

    ''' <summary>
    ''' The bytes of the whole value: a simple value's own, or for records and arrays each item
    ''' put at its bit offset into a buffer of the datatype's bit length (empty items stay zero).
    ''' </summary>
    Private Function ReadBytesFromVar() As Byte()
        If vVar.Datatype.ComplexDataTypeT = IOLDT_DC.clsDeviceType.eComplexDataType.SimpleDataTypeT Then Return vInstanceItemValue(0).GetBytes
        ' A type that got no slots gives Nothing.
        If vInstanceItemValue.Length = 0 Then Return Nothing
        ' E.g. a bitlength of 12 gives (12 + 7) \ 8 = 2 bytes, all zero before any item is packed.
        Dim bytes((vVar.Datatype.bitlength + 7) \ 8 - 1) As Byte
        For i As Integer = 0 To vVar.Datatype.RecordItem.Length - 1
            Dim data() As Byte = vInstanceItemValue(i + 1).GetBytes
            If Not IsNothing(data) Then PutBitStringToBytes(bytes, data, CInt(vVar.Datatype.RecordItem(i).bitOffset), vInstanceItemValue(i + 1).GetBitLength)
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Decodes record item i (slot i + 1) from its bit field; a field outside the data is a
    ''' length underrun.
    ''' </summary>
    Private Sub WriteBytesToVar_RecordItem(ByRef bytes() As Byte, ByVal i As Integer)
        ' The field's width comes from the item's handler, not from the record item.
        Dim data() As Byte = GetBitStringFromBytes(bytes, CInt(vVar.Datatype.RecordItem(i).bitOffset), vInstanceItemValue(i + 1).GetBitLength)
        If IsNothing(data) Then
            vInstanceItemValue(i + 1).State = e_VariableState.readerror
            vInstanceItemValue(i + 1).Err = IOLDT_CI.CI.eIOL_Error.AL_VAL_LENUNDRUN
        Else
            vInstanceItemValue(i + 1).PutBytes(data)
        End If
    End Sub
End Class
