' Converts 32-bit floating-point parameter values between UI display text, period-decimal XML
' text, a hex listing and four big-endian bytes, driven by the descriptor stored in vDT. GetBytes
' and PutBytes reverse BitConverter's byte order so that the byte array holds the most significant
' byte first, and each undoes the other. GetValueUI and PutValueUI are inverses around the same
' descriptor. Both check its enumeration list first, then apply or undo gradient and offset
' scaling, and PutValueUI passes the resulting number through CheckRange. The descriptor must be
' given to the constructor, because every method except GetBytes, GetRowData and GetBitLength
' reads it.
Imports IOLDT_DC.clsDeviceType

Public Class clsFloat32
    Implements Datatype_Interface

    ''' <summary>
    ''' Descriptor shared by the methods: SingleValue holds Name/Value pairs of an enumeration and
    ''' ValueRange holds LowerValue/UpperValue pairs; each may be Nothing, and the methods test for
    ''' that before use.
    ''' </summary>
    Private vDT As clsSimpleDatatype

    Sub New(ByRef DT As clsSimpleDatatype)
        Me.vDT = DT
    End Sub
    Public Function GetBytes(ByVal Value As String) As Byte() Implements Datatype_Interface.GetBytes
        ' A Nothing value yields Nothing rather than four zero bytes.
        If IsNothing(Value) Then Return Nothing

        Dim number As Single
        ' Val reads only a period as decimal mark and stops at the first character it cannot
        ' parse, so "1,5" becomes 1 and plain text becomes 0 instead of raising an error.
        number = CSng(Val(Value))

        'Als erstes steht immer MSB (dezimal höchste Wert)

        Dim resultByte As Byte()

        Dim torg() As Byte
        torg = System.BitConverter.GetBytes(number)

        ' Byte order is reversed from BitConverter's machine order into MSB-first order; e.g. 1.0
        ' is 3F800000, so a little-endian machine returns 00 00 80 3F and the result is 3F 80 00
        ' 00.
        ReDim resultByte(3)
        'Wichtiger Hinweis: Intel-Format LSB --> MSB
        resultByte(0) = torg(3)
        resultByte(1) = torg(2)
        resultByte(2) = torg(1)
        resultByte(3) = torg(0)

        Return resultByte

    End Function
    Public Function GetRowData(ByVal Value As String) As String Implements Datatype_Interface.GetRowData
        Dim temp() As Byte
        ' Unlike GetBytes, the bytes are listed in BitConverter order without reversal, so "1"
        ' gives 0x00,0x00,0x80,0x3F on a little-endian machine; Right(..., 2) pads each byte to
        ' two hex digits.
        temp = System.BitConverter.GetBytes(CSng(Val(Value)))
        Dim Result As String = ""
        Dim i As Integer
        For i = 0 To temp.Length - 1
            Result &= "0x" & Right("0000" & Hex(temp(i)), 2)
            If i <> temp.Length - 1 Then Result &= ","
        Next i
        Return Result
    End Function

    Public Function GetValueUI(ByVal Value As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As String Implements Datatype_Interface.GetValueUI
        ' An exact string match against an enumeration value returns that entry's name and skips
        ' all scaling and formatting.
        If Not (IsNothing(vDT.SingleValue)) Then
            Dim j As Integer
            For j = 0 To (vDT.SingleValue.Length - 1)
                If Value = vDT.SingleValue(j).Value Then
                    Return vDT.SingleValue(j).Name
                End If
            Next j
        End If
        ''ansonsten untersuchen, ob displayFormat oder gradient und offset vorgegeben:

        Dim aktValue As Single = CSng(Val(Value))

        ''Umrechnungsfaktor:
        If gradient <> "" Then aktValue *= CSng(Val(gradient))
        ''Offset:
        If offset <> "" Then aktValue += CSng(Val(offset))

        ' A format containing a period selects the number of decimals from its text starting at
        ' the fifth character, so "Dec.2" gives two; e.g. value "10", gradient "0.5", offset "1"
        ' gives 6, shown as 6.00. Any suffix other than a single digit 0 to 9 returns an empty
        ' string.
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
            ' Without a period the scaled value goes through Single.ToString, which uses the
            ' current culture's decimal mark.
            Return aktValue.ToString
        End If
    End Function

    Public Function PutBytes(ByRef bytes() As Byte, ByRef value As String) As Datatype_Interface.eDataReadError Implements Datatype_Interface.PutBytes
        ' Exactly four bytes are required; shorter and longer arrays are reported with separate
        ' codes.
        If bytes.Length < 4 Then Return Datatype_Interface.eDataReadError.lenUnderRun
        If bytes.Length > 4 Then Return Datatype_Interface.eDataReadError.lenOverRun

        'erst mal Bytes umsortieren: Format wird übergeben als LSB <-- MSB:
        Dim binBytes(3) As Byte
        ' The MSB-first input is put back into BitConverter order, undoing the reversal in
        ' GetBytes.
        binBytes(0) = bytes(3)
        binBytes(1) = bytes(2)
        binBytes(2) = bytes(1)
        binBytes(3) = bytes(0)

        Dim tempS As Single = BitConverter.ToSingle(binBytes, 0)
        value = tempS.ToString
        value = value.Replace(",", ".")             '30.09.2015: Problematisch für die Online-Dokumentation: Komma ersetzen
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
                ' Commas become periods because Val reads only a period as decimal mark; a Nothing
                ' input throws here and is reported as notValid.
                inputValue = inputValue.Replace(",", ".")       '21.07.2015: Delimiter zuweisen
                ' Inverse of GetValueUI: raw = (display - offset) / gradient; e.g. "6" with offset
                ' "1" and gradient "0.5" gives 10.
                Dim aktValueSng As Single = CSng((Val(inputValue) - aktOffsetDouble) / aktRohValueDouble)
                Return CheckRange(aktValueSng, xmlValue)

            Catch ex As Exception
                Return Datatype_Interface.eUIInputError.notValid
            End Try
        Else
            Dim aktValueSng As Single = 0
            Try
                inputValue = inputValue.Replace(",", ".")       '21.07.2015: Delimiter zuweisen
                aktValueSng = CSng(Val(inputValue))
                Return CheckRange(aktValueSng, xmlValue)
            Catch ex As Exception
                Return Datatype_Interface.eUIInputError.notValid
            End Try
        End If

    End Function
    ''' <summary>
    ''' A value inside any configured range is accepted as it is. If there are several ranges and it
    ''' lies in none, it is rejected. With exactly one range it is clamped to the bound it violates,
    ''' e.g. range 0..100 and 150 give "100". Without ranges it is accepted unchanged, and each
    ''' stored result has a period as decimal mark.
    ''' </summary>
    Private Function CheckRange(ByVal Value As Single, ByRef xmlValue As String) As Datatype_Interface.eUIInputError
        If Not IsNothing(vDT.ValueRange) Then            'ValueRange-Angabe für festen numerischen Wertebereich
            Dim i As Integer
            For i = 0 To (vDT.ValueRange.Length - 1)
                If (Value) >= CSng(Val(vDT.ValueRange(i).LowerValue)) And (Value) <= CSng(Val(vDT.ValueRange(i).UpperValue)) Then
                    'Value ist in bE-Range enthalten
                    xmlValue = Value.ToString
                    xmlValue = xmlValue.Replace(",", ".")              '30.09.2015: Problematisch für die Online-Dokumentation: Komma ersetzen
                    Return Datatype_Interface.eUIInputError.ok
                End If
            Next i
            ' Clamping applies only to a single range; missing every one of several ranges is
            ' rejected.
            If vDT.ValueRange.Length > 1 Then Return Datatype_Interface.eUIInputError.notValid
            If Value < CSng(Val(vDT.ValueRange(0).LowerValue)) Then
                xmlValue = vDT.ValueRange(0).LowerValue.ToString
                xmlValue = xmlValue.Replace(",", ".")           '30.09.2015: Problematisch für die Online-Dokumentation: Komma ersetzen
                Return Datatype_Interface.eUIInputError.ok
            ElseIf Value > CSng(Val(vDT.ValueRange(0).UpperValue)) Then
                xmlValue = vDT.ValueRange(0).UpperValue.ToString
                xmlValue = xmlValue.Replace(",", ".")                 '30.09.2015: Problematisch für die Online-Dokumentation: Komma ersetzen
                Return Datatype_Interface.eUIInputError.ok
            End If
        End If
        xmlValue = Value.ToString
        xmlValue = xmlValue.Replace(",", ".")             '30.09.2015: Problematisch für die Online-Dokumentation: Komma ersetzen
        Return Datatype_Interface.eUIInputError.ok
    End Function

    ''' <summary>
    ''' Default for a new value: the first enumeration value, else the lower bound of the first
    ''' range, else "0"; a list that is present must have at least one entry.
    ''' </summary>
    Public Function GetInitial() As String Implements Datatype_Interface.GetInitial
        If Not IsNothing(vDT.SingleValue) Then Return vDT.SingleValue(0).Value
        If Not IsNothing(vDT.ValueRange) Then Return vDT.ValueRange(0).LowerValue
        Return "0"
    End Function

    Private Function GetValSingle(ByVal s As String) As Single
        Dim pValue As Double
        If InStr(s, ".") > 0 Then
            Try
                Dim culInfo As New System.Globalization.CultureInfo("en-US")
                pValue = Double.Parse(s, culInfo)

            Catch ex As Exception
                pValue = 0
            End Try
        Else
            Try
                Dim culInfo As New System.Globalization.CultureInfo("de-DE")
                pValue = Double.Parse(s, culInfo)

            Catch ex As Exception
                pValue = 0
            End Try
        End If

        Return CSng(pValue)
    End Function

    ''' <summary>
    ''' Fixed at 32; the descriptor's bitLength is not consulted.
    ''' </summary>
    Public Function GetBitLength() As Integer Implements Datatype_Interface.GetBitLength
        Return 32
    End Function
End Class
