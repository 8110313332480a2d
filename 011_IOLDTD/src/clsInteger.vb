' Converts signed integer parameter values whose width is the descriptor's bitLength between UI
' text, XML text, a hex listing and big-endian bytes. GetBytes writes two's complement in
' bitLength rounded up to whole bytes, and PutBytes reads that layout back and sign-extends from
' bit bitLength-1, so the two round-trip. GetValueUI and PutValueUI are inverses: enumeration
' names come first, then hex or binary display, otherwise gradient and offset scaling. PutValueUI
' also accepts 0x and 0b prefixes and passes each number through CheckRange, which clamps to the
' descriptor's range or to the signed span of bitLength.
Imports IOLDT_C
Imports IOLDT_DC.clsDeviceType

Public Class clsInteger
    Implements Datatype_Interface

    ''' <summary>
    ''' Descriptor shared by the methods; bitLength sets byte count, display width, sign extension
    ''' and clamping limits.
    ''' </summary>
    Private vDT As clsSimpleDatatype

    Sub New(ByRef DT As clsSimpleDatatype)
        Me.vDT = DT
    End Sub
    Public Function GetBytes(ByVal Value As String) As Byte() Implements Datatype_Interface.GetBytes
        Dim i As Integer
        If IsNothing(Value) Then Return Nothing
        Dim resultBytes() As Byte
        ' Byte count is bitLength rounded up to whole bytes, e.g. 12 bits give 2 bytes and 32 bits
        ' give 4.
        ReDim resultBytes(((vDT.bitLength + 7) \ 8) - 1)
        Dim templong As Long
        Try
            ' Convert.ToInt64 rounds the Double from Val to the nearest even integer (2.5 gives
            ' 2); a value beyond the Long range throws and is written as 0.
            templong = Convert.ToInt64(Val(Value))

        Catch ex As Exception
            templong = 0
        End Try

        ' Filling runs from the last byte backwards, so the most significant byte comes first; the
        ' arithmetic shift carries the sign, so -2 in 16 bits gives FF FE.
        For i = (resultBytes.Length - 1) To 0 Step -1
            resultBytes(i) = CByte(templong And &HFF&)
            templong = templong >> 8
        Next i
        ' Bits above bitLength are cleared, as PutBytes sign-extends from bit bitLength-1: with
        ' 12 bits, -2 gives 0F FE.
        If vDT.bitLength Mod 8 > 0 Then resultBytes(0) = resultBytes(0) And CByte(2 ^ (vDT.bitLength Mod 8) - 1)

        Return resultBytes
    End Function
    Public Function GetRowData(ByVal Value As String) As String Implements Datatype_Interface.GetRowData
        Dim temp() As Byte
        ' CULng converts the string directly, so a negative or non-numeric value throws and
        ' nothing here catches it; the eight bytes are listed in BitConverter order.
        temp = System.BitConverter.GetBytes(CULng(Value))
        Dim Result As String = ""
        Dim i As Integer
        For i = 0 To temp.Length - 1
            Result &= "0x" & Right("0000" & Hex(temp(i)), 2)
            If i <> temp.Length - 1 Then Result &= ","
        Next i
        Return Result
    End Function

    Public Function GetValueUI(ByVal Value As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As String Implements Datatype_Interface.getValueUI
        Dim i As Integer

        If IsNothing(Value) Then Return ""

        ''zuerst Enum-Liste durchsuchen:
        If Not IsNothing(vDT.SingleValue) Then
            For i = 0 To (vDT.SingleValue.Length - 1)
                If Value = vDT.SingleValue(i).Value Then
                    Return vDT.SingleValue(i).Name
                End If
            Next i
        End If

        ''ansonsten untersuchen, ob displayFormat oder gradient und offset vorgegeben:
        Select Case Mid(displayFormat, 1, 3)
            ' The first three characters of displayFormat choose the rendering. "Hex" and "Bin"
            ' return at once, without gradient or offset; any other text falls through to decimal
            ' scaling.
            Case "Hex"
                Select Case vDT.bitLength
                    Case 1 To 8
                        If (Val(Value)) >= 0 Then
                            Return "0x" & HEX2(CByte(Value))
                        Else
                            ' Negative values are shown as two's complement at the width class:
                            ' adding 256 maps -1 to 255, displayed as 0xFF.
                            Return "0x" & HEX2(CByte(256 + Val(Value)))
                        End If
                    Case 9 To 16
                        If (Val(Value)) >= 0 Then
                            Return "0x" & HEX4(CInt(Value))
                        Else
                            Return "0x" & HEX4(CInt(65536 + Val(Value)))
                        End If
                    Case 17 To 32
                        If (Val(Value)) >= 0 Then
                            Return "0x" & HEX8(CUInt(Value))
                        Else
                            ' 4294967295 + v + 1 equals 2^32 + v, so -1 becomes FFFFFFFF.
                            Return "0x" & HEX8(CUInt(4294967295 + Val(Value) + 1))
                        End If
                    Case 33 To 64
                        ' Widths above 32 bits have no hex rendering and show the placeholder
                        ' ####.
                        Return "####"

                    Case Else
                        Return ""

                End Select

            Case "Bin"
                Dim tlng As ULong
                ' Only values above zero are rendered in binary; zero, negatives and 64-bit types
                ' show ####.
                If Val(Value) > 0 Then
                    tlng = CULng(Value)
                Else
                    Return "####"
                End If
                If vDT.bitLength = 64 Then
                    Return "####"
                End If
                Dim bins As String = ""
                ' Exactly bitLength digits are built from the lowest bit upwards and prepended, so
                ' leading zeros fill the width: "5" with 8 bits gives 0b00000101.
                For i = 0 To vDT.bitLength - 1
                    bins = (tlng Mod 2).ToString & bins
                    tlng = tlng \ 2UL
                Next i
                Return "0b" & bins

            Case Else
        End Select
        ''untersuchen, ob displayFormat.start mit "Dec." oder gradient und offset vorgegeben:

        ''aktuellen Rohwert von Single in Double umwandeln, wegen Multplikation und Rundung
        Dim aktValue As Double = Val(Value)

        ''Umrechnungsfaktor:
        If gradient <> "" Then aktValue *= Val(gradient)
        ''Offset:
        If offset <> "" Then aktValue += Val(offset)

        ' Decimal display works as in the float type, but on a Double: a format with a period
        ' takes its decimals from the fifth character onwards. E.g. raw "7" with gradient "0.1"
        ' and format "Dec.2" shows 0.70.
        If InStr(displayFormat, ".", CompareMethod.Binary) > 0 Then
            Dim nachkomma As String
            nachkomma = Mid(displayFormat, 5)
            If nachkomma = "0" Then
                Return Format(aktValue, "###################0")
            ElseIf nachkomma = "1" Then
                Return Format(aktValue, "###################0.0")
            ElseIf nachkomma = "2" Then
                Return Format(aktValue, "###################0.00")
            ElseIf nachkomma = "3" Then
                Return Format(aktValue, "###################0.000")
            ElseIf nachkomma = "4" Then
                Return Format(aktValue, "###################0.0000")
            ElseIf nachkomma = "5" Then
                Return Format(aktValue, "###################0.00000")
            ElseIf nachkomma = "6" Then
                Return Format(aktValue, "###################0.000000")
            ElseIf nachkomma = "7" Then
                Return Format(aktValue, "###################0.0000000")
            ElseIf nachkomma = "8" Then
                Return Format(aktValue, "###################0.00000000")
            ElseIf nachkomma = "9" Then
                Return Format(aktValue, "###################0.000000000")
            Else
                Return ""
            End If
        Else
            Return aktValue.ToString
        End If

    End Function
    Public Function PutBytes(ByRef bytes() As Byte, ByRef value As String) As Datatype_Interface.eDataReadError Implements Datatype_Interface.putBytes
        Dim i As Integer
        ' Exactly as many bytes as GetBytes writes are accepted; more or fewer return the matching
        ' length error.
        If (vDT.bitLength + 7) \ 8 < bytes.Length Then Return Datatype_Interface.eDataReadError.lenOverRun
        If (vDT.bitLength + 7) \ 8 > bytes.Length Then Return Datatype_Interface.eDataReadError.lenUnderRun
        '26.06.09: Version zum binären Wandeln
        Dim i64 As Long = 0
        For i = bytes.Length - 1 To 0 Step -1
            ' Assembly is big-endian: the last byte is shifted by 0 bits and the first by
            ' (count-1)*8.
            i64 = i64 Or (CLng(bytes(i)) << ((bytes.Length - 1 - i) * 8))
        Next i


        ' Sign extension subtracts 2^bitLength when bit bitLength-1 is set, done as two
        ' subtractions of 2^(bitLength-1) so the constant stays within Long for 63 bits. E.g. with
        ' 12 bits, 0F FE is 4094, which becomes -2. Bits above bitLength must be zero, as GetBytes
        ' leaves them; 64-bit values are already signed by Long.
        If vDT.bitLength < 64 AndAlso i64 >= (1L << (vDT.bitLength - 1)) Then i64 = i64 - (1L << (vDT.bitLength - 1)) - (1L << (vDT.bitLength - 1))
        value = i64.ToString
        Return Datatype_Interface.eDataReadError.ok
    End Function
    Public Function PutRowData(ByVal input As String, ByRef xmlValue As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutRowData

    End Function

    Public Function PutValueUI(ByVal inputValue As String, ByRef xmlValue As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.putValueUI
        ''zuerst Enum-Liste durchsuchen:
        If Not (IsNothing(vDT.SingleValue)) Then                'Easy way, im singleValue sind nur Enums gespeichert.
            Dim i As Integer
            For i = 0 To (vDT.SingleValue.Length - 1)
                If inputValue = vDT.SingleValue(i).Name Or inputValue = vDT.SingleValue(i).Value Then      '19.02.15: inputValue == vDT.SingleValue(i).Value eingefügt: Bei Wiedereingabe des XML-Wertes zu UI-Fenster wrd der Wert (z.B. 3) zurückgeliefert und nicht der Name (z.B. 'CW')
                    xmlValue = vDT.SingleValue(i).Value
                    Return Datatype_Interface.eUIInputError.ok
                End If
            Next i
        End If

        ''ansonsten untersuchen, ob displayFormat oder gradient und offset vorgegeben:

        ''zuerst checken, ob Umrechnung durchzuführen:
        If Not (gradient = "") Or Not (offset = "") Then
            ''Umrechnungsfaktor:
            Dim aktRohValueDouble As Double
            ' With only an offset given, the gradient stays at 1 so only the offset is undone.
            If gradient <> "" Then aktRohValueDouble = Val(gradient) Else aktRohValueDouble = 1
            ''Offset:
            Dim aktOffsetDouble As Double = Val(offset)
            Try
                inputValue = inputValue.Replace(",", ".")           '21.07.2015: Delimiter zuweisen
                ' raw = (display - offset) / gradient, and CLng rounds halves to even; e.g. "6.5"
                ' with gradient "0.5" gives 13, while a quotient of 2.5 gives 2.
                Dim aktValueLng As Long = CLng((Val(inputValue) - aktOffsetDouble) / aktRohValueDouble)

                Return CheckRange(aktValueLng, xmlValue)

            Catch ex As Exception
                Return Datatype_Interface.eUIInputError.notValid
            End Try
        Else
            Dim aktValueLng As Long = 0
            Try
                ' Plain decimal text is tried first; text CLng cannot convert falls to the prefix
                ' handling in the Catch.
                aktValueLng = CLng(inputValue)

                Return CheckRange(aktValueLng, xmlValue)
            Catch ex As Exception
                Try
                    ' Text with 0x is reparsed with a &H prefix, e.g. "0x1F" gives 31; text with
                    ' 0b goes through Convert in base 2, e.g. "0b101" gives 5.
                    If LCase(Mid(inputValue, 1, 2)) = "0x" Then
                        aktValueLng = CLng("&H" & Mid(inputValue, 3))
                        Return CheckRange(aktValueLng, xmlValue)
                    ElseIf LCase(Mid(inputValue, 1, 2)) = "0b" Then
                        aktValueLng = Convert.ToInt64(Mid(inputValue, 3), 2)
                        Return CheckRange(aktValueLng, xmlValue)
                    End If
                Catch ex1 As Exception
                    Try
                        ' If the base-2 conversion throws, the digits are retried with a &B
                        ' prefix; text with neither prefix ends as notValid.
                        If LCase(Mid(inputValue, 1, 2)) = "0b" Then
                            aktValueLng = CLng("&B" & Mid(inputValue, 3))
                            Return CheckRange(aktValueLng, xmlValue)
                        End If
                    Catch ex2 As Exception
                        Return Datatype_Interface.eUIInputError.notValid
                    End Try
                End Try
                Return Datatype_Interface.eUIInputError.notValid
            End Try
        End If

    End Function
    ''' <summary>
    ''' Range handling matches the float type: a value inside any range is kept, lying outside
    ''' several ranges is notValid, and a single range clamps to its violated bound. Values are
    ''' compared as Long and stored without decimal handling.
    ''' </summary>
    Private Function CheckRange(ByVal Value As Long, ByRef xmlValue As String) As Datatype_Interface.eUIInputError
        If Not IsNothing(vDT.ValueRange) Then            'ValueRange-Angabe für festen numerischen Wertebereich
            Dim i As Integer
            For i = 0 To (vDT.ValueRange.Length - 1)
                If (Value) >= CLng(vDT.ValueRange(i).LowerValue) And (Value) <= CLng(vDT.ValueRange(i).UpperValue) Then
                    'Value ist in bE-Range enthalten
                    xmlValue = Value.ToString
                    Return Datatype_Interface.eUIInputError.ok
                End If
            Next i
            If vDT.ValueRange.Length > 1 Then Return Datatype_Interface.eUIInputError.notValid
            If Value < CLng(vDT.ValueRange(0).LowerValue) Then
                xmlValue = vDT.ValueRange(0).LowerValue.ToString
                Return Datatype_Interface.eUIInputError.ok
            ElseIf Value > CLng(vDT.ValueRange(0).UpperValue) Then
                xmlValue = vDT.ValueRange(0).UpperValue.ToString
                Return Datatype_Interface.eUIInputError.ok
            End If
        End If
        ' Without ranges the value is clamped to the signed span of bitLength: -2^(bitLength-1) up
        ' to (2^(bitLength-2)-1) + 2^(bitLength-2). E.g. 12 bits give -2048..2047, so 5000 is
        ' stored as "2047", and 1 bit gives -1..0; 64 bits use the Long limits.
        Dim minVal As Long = If(vDT.bitLength = 64, Long.MinValue, -CLng(2 ^ (vDT.bitLength - 1)))
        Dim maxVal As Long = If(vDT.bitLength = 64, Long.MaxValue, CLng(2 ^ (vDT.bitLength - 2) - 1) + CLng(2 ^ (vDT.bitLength - 2)))
        If Value < minVal Then
            xmlValue = minVal.ToString
        ElseIf Value > maxVal Then
            xmlValue = maxVal.ToString
        Else
            xmlValue = Value.ToString
        End If
        Return Datatype_Interface.eUIInputError.ok
    End Function
    Public Function GetInitial() As String Implements Datatype_Interface.GetInitial
        ' Default for a new value: the first enumeration value, else the lower bound of the first
        ' range, else "0"; a list that is present must have at least one entry.
        If Not IsNothing(vDT.SingleValue) Then Return vDT.SingleValue(0).Value
        If Not IsNothing(vDT.ValueRange) Then Return vDT.ValueRange(0).LowerValue
        Return "0"
    End Function
    Public Function GetBitLength() As Integer Implements Datatype_Interface.GetBitLength
        ' Returns the descriptor's width, which here drives byte count, sign extension and
        ' clamping.
        Return vDT.bitLength
    End Function
End Class
