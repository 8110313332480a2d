' Converts device variable values between three forms: big-endian raw byte buffers, the strings
' kept per subindex in clsDevice, and the text shown to or typed by a user. WriteBytesToVar
' decodes a buffer into D.VariableValue, and ReadBytesFromVar encodes the instance strings back
' into a new buffer. Records and arrays go field by field through GetBitStringFromBytes and
' PutBitStringToBytes, which both count bit offsets from the least significant bit of the last
' byte. GetIODtoDisplay turns a stored string into display text using single-value names, hex,
' binary, gradient and offset, or event texts. GetDisplayToIOD parses input, range-checks it and
' stores it, returning an empty string on success or a message text. Both directions share the
' marker "####" for a length mismatch and the "PT<seconds>S" form of time spans.
Option Explicit On
Option Strict On
Public Class clsDataTypes
    ''' <summary>
    ''' Chooses which stored string GetIODtoDisplay formats: the instance value, the default value
    ''' or the value read from the device. ValueNumeric also uses the instance value, but it skips
    ''' the single-value name lookup and shows Booleans as "1" or "0".
    ''' </summary>
    Public Enum e_Value As Integer
        Value ' = 0
        DefaultValue '= 1
        Device '= 2
        ValueNumeric ' = 3
    End Enum
    ''' <summary>
    ''' Only matters when the type defines single values. ShowOnlySingleValue returns an empty
    ''' string when the value matches none of them, and ShowOnlyValueRange returns an empty string
    ''' when it matches one.
    ''' </summary>
    Public Enum e_GetIODtoDisplayMode As Integer
        ShowAll
        ShowOnlySingleValue
        ShowOnlyValueRange
    End Enum
    ''' <summary>
    ''' Lowest and highest raw value of a type, as returned by GetValueRangeOfType; both are 0 for
    ''' types without a numeric range.
    ''' </summary>
    Public Structure s_MinMax
        Dim Min As Single
        Dim Max As Single
    End Structure
    ''' <summary>
    ''' Decodes a big-endian buffer, most significant byte first, into the string form of the
    ''' variable and stores it through D.VariableValue, passing Check on unchanged. Simple types are
    ''' stored at subindex 0, record items at their own subindex and array elements at index + 1. A
    ''' buffer that is Nothing leaves every value untouched.
    ''' </summary>
    Public Sub WriteBytesToVar(ByRef D As clsDevice, ByRef var As clsIODD.s_Variable, ByRef Bytes() As Byte, Optional ByVal Check As Boolean = False)
        If IsNothing(Bytes) Then Exit Sub
        Select Case var.Datatype.xsitype
            Case "BooleanT"
                ' Any nonzero first byte reads as "true", so both 1 and 255 are accepted.
                If Bytes(0) = 0 Then
                    D.VariableValue(var.id, 0, Check) = "false"
                Else
                    D.VariableValue(var.id, 0, Check) = "true"
                End If
            Case "IntegerT"
                ' The buffer must hold exactly (bitLength + 7) \ 8 bytes, so a 12-bit value needs
                ' 2. Any other length stores "####", which GetIODtoDisplay passes through
                ' unchanged.
                If (var.Datatype.bitLength + 7) \ 8 <> Bytes.Length Then
                    D.VariableValue(var.id, 0, Check) = "####"
                Else
                    Dim lValue As Long = 0
                    Dim i As Integer
                    ' Bytes are ORed in from the last, least significant one upwards, so {&H01,
                    ' &H02} gives 258.
                    For i = Bytes.Length - 1 To 0 Step -1
                        lValue = lValue Or (CLng(Bytes(i)) << ((Bytes.Length - 1 - i) * 8))
                    Next
                    ' Sign extension: a result at or above 2^(bitLength-1) has its sign bit set,
                    ' so 2^bitLength is subtracted in two halves, which keeps each shift below
                    ' bitLength. With bitLength 12, {&H0F, &HFF} gives 4095, which becomes 4095 -
                    ' 4096 = -1. A 64-bit value already has its sign from the OR.
                    If var.Datatype.bitLength < 64 AndAlso lValue >= (1L << CInt(var.Datatype.bitLength - 1)) Then
                        lValue = lValue - (1L << CInt(var.Datatype.bitLength - 1)) - (1L << CInt(var.Datatype.bitLength - 1))
                    End If
                    D.VariableValue(var.id, 0, Check) = lValue.ToString
                End If

            Case "UIntegerT"
                If (var.Datatype.bitLength + 7) \ 8 <> Bytes.Length Then
                    D.VariableValue(var.id, 0, Check) = "####"
                Else
                    Dim uValue As ULong = 0
                    Dim i As Integer
                    For i = Bytes.Length - 1 To 0 Step -1
                        ' Same big-endian sum without sign handling: {&H01, &H00} gives 256.
                        uValue = CULng(uValue + Bytes(i) * 2 ^ ((Bytes.Length - 1 - i) * 8))
                    Next
                    D.VariableValue(var.id, 0, Check) = uValue.ToString
                End If
            Case "Float32T"
                Dim sValue As Single
                ' The 4 bytes are big-endian, like the integer cases, and are reversed for
                ' BitConverter, which reads them least significant first.
                sValue = BitConverter.ToSingle({Bytes(3), Bytes(2), Bytes(1), Bytes(0)}, 0)
                ' Single.ToString uses the current culture, so the decimal separator may be a
                ' comma. GetVal and GetValSingle accept either separator when the value is read
                ' back.
                D.VariableValue(var.id, 0, Check) = sValue.ToString
            Case "StringT"
                Dim s As String
                ' The whole buffer is decoded as UTF-8 and cut at the first NUL character, so a
                ' zero-padded fixed-length string loses its padding: the bytes of "AB" followed by
                ' two zeros give "AB".
                s = System.Text.Encoding.UTF8.GetString(Bytes, 0, Bytes.Length)
                If InStr(s, vbNullChar) > 0 Then
                    s = Mid(s, 1, InStr(s, vbNullChar) - 1)
                End If
                D.VariableValue(var.id, 0, Check) = s.ToString
            Case "OctetStringT"
                Dim s As String
                s = ""
                Dim i As Integer
                ' Each byte is written as a decimal number with commas between them, e.g. {1, 255}
                ' gives "1,255"; GetOctets splits this form again.
                For i = 0 To Bytes.Length - 1
                    If i < Bytes.Length - 1 Then
                        s = s & Bytes(i) & ","
                    Else
                        s = s & Bytes(i)
                    End If
                Next
                D.VariableValue(var.id, 0, Check) = s.ToString
            ' The 8 bytes hold a big-endian 32-bit count of whole seconds followed by a 32-bit
            ' binary fraction of a second. Counts below &H9DFF4400 are taken from the later base
            ' date and all others from the earlier one. The later base lies 2^32 seconds after the
            ' earlier, so small counts map to times after the counter has wrapped.
            Case "TimeT"
                Dim u As ULong
                Dim i As Integer
                Dim t As Date
                Dim lmsec As Long
                Dim sec As Double
                u = 0
                For i = 0 To 3
                    u = CULng(u + Bytes(3 - i) * 256 ^ i)
                Next
                If u < &H9DFF4400UL Then
                    t = DateTime.Parse("2036-02-07 06:28:16")
                    ' Seconds are added in at most two steps, each no larger than &H7FFFFFFF, so
                    ' every DateAdd amount stays within the positive Integer range.
                    If u < CULng(&H7FFFFFFF) Then
                        t = DateAdd(DateInterval.Second, CDbl(u), t)
                    Else
                        t = DateAdd(DateInterval.Second, CDbl(&H7FFFFFFF), t)
                        t = DateAdd(DateInterval.Second, CDbl(u - CULng(&H7FFFFFFF)), t)
                    End If
                Else
                    t = DateTime.Parse("1900-01-01 00:00:00 AM")
                    If u < CULng(&H7FFFFFFF) Then
                        t = DateAdd(DateInterval.Second, CDbl(u), t)
                    Else
                        t = DateAdd(DateInterval.Second, CDbl(&H7FFFFFFF), t)
                        t = DateAdd(DateInterval.Second, CDbl(u - CULng(&H7FFFFFFF)), t)
                    End If
                End If
                ' The last four bytes are a fraction of 2^32, truncated to whole milliseconds, so
                ' &H80000000 gives 0.5 s and 500 ms.
                sec = 0.0
                For i = 0 To 3
                    sec += Bytes(7 - i) * 256 ^ i
                Next
                sec = sec / (2 ^ 32)
                sec = Int(sec * 1000)
                lmsec = CLng(sec)
                Dim s As String
                ' Built by hand as year-month-day hour:minute:second with two-digit fields, so the
                ' text does not depend on the current culture's date format.
                s = t.Year & "-" & Right("0" & t.Month, 2) & "-" & Right("0" & t.Day, 2) & " " & Right("0" & t.Hour, 2) & ":" & Right("0" & t.Minute, 2) & ":" & Right("0" & t.Second, 2)
                ' Milliseconds appear only when nonzero and are padded to three digits, so 5 ms
                ' gives ".005" and 500 ms gives ".500".
                If lmsec > 0 Then s = s & "." & Right("00" & lmsec, 3)
                D.VariableValue(var.id, 0, Check) = s
            ' Same 32.32 layout as TimeT, read as a number of seconds. The result is "PT" +
            ' seconds + "S" with up to three decimals and a point separator from en-US, so bytes
            ' 00 00 00 05 80 00 00 00 give 5.5 and "PT5.5S".
            Case "TimeSpanT"
                Dim p1, p2 As Double
                Dim i As Integer
                p1 = 0.0
                For i = 0 To 3
                    p1 += Bytes(3 - i) * 256 ^ i
                Next
                p2 = 0.0
                For i = 0 To 3
                    p2 += Bytes(7 - i) * 256 ^ i
                Next
                p2 = p2 / (2 ^ 32)
                p1 = p1 + p2
                Dim Ci As New System.Globalization.CultureInfo("en-US")
                D.VariableValue(var.id, 0, Check) = "PT" & p1.ToString("0.###", Ci) & "S"
            ' Every record item is cut out of the same whole buffer at its own bitOffset.
            Case "RecordT"
                For i As Integer = 0 To var.Datatype.RecordItem.Length - 1
                    WriteBytesToRecordItems(Bytes, var.Datatype.RecordItem(i), var.id, D, Check)
                Next
            Case "ArrayT"
                ' Element i is stored at subindex i + 1. For IODD version "1.0" it is read at
                ' position i, counted from the least significant end. For other versions it is
                ' read at count - 1 - i, so element 0 sits in the first, most significant bits of
                ' the buffer. ReadBytesFromVar uses the same mapping.
                For i As Integer = 0 To CInt(var.Datatype.count - 1)
                    If D.IODDVersion = "1.0" Then
                        WriteBytesToArrayElements(Bytes, var.id, i, i, D, Check)
                    Else
                        WriteBytesToArrayElements(Bytes, var.id, i, CInt(var.Datatype.count - 1 - i), D, Check)
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Cuts one record item out of the whole buffer with GetBitStringFromBytes and stores its
    ''' string at RecordItem.subindex. Decoding per type matches WriteBytesToVar. Only the bit count
    ''' comes from the item: 1 for Boolean, bitLength for integers, and 32, 64 or fixedLength * 8
    ''' for the others. An unknown type shows an error box and stores nothing.
    ''' </summary>
    Private Sub WriteBytesToRecordItems(ByRef Bytes() As Byte, ByRef RecordItem As clsIODD.s_RecordItem, ByVal VarId As String, ByRef D As clsDevice, ByVal Check As Boolean)
        'RecordItem.SimpleDatatype.xsitype aktuellen Datentyps auswerten
        Dim B() As Byte = Nothing
        Select Case RecordItem.SimpleDatatype.xsitype
            Case "BooleanT"
                B = GetBitStringFromBytes(Bytes, CInt(RecordItem.bitOffset), 1)
                If B(0) = 0 Then
                    D.VariableValue(VarId, RecordItem.subindex, Check) = "false"
                Else
                    D.VariableValue(VarId, RecordItem.subindex, Check) = "true"
                End If


            Case "IntegerT"
                B = GetBitStringFromBytes(Bytes, CInt(RecordItem.bitOffset), CInt(RecordItem.SimpleDatatype.bitLength))
                If (RecordItem.SimpleDatatype.bitLength + 7) \ 8 <> B.Length Then
                    D.VariableValue(VarId, RecordItem.subindex, Check) = "####"
                Else
                    Dim lValue As Long = 0
                    Dim i As Integer
                    For i = B.Length - 1 To 0 Step -1
                        lValue = lValue Or (CLng(B(i)) << ((B.Length - 1 - i) * 8))
                    Next
                    ' Example: a 4-bit field 1110 gives 14, which is at least 8, so the stored
                    ' value is 14 - 16 = -2.
                    If RecordItem.SimpleDatatype.bitLength < 64 AndAlso lValue >= (1L << CInt(RecordItem.SimpleDatatype.bitLength - 1)) Then
                        lValue = lValue - (1L << CInt(RecordItem.SimpleDatatype.bitLength - 1)) - (1L << CInt(RecordItem.SimpleDatatype.bitLength - 1))
                    End If
                    D.VariableValue(VarId, RecordItem.subindex, Check) = lValue.ToString
                End If
            Case "UIntegerT"
                B = GetBitStringFromBytes(Bytes, CInt(RecordItem.bitOffset), CInt(RecordItem.SimpleDatatype.bitLength))
                If (RecordItem.SimpleDatatype.bitLength + 7) \ 8 <> B.Length Then
                    D.VariableValue(VarId, RecordItem.subindex, Check) = "####"
                Else
                    Dim uValue As ULong = 0
                    Dim i As Integer
                    For i = B.Length - 1 To 0 Step -1
                        uValue = CULng(uValue + B(i) * 2 ^ ((B.Length - 1 - i) * 8))
                    Next
                    D.VariableValue(VarId, RecordItem.subindex, Check) = uValue.ToString
                End If
            Case "Float32T"
                B = GetBitStringFromBytes(Bytes, CInt(RecordItem.bitOffset), 32)
                Dim sValue As Single
                sValue = BitConverter.ToSingle({B(3), B(2), B(1), B(0)}, 0)
                D.VariableValue(VarId, RecordItem.subindex, Check) = sValue.ToString
            Case "StringT"
                ' String and octet-string items take fixedLength whole bytes, i.e. 8 * fixedLength
                ' bits starting at the item's bitOffset.
                B = GetBitStringFromBytes(Bytes, CInt(RecordItem.bitOffset), 8 * RecordItem.SimpleDatatype.fixedLength)
                Dim s As String
                s = System.Text.Encoding.UTF8.GetString(B, 0, B.Length)
                If InStr(s, vbNullChar) > 0 Then
                    s = Mid(s, 1, InStr(s, vbNullChar) - 1)
                End If
                D.VariableValue(VarId, RecordItem.subindex, Check) = s.ToString
            Case "OctetStringT"
                B = GetBitStringFromBytes(Bytes, CInt(RecordItem.bitOffset), 8 * RecordItem.SimpleDatatype.fixedLength)
                Dim s As String
                s = ""
                Dim i As Integer
                For i = 0 To B.Length - 1
                    If i < B.Length - 1 Then
                        s = s & B(i) & ","
                    Else
                        s = s & B(i)
                    End If
                Next
                D.VariableValue(VarId, RecordItem.subindex, Check) = s.ToString
            Case "TimeT"
                ' Time items take 64 bits and are decoded with the same two-base rule as in
                ' WriteBytesToVar.
                B = GetBitStringFromBytes(Bytes, CInt(RecordItem.bitOffset), 64)
                Dim u As ULong
                Dim i As Integer
                Dim t As Date
                Dim lmsec As Long
                Dim sec As Double
                u = 0
                For i = 0 To 3
                    u = CULng(u + B(3 - i) * 256 ^ i)
                Next
                If u < &H9DFF4400UL Then
                    t = DateTime.Parse("2036-02-07 06:28:16")
                    If u < CULng(&H7FFFFFFF) Then
                        t = DateAdd(DateInterval.Second, CDbl(u), t)
                    Else
                        t = DateAdd(DateInterval.Second, CDbl(&H7FFFFFFF), t)
                        t = DateAdd(DateInterval.Second, CDbl(u - CULng(&H7FFFFFFF)), t)
                    End If
                Else
                    t = DateTime.Parse("1900-01-01 00:00:00 AM")
                    If u < CULng(&H7FFFFFFF) Then
                        t = DateAdd(DateInterval.Second, CDbl(u), t)
                    Else
                        t = DateAdd(DateInterval.Second, CDbl(&H7FFFFFFF), t)
                        t = DateAdd(DateInterval.Second, CDbl(u - CULng(&H7FFFFFFF)), t)
                    End If
                End If
                sec = 0.0
                For i = 0 To 3
                    sec += B(7 - i) * 256 ^ i
                Next
                sec = sec / (2 ^ 32)
                sec = Int(sec * 1000)
                lmsec = CLng(sec)
                Dim s As String
                s = t.Year & "-" & Right("0" & t.Month, 2) & "-" & Right("0" & t.Day, 2) & " " & Right("0" & t.Hour, 2) & ":" & Right("0" & t.Minute, 2) & ":" & Right("0" & t.Second, 2)
                If lmsec > 0 Then s = s & "." & Right("00" & lmsec, 3)
                D.VariableValue(VarId, RecordItem.subindex, Check) = s.ToString
            Case "TimeSpanT"
                B = GetBitStringFromBytes(Bytes, CInt(RecordItem.bitOffset), 64)
                Dim p1, p2 As Double
                Dim i As Integer
                p1 = 0.0
                For i = 0 To 3
                    p1 = p1 + B(3 - i) * 256 ^ i
                Next
                p2 = 0.0
                For i = 0 To 3
                    p2 += B(7 - i) * 256 ^ i
                Next
                p2 = p2 / (2 ^ 32)
                p1 = p1 + p2
                Dim Ci As New System.Globalization.CultureInfo("en-US")
                D.VariableValue(VarId, RecordItem.subindex, Check) = "PT" & p1.ToString("0.###", Ci) & "S"
            Case Else
                MsgBox("system error in clsDataTypes.WriteBytesToRecordItems", MsgBoxStyle.Critical)
        End Select
    End Sub
    ''' <summary>
    ''' Decodes array element ix, found at position pos, into subindex ix + 1. The variable is
    ''' looked up again in D by VarId to get the element type, and the element starts pos times its
    ''' bit width above the least significant bit. Example: with 8-bit UIntegerT elements, count 3
    ''' and a version other than "1.0", element 0 has pos 2 and bitOffset 16, which is the first
    ''' byte of the 3-byte buffer.
    ''' </summary>
    Private Sub WriteBytesToArrayElements(ByRef Bytes() As Byte, ByVal VarId As String, ByVal ix As Integer, ByVal pos As Integer, ByRef D As clsDevice, ByVal Check As Boolean)
        Dim B() As Byte = Nothing
        Dim var As clsIODD.s_Variable = D(VarId)
        Select Case var.Datatype.SimpleDatatype.xsitype
            Case "BooleanT"
                ' Boolean elements are packed one bit each, so element pos sits at bit pos.
                B = GetBitStringFromBytes(Bytes, pos * 1, 1)
                If B(0) = 0 Then
                    D.VariableValue(VarId, ix + 1, Check) = "false"
                Else
                    D.VariableValue(VarId, ix + 1, Check) = "true"
                End If
            Case "IntegerT"
                B = GetBitStringFromBytes(Bytes, CInt(pos * var.Datatype.SimpleDatatype.bitLength), CInt(var.Datatype.SimpleDatatype.bitLength))
                If (var.Datatype.SimpleDatatype.bitLength + 7) \ 8 <> B.Length Then
                    D.VariableValue(VarId, ix + 1, Check) = "####"
                Else
                    Dim lValue As Long = 0
                    Dim i As Integer
                    For i = B.Length - 1 To 0 Step -1
                        lValue = lValue Or (CLng(B(i)) << ((B.Length - 1 - i) * 8))
                    Next
                    If var.Datatype.SimpleDatatype.bitLength < 64 AndAlso lValue >= (1L << CInt(var.Datatype.SimpleDatatype.bitLength - 1)) Then
                        lValue = lValue - (1L << CInt(var.Datatype.SimpleDatatype.bitLength - 1)) - (1L << CInt(var.Datatype.SimpleDatatype.bitLength - 1))
                    End If
                    D.VariableValue(VarId, ix + 1, Check) = lValue.ToString
                End If
            Case "UIntegerT"
                B = GetBitStringFromBytes(Bytes, CInt(pos * var.Datatype.SimpleDatatype.bitLength), CInt(var.Datatype.SimpleDatatype.bitLength))
                If (var.Datatype.SimpleDatatype.bitLength + 7) \ 8 <> B.Length Then
                    D.VariableValue(VarId, ix + 1, Check) = "####"
                Else
                    Dim uValue As ULong = 0
                    Dim i As Integer
                    For i = B.Length - 1 To 0 Step -1
                        uValue = CULng(uValue + B(i) * 2 ^ ((B.Length - 1 - i) * 8))
                    Next
                    D.VariableValue(VarId, ix + 1, Check) = uValue.ToString
                End If
            Case "Float32T"
                B = GetBitStringFromBytes(Bytes, pos * 32, 32)
                Dim sValue As Single
                sValue = BitConverter.ToSingle({B(3), B(2), B(1), B(0)}, 0)
                D.VariableValue(VarId, ix + 1, Check) = sValue.ToString
            Case "StringT"
                B = GetBitStringFromBytes(Bytes, pos * var.Datatype.SimpleDatatype.fixedLength * 8, var.Datatype.SimpleDatatype.fixedLength * 8)
                Dim s As String
                s = System.Text.Encoding.UTF8.GetString(B, 0, B.Length)
                If InStr(s, vbNullChar) > 0 Then
                    s = Mid(s, 1, InStr(s, vbNullChar) - 1)
                End If
                D.VariableValue(VarId, ix + 1, Check) = s.ToString
            Case "OctetStringT"
                B = GetBitStringFromBytes(Bytes, pos * var.Datatype.SimpleDatatype.fixedLength * 8, var.Datatype.SimpleDatatype.fixedLength * 8)
                Dim s As String
                s = ""
                Dim i As Integer
                For i = 0 To B.Length - 1
                    If i < B.Length - 1 Then
                        s = s & B(i) & ","
                    Else
                        s = s & B(i)
                    End If
                Next
                D.VariableValue(VarId, ix + 1, Check) = s.ToString
            Case "TimeT"
                B = GetBitStringFromBytes(Bytes, pos * 64, 64)
                Dim u As ULong
                Dim i As Integer
                Dim t As Date
                Dim lmsec As Long
                Dim sec As Double
                u = 0
                For i = 0 To 3
                    u = CULng(u + B(3 - i) * 256 ^ i)
                Next
                If u < &H9DFF4400UL Then
                    t = DateTime.Parse("2036-02-07 06:28:16")
                    If u < CULng(&H7FFFFFFF) Then
                        t = DateAdd(DateInterval.Second, CDbl(u), t)
                    Else
                        t = DateAdd(DateInterval.Second, CDbl(&H7FFFFFFF), t)
                        t = DateAdd(DateInterval.Second, CDbl(u - CULng(&H7FFFFFFF)), t)
                    End If
                Else
                    t = DateTime.Parse("1900-01-01 00:00:00 AM")
                    If u < CULng(&H7FFFFFFF) Then
                        t = DateAdd(DateInterval.Second, CDbl(u), t)
                    Else
                        t = DateAdd(DateInterval.Second, CDbl(&H7FFFFFFF), t)
                        t = DateAdd(DateInterval.Second, CDbl(u - CULng(&H7FFFFFFF)), t)
                    End If
                End If
                sec = 0.0
                For i = 0 To 3
                    sec += B(7 - i) * 256 ^ i
                Next
                sec = sec / (2 ^ 32)
                sec = Int(sec * 1000)
                lmsec = CLng(sec)
                Dim s As String
                s = t.Year & "-" & Right("0" & t.Month, 2) & "-" & Right("0" & t.Day, 2) & " " & Right("0" & t.Hour, 2) & ":" & Right("0" & t.Minute, 2) & ":" & Right("0" & t.Second, 2)
                If lmsec > 0 Then s = s & "." & Right("00" & lmsec, 3)
                D.VariableValue(VarId, ix + 1, Check) = s.ToString
            Case "TimeSpanT"
                B = GetBitStringFromBytes(Bytes, pos * 64, 64)
                Dim p1, p2 As Double
                Dim i As Integer
                p1 = 0.0
                For i = 0 To 3
                    p1 += B(3 - i) * 256 ^ i
                Next
                p2 = 0.0
                For i = 0 To 3
                    p2 += B(7 - i) * 256 ^ i
                Next
                p2 = p2 / (2 ^ 32)
                p1 = p1 + p2
                Dim Ci As New System.Globalization.CultureInfo("en-US")
                D.VariableValue(VarId, ix + 1, Check) = "PT" & p1.ToString("0.###", Ci) & "S"
            Case Else
                MsgBox("system error in clsDataTypes.WriteBytesToArrayElements", MsgBoxStyle.Critical)
        End Select
    End Sub
    ''' <summary>
    ''' Copies bitlength bits, starting bitOffset bits above the least significant bit of the last
    ''' byte, into a new big-endian array of (bitlength - 1) \ 8 + 1 bytes, right-aligned with the
    ''' unused high bits zero. It returns Nothing after an error box when Bytes is Nothing or an
    ''' offset check fails. Example: with Bytes {&amp;HAB, &amp;HCD}, bitOffset 4 and bitlength 8,
    ''' the first step gives &amp;HCD &gt;&gt; 4 = &amp;H0C. The low four bits of &amp;HAB shifted
    ''' up give &amp;HB0, and the result is {&amp;HBC}.
    ''' </summary>
    Private Function GetBitStringFromBytes(ByRef Bytes() As Byte, ByVal bitOffset As Integer, ByVal bitlength As Integer) As Byte()
        If IsNothing(Bytes) Then
            MsgBox("system error in clsDataTypes.GetBitStringFromBytes", MsgBoxStyle.Critical)
            Exit Function
        End If
        'Diese Function kopiert aus den Bytes eine Bitstring abschließend mit den Werten 0 nach links aufgefüllt.
        If bitOffset \ 8 + 1 > Bytes.Length Then
            MsgBox("system error in clsDataTypes.GetBitStringFromBytes", MsgBoxStyle.Critical)
            Exit Function
        End If
        If (bitOffset + bitlength - 1) \ 8 > Bytes.Length Then
            MsgBox("system error in clsDataTypes.GetBitStringFromBytes", MsgBoxStyle.Critical)
            Exit Function
        End If

        ' bitRight is how far each source byte is shifted right so the field's first bit lands at
        ' bit 0 of the output.
        Dim bitRight As Integer = bitOffset Mod 8                       'Länge Rechtsshift
        Dim bitLeft As Integer = (bitOffset + bitlength - 1) Mod 8      'Länge Linktsshift
        Dim ixSource As Integer
        Dim cValue As Byte
        Dim data() As Byte


        ixSource = 0
        ' One output byte per started 8 bits, so bitlength 12 gives 2 bytes.
        ReDim data((bitlength - 1) \ 8)
        ' Walks the source from the last, least significant byte, so Bytes.Length - 1 - j is the
        ' byte number counted from the low end, comparable with bitOffset \ 8.
        For j As Integer = Bytes.Length - 1 To 0 Step -1
            ' The byte holding bitOffset becomes the lowest output byte, and the shift drops the
            ' bits below the field.
            If Bytes.Length - 1 - j = bitOffset \ 8 Then
                data(data.Length - 1 - ixSource) = Bytes(j)
                data(data.Length - 1 - ixSource) = CByte(data(data.Length - 1 - ixSource) >> (bitRight And 7))
                ixSource = ixSource + 1
            End If
            ' Each further source byte supplies two parts. Its low bitRight bits go to the top of
            ' the output byte filled last, at index data.Length - ixSource. Its remaining bits,
            ' shifted right, start the next output byte.
            If Bytes.Length - 1 - j > bitOffset \ 8 And ixSource < data.Length Then

                If bitRight > 0 Then
                    'linke Seite
                    cValue = Bytes(j)
                    cValue = CByte(cValue << ((8 - bitRight) And 7))
                    data(data.Length - 0 - ixSource) = CByte(data(data.Length - 0 - ixSource) Or cValue)
                End If

                'rechte Seite
                data(data.Length - 1 - ixSource) = Bytes(j)
                data(data.Length - 1 - ixSource) = CByte(data(data.Length - 1 - ixSource) >> (bitRight And 7))
                ixSource = ixSource + 1
            End If
            ' When the field reaches into the next source byte, its low bits fill the top of the
            ' most significant output byte. Only that output byte is masked, to the bits of
            ' bitlength left in it. For a field inside one byte, offset 3 and length 4 give mask 15.
            If ixSource = data.Length Then
                If j > 0 AndAlso (bitOffset + bitlength - 1) \ 8 > Bytes.Length - 1 - j Then
                    cValue = Bytes(j - 1)
                    cValue = CByte(cValue << ((8 - bitRight) And 7))
                    data(data.Length - 0 - ixSource) = CByte(data(data.Length - 0 - ixSource) Or cValue)
                End If
                data(data.Length - 0 - ixSource) = CByte(data(data.Length - 0 - ixSource) And CLng(2 ^ ((bitlength - 1) Mod 8 + 1) - 1))
                Exit For
            End If
        Next
        Return data

    End Function

    ''' <summary>
    ''' Encodes the instance values of var into a new buffer in the same big-endian layout that
    ''' WriteBytesToVar reads; Bytes is replaced, not merged. A simple type uses _InstanceValue(0),
    ''' records use each item's _InstanceValue and arrays use _InstanceValue(index). A missing first
    ''' instance value is set to an empty string first.
    ''' </summary>
    Public Sub ReadBytesFromVar(ByRef Bytes() As Byte, ByRef var As clsIODD.s_Variable, ByRef D As clsDevice)
        If IsNothing(var._InstanceValue(0)) Then var._InstanceValue(0) = ""
        Select Case var.Datatype.xsitype
            Case "BooleanT"
                ReDim Bytes(0)
                ' Only the exact text "false" gives 0; every other text, including an empty one,
                ' gives 255.
                Select Case var._InstanceValue(0)
                    Case "false"
                        Bytes(0) = 0
                    Case Else
                        Bytes(0) = 255
                End Select
            Case "IntegerT"
                ' The low (bitLength + 7) \ 8 bytes of the Long are written from the last byte
                ' upwards. The arithmetic shift keeps copying the sign bit, so a negative value
                ' comes out in two's complement. For example, 300 with bitLength 16 gives {&H01,
                ' &H2C}, and -1 gives all bytes &HFF.
                ReDim Bytes(CInt((var.Datatype.bitLength + 7) \ 8 - 1))
                Dim i As Integer
                Dim lValue As Long = CLng(Val(var._InstanceValue(0)))
                For i = Bytes.Length - 1 To 0 Step -1
                    Bytes(i) = CByte(lValue And 255)
                    lValue >>= 8
                Next
            Case "UIntegerT"
                ReDim Bytes(CInt((var.Datatype.bitLength + 7) \ 8 - 1))
                Dim i As Integer
                ' Same byte layout as IntegerT; a negative text makes CULng throw an
                ' OverflowException.
                Dim ulValue As ULong = CULng(Val(var._InstanceValue(0)))
                For i = Bytes.Length - 1 To 0 Step -1
                    Bytes(i) = CByte(ulValue And 255UL)
                    ulValue >>= 8
                Next
            Case "Float32T"
                Dim sValue As Single
                ' GetVal turns a comma into a point and resolves "0x" or "0b" prefixes so Val can
                ' read the text. The BitConverter bytes are reversed into the order that
                ' WriteBytesToVar reverses again.
                sValue = CSng(Val(GetVal(var._InstanceValue(0))))
                Bytes = BitConverter.GetBytes(sValue)
                Array.Reverse(Bytes)
            Case "StringT"
                ' The UTF-8 bytes are padded with zeros or cut to exactly fixedLength bytes, so
                ' "AB" with fixedLength 4 gives 41 42 00 00 in hex.
                Bytes = System.Text.Encoding.UTF8.GetBytes(var._InstanceValue(0))
                ReDim Preserve Bytes(var.Datatype.fixedLength - 1)
            Case "OctetStringT"
                ' GetOctets splits the text on commas or spaces and converts "0x" items to
                ' decimal. Missing octets become 0, and extra ones are dropped.
                ReDim Bytes(var.Datatype.fixedLength - 1)
                Dim cd() As String
                cd = GetOctets(var._InstanceValue(0))
                Dim i As Integer
                For i = 0 To Bytes.Length - 1
                    If cd.Length - 1 >= i Then
                        Bytes(i) = CByte(Val(cd(i)))
                    Else
                        Bytes(i) = 0
                    End If
                Next
            Case "TimeT"
                ReDim Bytes(7)
                Dim t As Date
                Dim t0 As Date
                ' Whole seconds since the earlier base date go into the first four bytes, keeping
                ' only the low 32 bits, so times past 2^32 seconds wrap to the small counts that
                ' WriteBytesToVar reads against its later base. Milliseconds are scaled by 2^32 /
                ' 1000 = 4294967.296, so 500 ms gives &H80000000. DateTime.Parse reads the text in
                ' the current culture.
                t = DateTime.Parse(var._InstanceValue(0))
                t0 = DateTime.Parse("1900-01-01 0:00:00 AM")
                Dim ms As Long
                Dim ns As Long
                Dim i As Integer
                ms = DateDiff(DateInterval.Second, t0, t)
                ns = CLng(4294967.296 * t.Millisecond)
                For i = 0 To 3
                    Bytes(3 - i) = CByte(ms And 255)
                    ms >>= 8
                Next
                For i = 0 To 3
                    Bytes(7 - i) = CByte(ns And 255)
                    ns >>= 8
                Next
            Case "TimeSpanT"
                ReDim Bytes(7)
                Dim xValue As String
                If var._InstanceValue(0) <> "" Then
                    ' Mid from position 3 with length - 3 drops the leading "PT" and the trailing
                    ' "S", so "PT5.5S" gives "5.5".
                    xValue = Mid$(var._InstanceValue(0), 3, var._InstanceValue(0).Length - 3)
                Else
                    xValue = "0"
                End If
                ' The integer part and the fraction times 2^32 form the 32.32 layout. 5.5 gives
                ' lbase 5 and lfrac &H80000000, hence bytes 00 00 00 05 80 00 00 00.
                Dim dVal As Double = GetValSingle(xValue)
                Dim lbase As Long = CLng(Int(dVal))
                Dim lfrac As Long = CLng((dVal - lbase) * 2 ^ 32)
                Dim i As Integer
                For i = 0 To 3
                    Bytes(3 - i) = CByte(lbase And 255)
                    lbase >>= 8
                Next
                For i = 0 To 3
                    Bytes(7 - i) = CByte(lfrac And 255)
                    lfrac >>= 8
                Next

            Case "RecordT"
                ' The buffer size is the record's bitLength rounded up to whole bytes. With
                ' bitLength 0 the buffer starts empty, and PutBitStringToBytes grows it as items
                ' are added. Items are ORed into zero bits, so the loop order does not change the
                ' result for items that do not overlap.
                Dim l As Integer = 0
                If var.Datatype.bitLength > 0 Then
                    l = CInt((var.Datatype.bitLength + 7) \ 8)
                End If
                ReDim Bytes(l - 1)
                For i As Integer = 0 To var.Datatype.RecordItem.Length - 1
                    ReadBytesFromRecordItems(Bytes, var.Datatype.RecordItem(i))
                Next
            Case "ArrayT"
                ' Arrays start empty and grow at the front through PutBitStringToBytes; element
                ' positions follow the version rule described in WriteBytesToVar.
                ReDim Bytes(-1)
                For i As Integer = 0 To CInt(var.Datatype.count - 1)
                    If D.IODDVersion = "1.0" Then
                        ReadBytesFromArrayElement(Bytes, var, i, i)
                    Else
                        ReadBytesFromArrayElement(Bytes, var, i, CInt(var.Datatype.count - 1 - i))
                    End If
                Next

        End Select
    End Sub
    ''' <summary>
    ''' Builds one record item as a big-endian byte string and ORs it into Bytes at the item's
    ''' bitOffset through PutBitStringToBytes. Unlike the simple Boolean case, only "true" or "1"
    ''' gives 1 here, and any other text gives 0. Types not listed leave Bytes unchanged.
    ''' </summary>
    Private Sub ReadBytesFromRecordItems(ByRef Bytes() As Byte, ByRef RecordItem As clsIODD.s_RecordItem)
        Dim Byte1() As Byte
        Select Case RecordItem.SimpleDatatype.xsitype
            Case "BooleanT"
                ReDim Byte1(0)
                Select Case RecordItem._InstanceValue
                    Case "false", "0"
                        Byte1(0) = 0
                    Case "true", "1"
                        Byte1(0) = 1
                    Case Else
                        Byte1(0) = 0
                End Select
                PutBitStringToBytes(Bytes, Byte1, CInt(RecordItem.bitOffset), 1)
            Case "IntegerT"
                ReDim Byte1(CInt((RecordItem.SimpleDatatype.bitLength + 7) \ 8 - 1))
                Dim Byte2() As Byte
                Dim b As Byte
                Dim lValue As Long = CLng(Val(RecordItem._InstanceValue))
                ' BitConverter gives the Long in little-endian order, least significant byte
                ' first. The loop copies the low bytes in reverse to make them big-endian and
                ' masks the top byte to bitLength Mod 8 bits. The mask matters because
                ' PutBitStringToBytes only ORs, so leftover sign bits of a negative value would
                ' set bits of the neighbouring field. Example: -2 with bitLength 4 gives &HFE,
                ' masked with 15 to &H0E.
                Byte2 = BitConverter.GetBytes(lValue)
                For j As Integer = 0 To Byte1.Length - 1
                    If j = Byte1.Length - 1 Then
                        b = CByte(RecordItem.SimpleDatatype.bitLength Mod 8)
                        If b > 0 Then
                            Byte2(j) = CByte(Byte2(j) And CLng((2 ^ b) - 1))
                        End If
                    End If
                    Byte1(Byte1.Length - 1 - j) = Byte2(j)
                Next
                PutBitStringToBytes(Bytes, Byte1, CInt(RecordItem.bitOffset), CInt(RecordItem.SimpleDatatype.bitLength))
            Case "UIntegerT"
                ReDim Byte1(CInt((RecordItem.SimpleDatatype.bitLength + 7) \ 8 - 1))
                Dim i As Integer
                Dim uValue As ULong = CULng(Val(RecordItem._InstanceValue))
                For i = Byte1.Length - 1 To 0 Step -1
                    Byte1(i) = CByte(uValue And 255UL)
                    uValue >>= 8
                Next
                PutBitStringToBytes(Bytes, Byte1, CInt(RecordItem.bitOffset), CInt(RecordItem.SimpleDatatype.bitLength))
            Case "Float32T"
                Dim sValue As Single
                sValue = CSng(Val(GetVal(RecordItem._InstanceValue)))
                Byte1 = BitConverter.GetBytes(sValue)
                Array.Reverse(Byte1)
                PutBitStringToBytes(Bytes, Byte1, CInt(RecordItem.bitOffset), 32)
            Case "StringT"
                Byte1 = System.Text.Encoding.UTF8.GetBytes(RecordItem._InstanceValue)
                ReDim Preserve Byte1(RecordItem.SimpleDatatype.fixedLength - 1)
                PutBitStringToBytes(Bytes, Byte1, CInt(RecordItem.bitOffset), RecordItem.SimpleDatatype.fixedLength * 8)
            Case "OctetStringT"
                ReDim Byte1(RecordItem.SimpleDatatype.fixedLength - 1)
                Dim cd() As String
                cd = GetOctets(RecordItem._InstanceValue)
                Dim i As Integer
                For i = 0 To Byte1.Length - 1
                    ' Octets beyond the parsed ones keep the 0 from ReDim.
                    If i < cd.Length Then Byte1(i) = CByte(Val(cd(i)))
                Next
                PutBitStringToBytes(Bytes, Byte1, CInt(RecordItem.bitOffset), RecordItem.SimpleDatatype.fixedLength * 8)
            Case "TimeT"
                ReDim Byte1(7)
                Dim t As Date
                Dim t0 As Date
                t = DateTime.Parse(RecordItem._InstanceValue)
                t0 = DateTime.Parse("1900-01-01 0:00:00 AM")
                Dim ms As Long
                Dim ns As ULong
                Dim i As Integer
                ' Same seconds and millisecond-fraction encoding as the TimeT case of
                ' ReadBytesFromVar, written as 64 bits at the item's bitOffset.
                ms = DateDiff(DateInterval.Second, t0, t)
                For i = 0 To 3
                    Byte1(3 - i) = CByte(ms And 255)
                    ms >>= 8
                Next
                ns = CULng(t.Millisecond)
                ns = CULng(4294967.296 * ns)
                For i = 0 To 3
                    Byte1(7 - i) = CByte(ns And 255UL)
                    ns >>= 8
                Next
                PutBitStringToBytes(Bytes, Byte1, CInt(RecordItem.bitOffset), 64)
            Case "TimeSpanT"
                ReDim Byte1(7)
                Dim xValue As String
                If RecordItem._InstanceValue <> "" Then
                    xValue = Mid$(RecordItem._InstanceValue, 3, RecordItem._InstanceValue.Length - 3)
                Else
                    xValue = "0"
                End If
                Dim dVal As Double = GetValSingle(xValue)
                Dim lbase As Long = CLng(Int(dVal))
                Dim lfrac As Long = CLng((dVal - lbase) * 2 ^ 32)
                Dim i As Integer
                For i = 0 To 3
                    Byte1(3 - i) = CByte(lbase And 255)
                    lbase >>= 8
                Next
                For i = 0 To 3
                    Byte1(7 - i) = CByte(lfrac And 255)
                    lfrac >>= 8
                Next
                PutBitStringToBytes(Bytes, Byte1, CInt(RecordItem.bitOffset), 64)
        End Select
    End Sub
    ''' <summary>
    ''' Encodes array element ix at position pos. The element is placed pos times its bit width,
    ''' from GetBitLengthOfType, above the least significant bit; Float32T uses a fixed width of 32.
    ''' Booleans become 0 only for "false" and 1 for anything else.
    ''' </summary>
    Private Sub ReadBytesFromArrayElement(ByRef Bytes() As Byte, ByRef var As clsIODD.s_Variable, ByVal ix As Integer, ByVal pos As Integer)
        Dim Byte1() As Byte
        Select Case var.Datatype.SimpleDatatype.xsitype
            Case "BooleanT"
                ReDim Byte1(0)
                Select Case var._InstanceValue(ix)
                    Case "false"
                        Byte1(0) = 0
                    Case Else
                        Byte1(0) = 1
                End Select
                PutBitStringToBytes(Bytes, Byte1, pos * GetBitLengthOfType(var.Datatype.SimpleDatatype), 1)
            Case "IntegerT"
                ReDim Byte1(CInt((var.Datatype.SimpleDatatype.bitLength + 7) \ 8 - 1))
                Dim Byte2() As Byte
                Dim b As Byte
                Dim lValue As Long = CLng(Val(var._InstanceValue(ix)))
                Byte2 = BitConverter.GetBytes(lValue)
                For j As Integer = 0 To Byte1.Length - 1
                    If j = Byte1.Length - 1 Then
                        b = CByte(var.Datatype.SimpleDatatype.bitLength Mod 8)
                        If b > 0 Then
                            Byte2(j) = CByte(Byte2(j) And CLng((2 ^ b) - 1))
                        End If
                    End If
                    Byte1(Byte1.Length - 1 - j) = Byte2(j)
                Next
                PutBitStringToBytes(Bytes, Byte1, pos * GetBitLengthOfType(var.Datatype.SimpleDatatype), GetBitLengthOfType(var.Datatype.SimpleDatatype))
            Case "UIntegerT"
                ReDim Byte1(CInt((var.Datatype.SimpleDatatype.bitLength + 7) \ 8 - 1))
                Dim i As Integer
                Dim uValue As ULong = CULng(Val(var._InstanceValue(ix)))
                For i = Byte1.Length - 1 To 0 Step -1
                    Byte1(i) = CByte(uValue And 255UL)
                    uValue >>= 8
                Next
                PutBitStringToBytes(Bytes, Byte1, pos * GetBitLengthOfType(var.Datatype.SimpleDatatype), GetBitLengthOfType(var.Datatype.SimpleDatatype))
            Case "Float32T"
                Dim sValue As Single
                sValue = CSng(Val(GetVal(var._InstanceValue(ix))))
                Byte1 = BitConverter.GetBytes(sValue)
                Array.Reverse(Byte1)
                PutBitStringToBytes(Bytes, Byte1, pos * 32, 32)

            Case "StringT"
                Byte1 = System.Text.Encoding.UTF8.GetBytes(var._InstanceValue(ix))
                ReDim Preserve Byte1(var.Datatype.SimpleDatatype.fixedLength - 1)
                PutBitStringToBytes(Bytes, Byte1, pos * GetBitLengthOfType(var.Datatype.SimpleDatatype), GetBitLengthOfType(var.Datatype.SimpleDatatype))
            Case "OctetStringT"
                ReDim Byte1(var.Datatype.SimpleDatatype.fixedLength - 1)
                ' Octets are read one after another with Val, each time dropping the text up to
                ' the next space, so the input is expected to be space-separated. Once the last
                ' item has been taken, the remaining octets become 0.
                Dim s As String
                s = var._InstanceValue(ix)
                Dim i As Integer
                For i = 0 To Byte1.Length - 1
                    Byte1(i) = CByte(Val(s))
                    If InStr(s, " ") > 0 Then
                        s = Mid$(s, InStr(s, " ") + 1)
                    Else
                        s = ""
                    End If
                Next
                PutBitStringToBytes(Bytes, Byte1, pos * GetBitLengthOfType(var.Datatype.SimpleDatatype), GetBitLengthOfType(var.Datatype.SimpleDatatype))
            Case "TimeT"
                ReDim Byte1(7)
                Dim t As Date
                Dim t0 As Date
                t = DateTime.Parse(var._InstanceValue(ix))
                t0 = DateTime.Parse("1900-01-01 0:00:00 AM")
                Dim ms As Long
                Dim ns As ULong
                Dim i As Integer
                ms = DateDiff(DateInterval.Second, t0, t)
                For i = 0 To 3
                    Byte1(3 - i) = CByte(ms And 255)
                    ms >>= 8
                Next
                ns = CULng(t.Millisecond)
                ns = CULng(4294967.296 * ns)
                For i = 0 To 3
                    Byte1(7 - i) = CByte(ns And 255UL)
                    ns >>= 8
                Next
                PutBitStringToBytes(Bytes, Byte1, pos * GetBitLengthOfType(var.Datatype.SimpleDatatype), GetBitLengthOfType(var.Datatype.SimpleDatatype))
            Case "TimeSpanT"
                ReDim Byte1(7)
                Dim xValue As String
                If var._InstanceValue(ix) <> "" Then
                    xValue = Mid$(var._InstanceValue(ix), 3, var._InstanceValue(ix).Length - 3)
                Else
                    xValue = "0"
                End If
                Dim dVal As Double = GetValSingle(xValue)
                Dim lbase As Long = CLng(Int(dVal))
                Dim lfrac As Long = CLng((dVal - lbase) * 2 ^ 32)
                Dim i As Integer
                For i = 0 To 3
                    Byte1(3 - i) = CByte(lbase And 255)
                    lbase >>= 8
                Next
                For i = 0 To 3
                    Byte1(7 - i) = CByte(lfrac And 255)
                    lfrac >>= 8
                Next
                PutBitStringToBytes(Bytes, Byte1, pos * GetBitLengthOfType(var.Datatype.SimpleDatatype), GetBitLengthOfType(var.Datatype.SimpleDatatype))

            Case Else
                Stop
        End Select
    End Sub
    ''' <summary>
    ''' ORs data, a right-aligned big-endian bit string, into Bytes so that its lowest bit lands
    ''' bitOffset bits above the least significant bit of the last byte. The target bits must
    ''' already be zero, because nothing is cleared. Bytes is grown at its front when the field
    ''' reaches past its first byte, so offsets already written keep their meaning. Example: data
    ''' {&amp;HBC}, bitOffset 4 and bitLength 8 turn Bytes {0, 0} into {&amp;H0B, &amp;HC0}.
    ''' </summary>
    Private Sub PutBitStringToBytes(ByRef Bytes() As Byte, ByVal data() As Byte, ByVal bitOffset As Integer, ByVal bitLength As Integer)
        'Diese Function schreibt in die Bytes eins Bitstring data an die Position bitOffset mit der Größe bitLength

        Dim bitRight As Integer
        'Länge Rechtsshift

        Dim ix As Integer
        Dim cValue As Byte
        Dim nValue As Byte
        Dim diff As Integer
        ' Growing example: with a one-byte buffer, bitOffset 8 and bitLength 8, the last bit falls
        ' in byte 1. So diff is 1, the old byte moves to index 1 and index 0 is cleared.
        If (bitOffset + bitLength - 1) \ 8 > Bytes.Length - 1 Then
            'Byte unten (höherwertig) erweitern, wenn bitOffset + bitlength -1 > größten Index
            diff = (bitOffset + bitLength - 1) \ 8 - (Bytes.Length - 1)
            ix = Bytes.Length
            ReDim Preserve Bytes((bitOffset + bitLength - 1) \ 8)
            ' Copies from the end downwards, so each old byte is read before the shift can
            ' overwrite it.
            For i As Integer = 0 To ix - 1
                Bytes(Bytes.Length - 1 - i) = Bytes(Bytes.Length - 1 - i - diff)
            Next
            For i As Integer = 0 To diff - 1
                Bytes(i) = 0
            Next
        End If
        bitRight = bitOffset Mod 8
        ' When bitRight plus bitLength spill into one more byte than data has, a zero byte is put
        ' in front to take the bits shifted out at the top. With bitRight 4, data {&HBC} becomes
        ' {0, &HBC}.
        If (bitRight + bitLength - 1) \ 8 > data.Length - 1 Then
            'Byte unten (höherwertig) erweitern, rechter Anteil bei bitOffset Mod 8 >0
            'oder wenn bitlength größer als Reihenfolge des höchsten Bytes
            ReDim Preserve data(data.Length)
            For i As Integer = data.Length - 1 To 1 Step -1
                data(i) = data(i - 1)
            Next
            data(0) = 0
        End If

        ' Shifts the whole string left by bitRight, from the least significant byte upwards,
        ' carrying each byte's top bits (cValue) into the next byte through nValue. With {0, &HBC}
        ' and bitRight 4 this gives {&H0B, &HC0}.
        If bitRight > 0 Then
            'Links shift
            nValue = 0
            For i As Integer = data.Length - 1 To 0 Step -1
                cValue = CByte(data(i) >> ((8 - bitRight) And 7))                       'links shift byte und verodern
                data(i) = CByte(data(i) << (bitRight And 7))                         'rechts shift byte und veroder hinzu

                data(i) = CByte(data(i) Or nValue)
                nValue = cValue
                ' Bytes.Length - bitOffset \ 8 - data.Length + i aligns the last data byte with
                ' the byte that holds bitOffset, counted from the end of Bytes.
                Bytes(Bytes.Length - bitOffset \ 8 - data.Length + i) = CByte(Bytes(Bytes.Length - bitOffset \ 8 - data.Length + i) Or data(i))
            Next
        Else
            For i As Integer = data.Length - 1 To 0 Step -1
                Bytes(Bytes.Length - bitOffset \ 8 - data.Length + i) = CByte(Bytes(Bytes.Length - bitOffset \ 8 - data.Length + i) Or data(i))
            Next

        End If
    End Sub
    ''' <summary>
    ''' Returns the display text of the variable, record item or array element described by VIR. A
    ''' positive subindex of a RecordT selects the record item. A positive subindex of any other
    ''' type selects array element subindex - 1 with the element's simple type, and subindex 0 uses
    ''' the variable itself. Selector then picks the instance, default or device string, which is
    ''' formatted by single values, display format, gradient and offset.
    ''' </summary>
    Public Function GetIODtoDisplay(ByRef D As clsDevice, ByVal VIR As clsStructuredTables.s_VariableInRow, ByVal Selector As clsDataTypes.e_Value, ByVal Mode As clsDataTypes.e_GetIODtoDisplayMode) As String
        Dim var As clsIODD.s_Variable = Nothing
        Dim ri As clsIODD.s_RecordItem = Nothing
        Dim sv() As clsIODD.s_SingleValue = Nothing
        Dim vr() As clsIODD.s_ValueRange = Nothing
        Dim dv As String = ""
        Dim v As String = ""
        Dim dvs As String = ""

        Dim xsitype As String = ""
        Dim bitlength As Integer = 0
        If VIR.subindex > 0 Then
            var = D(VIR.VariableId)
            If var.Datatype.xsitype = "RecordT" Then
                ri = D.GetRecordItem(VIR.VariableId, VIR.subindex)
                sv = ri.SimpleDatatype.SingleValue
                vr = ri.SimpleDatatype.ValueRange
                dv = ri._defaultValue
                v = ri._InstanceValue
                dvs = ri._DeviceValue
                xsitype = ri.SimpleDatatype.xsitype
                bitlength = CInt(ri.SimpleDatatype.bitLength)
            Else
                sv = var.Datatype.SimpleDatatype.SingleValue
                vr = var.Datatype.SimpleDatatype.ValueRange
                dv = var.defaultValue
                v = var._InstanceValue(VIR.subindex - 1)
                dvs = var._DeviceValue(VIR.subindex - 1)
                xsitype = var.Datatype.SimpleDatatype.xsitype
                bitlength = CInt(var.Datatype.SimpleDatatype.bitLength)
            End If
        Else
            var = D(VIR.VariableId)
            sv = var.Datatype.SingleValue
            vr = var.Datatype.ValueRange
            dv = var.defaultValue
            v = var._InstanceValue(0)
            dvs = var._DeviceValue(0)
            xsitype = var.Datatype.xsitype
            bitlength = CInt(var.Datatype.bitLength)
        End If

        ' Missing lists become empty arrays so the Length checks below work.
        If IsNothing(sv) Then ReDim sv(-1)
        If IsNothing(vr) Then ReDim vr(-1)

        Select Case Selector
            Case e_Value.DefaultValue
                v = dv
            Case e_Value.Value, e_Value.ValueNumeric
            Case e_Value.Device
                v = dvs
            Case Else
                Return ""
        End Select
        ' A "####" from a failed decode is shown as it is.
        If v = "####" Then Return v

        ' When the type defines single values, a matching value is shown by its text from
        ' D.GetText, and NormBool lets "true" match a single value written as "1". If there is no
        ' match and the type has no value ranges, the value is shown as "# value #". With value
        ' ranges it falls through to the numeric formatting below. An empty value returns an empty
        ' string here.
        If Selector <> e_Value.ValueNumeric Then
            If sv.Length > 0 Then
                If IsNothing(v) Then Return ""
                If v = "" Then Return ""

                For Each s As clsIODD.s_SingleValue In sv
                    If NormBool(v) = NormBool(s.value) Then
                        If Mode = e_GetIODtoDisplayMode.ShowOnlyValueRange Then Return ""
                        Return D.GetText(s.Name.textId)
                    End If
                Next
                If Mode = e_GetIODtoDisplayMode.ShowOnlySingleValue Then
                    Return ""
                End If
                If vr.Length = 0 Then
                    Return "# " & v & " #"
                End If

            End If
        End If

        ' Button rows show a marker with the button value instead of the variable's value.
        If VIR.displayFormat = "Button" Then
            Return "#ButtonValue=" & VIR.buttonValue
        End If

        Select Case xsitype
            Case "BooleanT"
                If Selector = e_Value.ValueNumeric Then
                    If v = "true" Then
                        Return "1"
                    Else
                        Return "0"
                    End If
                End If

                ' Dec, Hex and Bin show Booleans as 0 or 1, with an "h" or "b" suffix for the last
                ' two; any other format shows the stored "true" or "false".
                Select Case VIR.displayFormat
                    Case "Dec"
                        If v = "false" Then
                            Return "0"
                        Else
                            Return "1"
                        End If
                    Case "Hex"
                        If v = "false" Then
                            Return "0h"
                        Else
                            Return "1h"
                        End If
                    Case "Bin"
                        If v = "false" Then
                            Return "0b"
                        Else
                            Return "1b"
                        End If
                    Case Else
                        Return v
                End Select
            ' An empty value counts as 0. Without a gradient the stored integer is shown;
            ' otherwise the text shows offset + gradient * value with four decimals. For example,
            ' offset 0, gradient 0.1 and value 25 give 2.5, shown as "2.5000" in an English UI
            ' culture.
            Case "IntegerT"
                If v = "" Then v = CStr(0)
                Select Case VIR.displayFormat
                    Case "Hex"
                        Return IntToHex(v, bitlength)
                    Case "Bin"
                        Return IntToBin(v, bitlength)
                    Case Else
                        If VIR.gradient = 0.0# Then
                            Return v
                        Else
                            Return DisplayFormatSingle(VIR.offset + VIR.gradient * CDbl(v))
                        End If
                End Select
            Case "UIntegerT"
                If v = "" Then v = CStr(0)
                Select Case VIR.displayFormat
                    Case "Hex"
                        Return IntToHex(v, bitlength)
                    Case "Bin"
                        Return IntToBin(v, bitlength)
                    ' Event rows hand the raw number to EventToString together with the subindex,
                    ' which tells the flag byte apart from the event code.
                    Case "Event"
                        Return EventToString(D, v, VIR.VariableId, VIR.subindex)
                    Case Else

                        If VIR.gradient = 0.0# Then
                            Return CStr(Val(v))
                        Else
                            Return DisplayFormatSingle(VIR.offset + VIR.gradient * CDbl(v))
                        End If
                End Select
            ' GetValSingle reads the stored Single text with either decimal separator. An empty
            ' value is replaced by "0" first because Double.Parse rejects empty text.
            Case "Float32T"
                If v = "" Then v = "0"
                If VIR.gradient = 0.0# Then
                    Return DisplayFormatSingle(GetValSingle(v))
                Else
                    Return DisplayFormatSingle(VIR.offset + VIR.gradient * GetValSingle(v))
                End If

            Case "StringT"
                Return v
            Case "OctetStringT"
                Select Case VIR.displayFormat
                    Case "Hex"
                        Return OctetStringToHex(v)
                    Case "Bin"
                        Return OctetStringToBin(v)
                    Case Else
                        Return OctetStringToDec(v)
                End Select
            Case "TimeT"
                Return v
            ' Drops "PT" and "S" the same way ReadBytesFromVar does, then formats the seconds like
            ' a Float32T.
            Case "TimeSpanT"
                Dim w As String
                If v <> "" Then
                    w = Mid(v, 3, v.Length - 3)
                Else
                    w = "0"
                End If
                If VIR.gradient = 0.0# Then
                    Return DisplayFormatSingle(GetValSingle(w))
                Else
                    Return DisplayFormatSingle(VIR.offset + VIR.gradient * GetValSingle(w))
                End If
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Shows (bitLength + 3) \ 4 hex digits. Hex$ of a negative Long is two's complement, so -1
    ''' with bitLength 12 gives "0xFFF".
    ''' </summary>
    Private Function IntToHex(ByVal Value As String, ByVal bitLength As Integer) As String
        Dim l As Long = CLng(Val(Value))
        Dim s As String
        s = "0x" & Right("0000000000000000" & Hex$(l), (bitLength + 3) \ 4)
        Return s
    End Function
    ''' <summary>
    ''' Convert.ToString(l, 2) gives 64-bit two's complement for negative values, so -2 with
    ''' bitLength 4 gives "0b1110".
    ''' </summary>
    Private Function IntToBin(ByVal Value As String, ByVal bitLength As Integer) As String
        Dim l As Long = CLng(Val(Value))
        Dim bin As String
        Dim s As String
        bin = ""
        ' 64 zeros pad short results to bitLength digits, so 5 with bitLength 8 gives
        ' "0b00000101".
        For i As Integer = 0 To 63
            bin = bin & "0"
        Next
        s = "0b" & Right(bin & Convert.ToString(l, 2), bitLength)
        Return s
    End Function
    ''' <summary>
    ''' Each octet is right-aligned in three characters, with commas between them, so "1,255" gives
    ''' "  1,255".
    ''' </summary>
    Private Function OctetStringToDec(ByVal Value As String) As String
        Dim v() As String = GetOctets(Value)
        Dim xw As String = ""
        Dim w As Integer
        For Each s As String In v
            w = CInt(Val(s))
            xw = xw & Right("  " & w, 3) & ","
        Next
        If xw.Length > 0 Then xw = Mid$(xw, 1, xw.Length - 1)
        Return xw
    End Function
    ''' <summary>
    ''' Each octet becomes "0x" and two lowercase hex digits, with commas between them, so "1,255"
    ''' gives "0x01,0xff".
    ''' </summary>
    Private Function OctetStringToHex(ByVal Value As String) As String
        Dim v() As String = GetOctets(Value)
        Dim xw As String = ""
        Dim w As Integer
        For Each s As String In v
            w = CInt(Val(s))
            xw = xw & "0x" & Right("0" & Convert.ToString(w, 16), 2) & ","
        Next
        If xw.Length > 0 Then xw = Mid$(xw, 1, xw.Length - 1)
        Return xw
    End Function
    ''' <summary>
    ''' Each octet becomes "0b" and eight binary digits, with spaces between them, so "5" gives
    ''' "0b00000101".
    ''' </summary>
    Private Function OctetStringToBin(ByVal Value As String) As String
        Dim v() As String = GetOctets(Value)
        Dim xw As String = ""
        Dim w As Integer
        For Each s As String In v
            w = CInt(Val(s))
            xw = xw & "0b" & Right("0000000" & Convert.ToString(w, 2), 8) & " "
        Next
        If xw.Length > 0 Then xw = Mid$(xw, 1, xw.Length - 1)
        Return xw
    End Function
    ''' <summary>
    ''' Splits an octet list into decimal strings. A comma is used as separator while one is left,
    ''' otherwise a space, and each part is trimmed; items starting with "0x" are converted from
    ''' hex. Example: "0x10, 2 3" gives "16", "2" and "3". Empty or blank text gives an empty array.
    ''' </summary>
    Private Function GetOctets(ByVal OctetString As String) As String()
        Dim s() As String
        ReDim s(-1)

        Dim h As String = Trim(OctetString)
        If h = "" Then Return s
        Do While InStr(h, " ") > 0 Or InStr(h, ",") > 0
            ReDim Preserve s(s.Length)
            If InStr(h, ",") > 0 Then
                s(s.Length - 1) = Mid(h, 1, InStr(h, ",") - 1)
                h = Trim(Mid$(h, InStr(h, ",") + 1))
            Else
                s(s.Length - 1) = Mid(h, 1, InStr(h, " ") - 1)
                h = Trim(Mid$(h, InStr(h, " ") + 1))
            End If
        Loop
        ReDim Preserve s(s.Length)
        s(s.Length - 1) = h
        For i As Integer = 0 To s.Length - 1
            If LCase(Mid(s(i), 1, 2)) = "0x" Then
                s(i) = CStr(Val("&H" & Mid(s(i), 3)))
            End If

        Next
        Return s
    End Function
    ''' <summary>
    ''' Builds event text for an event variable. Subindex 1 holds a flag byte: bits 0-2 choose Phy,
    ''' DL, AL or Application, bits 4-5 choose Message, Warning or Error, and bits 6-7 appearing or
    ''' disappearing. For example, 212 (binary 11010100) gives "Application Message appears". Any
    ''' other subindex is an event code looked up with D.GetEvent, whose name text gets its {n}
    ''' placeholders filled. A zero flag byte, or a zero code together with zero flags, gives an
    ''' empty string.
    ''' </summary>
    Private Function EventToString(ByRef D As clsDevice, ByVal Value As String, ByVal VariableId As String, ByVal subindex As Integer) As String
        If IsNothing(Value) Then Return ""
        If subindex = 1 Then
            'EventFlags return button=2
            If CDbl(Value) = 0.0# Then Return ""
            Dim s As String = ""
            Select Case CLng(Val(Value)) And 7
                Case 1 : s = s & "Phy "
                Case 2 : s = s & "DL "
                Case 3 : s = s & "AL "
                Case 4 : s = s & "Application "
                Case Else : s = s & "# "
            End Select
            Select Case (CLng(Val(Value)) And 48) >> 4
                Case 1 : s = s & "Message "
                Case 2 : s = s & "Warning "
                Case 3 : s = s & "Error "
                Case Else : s = s & "# "
            End Select
            Select Case (CLng(Val(Value)) And 192) >> 6
                Case 1 : s = s & ""
                Case 2 : s = s & "disappers"
                Case 3 : s = s & "appears"
                Case Else : s = s & "# "
            End Select
            Return s
        Else
            If CDbl(Value) = 0.0# And Val(D.VariableValue(VariableId, 1, False)) = 0.0# Then Return ""

            Dim ev As clsIODD.s_Event
            ev = D.GetEvent(CInt(Value))
            If Not IsNothing(ev) Then
                Dim s1 As String
                Dim ix As Integer = 0
                Dim ib2 As Integer
                Dim ivar As Integer
                s1 = D.GetText(ev.Name.textId)
                Do
                    ' Each "{n}" is replaced by the formatted value of UIRef entry n, with Val
                    ' reading n from the text after the brace. The search resumes after the
                    ' inserted text, so a "{" inside a replacement is not expanded again. Example:
                    ' "Level {1}", with entry 1 formatted as "12 mA", gives "Level 12 mA".
                    ix = InStr(ix + 1, s1, "{")
                    If ix = 0 Then Exit Do
                    ivar = CInt(Val(Mid(s1, ix + 1)))
                    ib2 = InStr(ix + 1, s1, "}")
                    If ib2 = 0 Then Exit Do
                    Dim ph As String = GetPlaceHolderValue(D, ev, ivar)
                    s1 = Mid(s1, 1, ix - 1) & ph & Mid(s1, ib2 + 1)
                    ix = ix - 1 + ph.Length

                Loop
                Return s1
            End If
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Formats the i-th UIRef of the event, counted from 1, as a temporary table row through
    ''' GetIODtoDisplay with ShowAll, and appends the unit abbreviation when there is one. An event
    ''' without references, or an i beyond their count, gives "###".
    ''' </summary>
    Private Function GetPlaceHolderValue(ByRef D As clsDevice, ByRef E As clsIODD.s_Event, ByVal i As Integer) As String
        If IsNothing(E.UIRef) Then Return "###"
        If i > E.UIRef.Length Then Return "###"
        Dim v As clsStructuredTables.s_VariableInRow
        v = Nothing
        v.displayFormat = E.UIRef(i - 1).displayFormat
        v.gradient = Val(E.UIRef(i - 1).gradient)
        v.offset = Val(E.UIRef(i - 1).offset)
        v.subindex = E.UIRef(i - 1).subindex
        v.unit = D.GetUnitAbbr(E.UIRef(i - 1).unitCode)
        v.VariableId = E.UIRef(i - 1).variableId
        Dim s As String
        s = GetIODtoDisplay(D, v, e_Value.Value, e_GetIODtoDisplayMode.ShowAll)
        If v.unit <> "" Then s = s & " " & v.unit
        Return s
    End Function
    ''' <summary>
    ''' Bit width of one packed element of a simple type, used for array positions: Boolean 1,
    ''' Float32T 32, time types 64, strings 8 * fixedLength and integers their bitLength. Any other
    ''' type reaches Stop.
    ''' </summary>
    Public Function GetBitLengthOfType(ByVal sdt As clsIODD.s_SimpleDatatype) As Integer
        Select Case sdt.xsitype
            Case "BooleanT"
                Return 1
            Case "IntegerT"
                Return CInt(sdt.bitLength)
            Case "UIntegerT"
                Return CInt(sdt.bitLength)
            Case "Float32T"
                Return 32
            Case "StringT"
                Return sdt.fixedLength * 8
            Case "OctetStringT"
                Return sdt.fixedLength * 8
            Case "TimeT"
                Return 64
            Case "TimeSpanT"
                Return 64
        End Select
        Stop
    End Function
    ''' <summary>
    ''' Four decimals with the separator of the UI culture, so 2.5 gives "2.5000" in English and
    ''' "2,5000" in German.
    ''' </summary>
    Private Function DisplayFormatSingle(ByVal wert As Double) As String
        Dim C As New System.Globalization.CultureInfo(My.Application.UICulture.ToString)
        Dim s As String
        s = wert.ToString("F4", C)
        Return s
    End Function
    ''' <summary>
    ''' Parses user input for the target chosen as in GetIODtoDisplay, checks it and stores it with
    ''' D.VariableValue and Check False. It returns an empty string on success, or the
    ''' "InputErrorOutOfRange" message on rejection, in which case nothing is stored. A missing
    ''' value-range list means no range check.
    ''' </summary>
    Public Function GetDisplayToIOD(ByRef D As clsDevice, ByVal VIR As clsStructuredTables.s_VariableInRow, ByVal Value As String) As String
        Dim var As clsIODD.s_Variable = Nothing
        Dim ri As clsIODD.s_RecordItem = Nothing
        Dim sv() As clsIODD.s_SingleValue = Nothing
        Dim vr() As clsIODD.s_ValueRange = Nothing
        Dim xsitype As String = ""

        Dim bitLength As Integer = 0
        Dim fixedLength As Integer = 0
        If VIR.subindex > 0 Then
            var = D(VIR.VariableId)
            If var.Datatype.xsitype = "RecordT" Then
                ri = D.GetRecordItem(VIR.VariableId, VIR.subindex)
                sv = ri.SimpleDatatype.SingleValue
                vr = ri.SimpleDatatype.ValueRange
                xsitype = ri.SimpleDatatype.xsitype
                bitLength = CInt(ri.SimpleDatatype.bitLength)
                fixedLength = CInt(ri.SimpleDatatype.fixedLength)
            Else
                sv = var.Datatype.SimpleDatatype.SingleValue
                vr = var.Datatype.SimpleDatatype.ValueRange
                xsitype = var.Datatype.SimpleDatatype.xsitype
                bitLength = CInt(var.Datatype.SimpleDatatype.bitLength)
                fixedLength = CInt(var.Datatype.SimpleDatatype.fixedLength)
            End If
        Else
            var = D(VIR.VariableId)
            sv = var.Datatype.SingleValue
            vr = var.Datatype.ValueRange
            xsitype = var.Datatype.xsitype
            bitLength = CInt(var.Datatype.bitLength)
            fixedLength = CInt(var.Datatype.fixedLength)
        End If
        If IsNothing(sv) Then ReDim sv(-1)


        Select Case xsitype
            Case "BooleanT"
                ' Accepts true, false, 1 or 0 in any case, with surrounding spaces.
                Select Case Trim(LCase(Value))
                    Case "true", "1"
                        D.VariableValue(VIR.VariableId, VIR.subindex, False) = "true"
                        Return ""
                    Case "false", "0"
                        D.VariableValue(VIR.VariableId, VIR.subindex, False) = "false"
                        Return ""
                    Case Else
                        Return msg("InputErrorOutOfRange")
                End Select
            Case "IntegerT"
                Dim wert As Long
                Dim w As String
                ' GetIntValue resolves "0b" and "0x" input as two's complement of bitLength bits
                ' and reads anything else with Val.
                w = GetIntValue(Value, bitLength)

                wert = CLng(w)
                ' With a gradient, the input is an engineering value and the raw value is
                ' Int((input - offset) / gradient), computed in Decimal. For example, offset 0,
                ' gradient 0.1 and "2.5" give 25. This uses Val of the raw input, not the hex or
                ' binary result.
                If VIR.gradient <> 0.0# Then
                    Dim g As Double = 0.0#
                    Try
                        g = CDbl(Val(Value))
                        wert = CLng(Int((CDec(g) - CDec(VIR.offset)) / CDec(VIR.gradient)))
                    Catch
                        Return msg("InputErrorOutOfRange")
                    End Try
                End If
                ' The raw value must fit a signed field: bitLength 8 allows -128 to 127.
                If wert < -(2 ^ (bitLength - 1)) Then  'ungültiger Wert muss zu konvertiert werden auf kleinen Wert
                    Return msg("InputErrorOutOfRange")
                End If
                If wert > 2 ^ (bitLength - 1) - 1 Then
                    Return msg("InputErrorOutOfRange")
                End If
                ' When value ranges exist, the value must lie within at least one of them, bounds
                ' included.
                If Not IsNothing(vr) Then
                    Dim IsVR As Boolean = False
                    For Each r As clsIODD.s_ValueRange In vr
                        If wert >= CDbl(r.lowerValue) And wert <= CDbl(r.upperValue) Then
                            IsVR = True
                        End If
                    Next
                    If Not IsVR Then Return msg("InputErrorOutOfRange")

                End If
                D.VariableValue(VIR.VariableId, VIR.subindex, False) = CStr(wert)
            Case "UIntegerT"
                Dim w As String = GetUIntValue(Value)
                ' An empty result means a negative decimal input, which is rejected.
                If w = "" Then Return msg("InputErrorOutOfRange")
                Dim wert As ULong = CULng(w)
                If VIR.gradient <> 0.0# Then
                    Try
                        ' A negative scaled result fails CULng, and the Catch reports it as out of
                        ' range.
                        wert = CULng(Int((CDec(Val(Value)) - CDec(VIR.offset)) / CDec(VIR.gradient)))
                    Catch
                        Return msg("InputErrorOutOfRange")
                    End Try
                End If
                If wert < 0 Then  'ungültiger Wert muss zu konvertiert werden auf kleinen Wert
                    Return msg("InputErrorOutOfRange")
                End If
                ' The value must fit the unsigned field, so bitLength 8 allows at most 255.
                If wert > 2 ^ (bitLength) - 1 Then
                    Return msg("InputErrorOutOfRange")
                End If
                If Not IsNothing(vr) Then
                    Dim IsVR As Boolean = False
                    For Each r As clsIODD.s_ValueRange In vr
                        If wert >= CDbl(r.lowerValue) And wert <= CDbl(r.upperValue) Then
                            IsVR = True
                        End If
                    Next
                    If Not IsVR Then Return msg("InputErrorOutOfRange")

                End If
                D.VariableValue(VIR.VariableId, VIR.subindex, False) = CStr(wert)
            Case "Float32T"
                ' GetVal accepts a comma decimal and hex or binary input, and with a gradient the
                ' raw value is (input - offset) / gradient. Anything beyond ±1E+32 is rejected,
                ' and the value is stored in the current culture's text form.
                Dim wert As Single = CSng(Val(GetVal(Value)))
                If VIR.gradient <> 0.0# Then
                    wert = CSng((wert - VIR.offset) / VIR.gradient)
                End If
                If wert < -1.0E+32 Then
                    Return msg("InputErrorOutOfRange")
                End If
                If wert > 1.0E+32 Then
                    Return msg("InputErrorOutOfRange")
                End If
                If Not IsNothing(vr) Then
                    Dim IsVR As Boolean = False
                    For Each r As clsIODD.s_ValueRange In vr
                        If wert >= CDbl(Val(r.lowerValue)) And wert <= CDbl(Val(r.upperValue)) Then
                            IsVR = True
                        End If
                    Next
                    If Not IsVR Then Return msg("InputErrorOutOfRange")

                End If
                D.VariableValue(VIR.VariableId, VIR.subindex, False) = wert.ToString
            Case "StringT"
                ' Cut to fixedLength characters; ReadBytesFromVar later fits the UTF-8 bytes to
                ' fixedLength.
                If Value.Length > fixedLength Then Value = Mid(Value, 1, fixedLength)
                D.VariableValue(VIR.VariableId, VIR.subindex, False) = Value
            Case "OctetStringT"
                ' Stored as exactly fixedLength space-separated decimal octets, with missing
                ' octets becoming "0", so "1,2" with fixedLength 3 gives "1 2 0".
                D.VariableValue(VIR.VariableId, VIR.subindex, False) = GetOctetStringT(Value, fixedLength)
            Case "TimeT"
                ' The text must match one of the listed en-US formats exactly, from a date alone
                ' up to milliseconds, and is stored unchanged.
                Dim IsValue As Boolean = False
                If TestTimeT(Value, "yyyy-MM-dd") Then IsValue = True
                If TestTimeT(Value, "yyyy-MM-dd H:mm:ss") Then IsValue = True
                If TestTimeT(Value, "yyyy-MM-dd H:mm:ss.f") Then IsValue = True
                If TestTimeT(Value, "yyyy-MM-dd H:mm:ss.ff") Then IsValue = True
                If TestTimeT(Value, "yyyy-MM-dd H:mm:ss.fff") Then IsValue = True
                If Not IsValue Then
                    Return msg("InputErrorOutOfRange")
                Else
                    D.VariableValue(VIR.VariableId, VIR.subindex, False) = Value
                End If
            ' Read with Val, so only a point works as decimal separator. The value is scaled and
            ' range-checked like Float32T and stored as "PT" + seconds + "S", so "1.25" gives
            ' "PT1.25S".
            Case "TimeSpanT"
                Dim wert As Single = CSng(Val(Value))
                If VIR.gradient <> 0.0# Then
                    wert = CSng((wert - VIR.offset) / VIR.gradient)
                End If
                If wert < -1.0E+32 Then
                    Return msg("InputErrorOutOfRange")
                End If
                If wert > 1.0E+32 Then
                    Return msg("InputErrorOutOfRange")
                End If
                If Not IsNothing(vr) Then
                    Dim IsVR As Boolean = False
                    For Each r As clsIODD.s_ValueRange In vr
                        If wert >= CDbl(r.lowerValue) And wert <= CDbl(r.upperValue) Then
                            IsVR = True
                        End If
                    Next
                    If Not IsVR Then Return msg("InputErrorOutOfRange")

                End If
                Dim Ci As New System.Globalization.CultureInfo("en-US")
                D.VariableValue(VIR.VariableId, VIR.subindex, False) = "PT" & wert.ToString("0.###", Ci) & "S"
            Case Else
                Stop
        End Select
        Return ""
    End Function
    ''' <summary>
    ''' True only when ParseExact accepts the whole text in the given format; any exception gives
    ''' False.
    ''' </summary>
    Private Function TestTimeT(ByVal TimeT As String, ByVal format As String) As Boolean
        Dim dt As Date
        Dim c As New System.Globalization.CultureInfo("en-US")
        Try
            dt = DateTime.ParseExact(TimeT, format, c)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Turns input text into a signed decimal string. "0b" and "0x" input is read as an unsigned
    ''' bit pattern, and a pattern at or above 2^(bitLength - 1) is taken as two's complement:
    ''' "0b1110" with bitLength 4 gives -2, and "0xFF" with bitLength 8 gives -1. A hex text that
    ''' cannot be read gives "0". Other input is read with Val, so "12abc" gives "12".
    ''' </summary>
    Private Function GetIntValue(ByVal value As String, ByVal bitLength As Integer) As String
        value = Trim(value)

        Dim s As String
        Select Case LCase(Mid(value, 1, 2))
            Case "0b"
                value = Mid(value, 3)
                Dim i As Long
                i = 0
                For j As Integer = 0 To value.Length - 1
                    i = CLng((i << 1) + Long.Parse(value.Substring(j, 1)))
                Next
                If i >= 2 ^ (bitLength - 1) Then
                    i = CLng(i - 2 ^ (bitLength))
                End If
                Return CStr(i)
            Case "0x"
                Dim v As Long
                Try
                    v = CLng("&H" & Mid$(value, 3))
                    If v >= 2 ^ (bitLength - 1) Then
                        v = CLng(v - 2 ^ (bitLength))
                    End If
                    s = CStr(v)
                Catch
                    s = CStr(0)
                End Try
            Case Else
                Return Val(value).ToString
        End Select
        Return s

    End Function
    ''' <summary>
    ''' Unsigned counterpart of GetIntValue. "0b" and "0x" input becomes a decimal string without
    ''' sign handling, and an unreadable hex text gives "0". A negative decimal gives an empty
    ''' string, which callers treat as an error.
    ''' </summary>
    Private Function GetUIntValue(ByVal value As String) As String
        Dim s As String
        value = Trim(value)

        Select Case LCase(Mid(value, 1, 2))
            Case "0b"
                value = Mid(value, 3)
                Dim i As Integer
                i = 0
                For j As Integer = 0 To value.Length - 1
                    i = CInt((i << 1) + CInt(Integer.Parse(value.Substring(j, 1))))
                Next
                Return i.ToString
            Case "0x"
                Try
                    s = CLng("&H" & Mid$(value, 3)).ToString
                Catch
                    s = CStr(0)
                End Try
            Case Else
                If Val(value) < 0 Then
                    Return ""
                Else
                    Return Val(value).ToString
                End If
        End Select
        Return s
    End Function
    Private Function GetOctetStringT(ByVal value As String, ByVal fixedLength As Integer) As String
        Dim x() As String = GetOctets(value)
        ReDim Preserve x(fixedLength - 1)
        Dim s As String = ""
        For Each zs As String In x
            s = s & GetUIntValue(zs) & " "
        Next
        s = Trim(s)
        Return s
    End Function
    ''' <summary>
    ''' Limits of a type's raw values: IntegerT with 8 bits gives -128 to 127, UIntegerT with 8 bits
    ''' gives 0 to 255, Float32T gives ±1E+32, and other types give 0 and 0.
    ''' </summary>
    Public Function GetValueRangeOfType(ByVal xsitype As String, ByVal bitLength As Integer) As s_MinMax
        'Bestimme den Min und Max-Wert des Types, wenn nicht bestimmbar = 0
        Dim vr As s_MinMax

        Select Case xsitype
            Case "IntegerT"
                vr.Min = CSng(-2 ^ (bitLength - 1))
                vr.Max = CSng(2 ^ (bitLength - 1) - 1)
            Case "UIntegerT"
                vr.Min = 0
                vr.Max = CSng(2 ^ bitLength - 1)
            Case "Float32T"
                vr.Min = -1.0E+32
                vr.Max = 1.0E+32
            Case Else
                vr.Min = 0
                vr.Max = 0
        End Select
        Return vr
    End Function
    ''' <summary>
    ''' The separator decides the culture: text with a point is parsed as en-US and other text as
    ''' de-DE, so "2.5" and "2,5" both give 2.5. Empty text throws, which is why callers replace it
    ''' with "0" first.
    ''' </summary>
    Public Function GetValSingle(ByVal s As String) As Single
        Dim v As Double
        If InStr(s, ".") > 0 Then
            Dim c As New System.Globalization.CultureInfo("en-US")
            v = Double.Parse(s, c)
        Else
            Dim c As New System.Globalization.CultureInfo("de-DE")
            v = Double.Parse(s, c)
        End If
        Return CSng(v)
    End Function
    ''' <summary>
    ''' Makes text readable by Val, which only knows a point as decimal separator, so the first
    ''' comma becomes a point and "1,5" gives "1.5". A "0x" or "0b" prefix in either case is
    ''' converted to a decimal string instead: "0x1A" gives "26" and "0b101" gives "5". A digit
    ''' outside the base turns the result into "0".
    ''' </summary>
    Public Function GetVal(ByVal Value As String) As String
        Dim s As String
        Dim ix As Integer = InStr(Value, ",")
        Dim h As String
        h = ""
        If ix > 0 Then
            For ih As Integer = 1 To Value.Length
                If ih <> ix Then
                    h = h & Mid(Value, ih, 1)
                Else
                    h = h & "."
                End If
            Next
        Else
            h = Value
        End If
        s = h
        Dim ia As String
        If UCase(Left(Value, 2)) = "0X" Then
            ia = UCase(Right(Value, Value.Length - 2))
            For i As Integer = 0 To ia.Length - 1
                If Not ((Asc(ia.Chars(i)) >= 48 And Asc(ia.Chars(i)) <= 57) Or (Asc(ia.Chars(i)) >= 65 And Asc(ia.Chars(i)) <= 70)) Then
                    ia = "0"
                    Exit For
                End If
            Next
            s = Convert.ToUInt64(ia, 16).ToString
        End If
        Dim ib As String
        If UCase(Left(Value, 2)) = "0B" Then
            ib = UCase(Right(Value, Value.Length - 2))
            For i As Integer = 0 To ib.Length - 1
                If Not (ib(i) = "0" Or ib(i) = "1") Then
                    ib = "0"
                    Exit For
                End If
            Next
            s = Convert.ToUInt64(ib, 2).ToString
        End If
        Return s
    End Function
    ''' <summary>
    ''' Maps "true" or "false" in any case to "1" or "0" and leaves other text as it is, so single
    ''' values can be written either way and still compare equal.
    ''' </summary>
    Private Function NormBool(ByVal AnyBool As String) As String
        Select Case LCase(AnyBool)
            Case "true"
                Return "1"
            Case "false"
                Return "0"
            Case Else
                Return AnyBool
        End Select
    End Function
End Class
