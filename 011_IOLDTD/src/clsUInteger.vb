' Converts an unsigned integer datatype between three forms: the decimal string kept as the XML
' value, a byte array of (bitLength + 7) \ 8 bytes with the most significant byte first, and the
' text shown to the user. GetBytes and PutBytes mirror each other over that byte layout, and
' GetRowData prints GetBytes output as hex. In both UI directions, named single values are checked
' first. Otherwise GetValueUI scales and formats, while PutValueUI parses decimal, hex, binary or
' scaled input and hands the number to CheckRange, which applies the value ranges or the bit-width
' maximum.
Imports IOLDT_C

Public Class clsUInteger
    Implements Datatype_Interface

    Dim vDT As IOLDT_DC.clsDeviceType.clsSimpleDatatype

    Sub New(ByRef DT As IOLDT_DC.clsDeviceType.clsSimpleDatatype)
        vDT = DT
    End Sub

    ''' <summary>
    ''' Returns Nothing for a Nothing input; Val takes the leading number, and a value that UInt64
    ''' cannot hold, such as -5, becomes 0.
    ''' </summary>
    Public Function GetBytes(Value As String) As Byte() Implements Datatype_Interface.GetBytes
        Dim numValue As UInt64
        Dim bytes As Byte()
        Dim n As Integer

        If IsNothing(Value) Then
            Return Nothing
        End If

        ' Bit length rounded up to whole bytes: 12 bits give (12 + 7) \ 8 = 2.
        ReDim bytes((vDT.bitLength + 7) \ 8 - 1)

        Try
            numValue = Convert.ToUInt64(Val(Value))
        Catch ex As Exception
            numValue = 0
        End Try
        ' Fills from the last byte backwards, so 300 in two bytes is 0x01,0x2C; higher bits that
        ' do not fit are dropped, so 300 in one byte is 0x2C.
        For n = bytes.Length - 1 To 0 Step -1
            bytes(n) = numValue And 255
            numValue >>= 8
        Next

        Return bytes
    End Function

    ''' <summary>
    ''' Joins the GetBytes output as two-digit hex separated by commas, e.g. 300 at 12 bits gives
    ''' "0x01,0x2C".
    ''' </summary>
    Public Function GetRowData(Value As String) As String Implements Datatype_Interface.GetRowData
        Dim data As String = ""
        Dim bytes As Byte()
        Dim n As Integer
        bytes = GetBytes(Value)

        For n = 0 To bytes.Length - 1
            data = data & "0x" & Strings.Right("0000" & Hex(bytes(n)), 2)
            If n <> bytes.Length - 1 Then data = data & ","
        Next

        Return data
    End Function

    Public Function GetValueUI(ByVal Value As String, displayFormat As String, gradient As String, offset As String) As String Implements Datatype_Interface.GetValueUI

        Dim i As Integer                                            'running variable
        Dim txtnext As String                                   'output text
        Dim DeciValue As UInt64
        Dim j As Integer
        Dim dval As Double
        Dim fnumber As String

        If Not IsNothing(vDT.SingleValue) Then
            For i = 0 To vDT.SingleValue.Length - 1
                If Value = vDT.SingleValue(i).Value Then
                    Return vDT.SingleValue(i).Name
                End If
            Next
        End If

        ' Only the first three characters pick the branch; in any other format the digit after the
        ' dot, the fifth character as in "Dec.2", sets the number of decimals.
        Select Case Mid(displayFormat, 1, 3)            'cut dot and number from higher part
            Case "Hex"
                ' The hex width follows the bit length, e.g. 12 bits use HEX4; above 64 bits the
                ' result is empty.
                Select Case vDT.bitLength
                    Case 1 To 8
                        Return "0x" & HEX2(CByte(Value))
                    Case 9 To 16
                        Return "0x" & HEX4(CInt(Value))
                    Case 17 To 32
                        Return "0x" & HEX8(CUInt(Value))
                    Case 33 To 64
                        Return "0x" & HEX16(CULng(Value))
                    Case Else
                        Return ""
                End Select
            Case "Bin"
                DeciValue = CULng(Value)
                txtnext = ""
                'Change to Bin
                For j = 0 To vDT.bitLength - 1
                    txtnext = CStr(DeciValue Mod 2) & txtnext
                    DeciValue = DeciValue \ 2
                Next

                'Save List
                Return "0b" & txtnext
            Case Else                                               'no Converting function
                dval = Val(Value)
                ' Gradient is applied before offset: 1234 with gradient 0.1 and offset 5 gives
                ' 128.4, which "Dec.2" shows as "128.40".
                If gradient <> "" Then dval *= Val(gradient)
                If offset <> "" Then dval += Val(offset)

                ' Only 0 to 9 decimals are handled; any other digit returns an empty string, and a
                ' format without a dot shows the plain Double.
                If InStr(displayFormat, ".", CompareMethod.Binary) > 0 Then
                    fnumber = Mid(displayFormat, 5)
                    Select Case fnumber
                        Case "0"
                            Return Format(dval, "###################0")
                        Case "1"
                            Return Format(dval, "###################0.0")
                        Case "2"
                            Return Format(dval, "###################0.00")
                        Case "3"
                            Return Format(dval, "###################0.000")
                        Case "4"
                            Return Format(dval, "###################0.0000")
                        Case "5"
                            Return Format(dval, "###################0.00000")
                        Case "6"
                            Return Format(dval, "###################0.000000")
                        Case "7"
                            Return Format(dval, "###################0.0000000")
                        Case "8"
                            Return Format(dval, "###################0.00000000")
                        Case "9"
                            Return Format(dval, "###################0.000000000")
                        Case Else
                            Return ""
                    End Select
                Else
                    Return dval.ToString
                End If
        End Select
    End Function

    ''' <summary>
    ''' The byte count must equal (bitLength + 7) \ 8 exactly, otherwise lenUnderRun or lenOverRun
    ''' is returned and value is left unchanged.
    ''' </summary>
    Public Function PutBytes(ByRef bytes() As Byte, ByRef value As String) As Datatype_Interface.eDataReadError Implements Datatype_Interface.PutBytes
        Dim i As Integer
        Dim tempval As UInt64 = 0

        If (vDT.bitLength + 7) \ 8 > bytes.Length Then
            Return Datatype_Interface.eDataReadError.lenUnderRun
        ElseIf (vDT.bitLength + 7) \ 8 < bytes.Length Then
            Return Datatype_Interface.eDataReadError.lenOverRun
        End If

        For i = bytes.Length - 1 To 0 Step -1
            ' Byte i weighs 2^(8 × (Length − 1 − i)), so {0x01, 0x2C} reads as 1 × 256 + 44 = 300.
            tempval += CULng(bytes(i) * Math.Pow(2, (bytes.Length - 1 - i) * 8))
        Next

        value = tempval.ToString

        Return Datatype_Interface.eDataReadError.ok

    End Function

    Public Function PutRowData(input As String, ByRef xmlValue As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutRowData

    End Function

    ''' <summary>
    ''' Tries a single value by name or raw value first, then scaled input when a gradient or offset
    ''' is set, then plain decimal, 0x hex and 0b binary; each numeric path stores its result
    ''' through CheckRange.
    ''' </summary>
    Public Function PutValueUI(ByVal inputValue As String, ByRef xmlValue As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutValueUI
        Dim i As Integer                                                    'running variable
        Dim gval As Double                                                 'Gradient
        Dim oval As Double                                                 'Offset
        Dim uival As UInt64

        'check for single value Value
        If Not IsNothing(vDT.SingleValue) Then
            For i = 0 To vDT.SingleValue.Length - 1
                If inputValue = vDT.SingleValue(i).Name Or inputValue = vDT.SingleValue(i).Value Then
                    xmlValue = vDT.SingleValue(i).Value
                    Return Datatype_Interface.eUIInputError.ok
                End If
            Next
        End If

        'If there is any gradient to input check the inserted value and convert it
        If gradient <> "" Or offset <> "" Then
            ' A missing gradient counts as 1.
            If gradient <> "" Then
                gval = Val(gradient)
            Else
                gval = 1
            End If
            oval = Val(offset)
            'get value from data
            Try
                ' The comma becomes a dot because Val reads only a dot as the decimal separator.
                inputValue = inputValue.Replace(",", ".")
                ' Reverses the display scaling: "128,4" with gradient 0.1 and offset 5 gives
                ' (128.4 − 5) / 0.1 = 1234; a negative or too large result throws on the
                ' conversion to UInt64 and yields notValid.
                uival = (Val(inputValue) - oval) / gval
                Return CheckRange(uival, xmlValue)
            Catch ex As Exception
                Return Datatype_Interface.eUIInputError.notValid
            End Try

        Else
            uival = 0
            'perhaps the value in inserted as the normal value
            Try
                ' Plain decimal is tried first; if CULng throws, the input is tried as 0x hex and
                ' then as 0b binary, so "0x1F" and "0b11111" both give 31.
                uival = CULng(inputValue)
                Return CheckRange(uival, xmlValue)
            Catch ex As Exception
                Try                                                                     'hex value
                    If LCase(Mid(inputValue, 1, 2)) = "0x" Then
                        uival = CULng("&H" & Mid(inputValue, 3))
                        Return CheckRange(uival, xmlValue)
                    End If
                Catch ex1 As Exception
                    Return Datatype_Interface.eUIInputError.notValid
                End Try
                Try                                                                     'binary value
                    If LCase(Mid(inputValue, 1, 2)) = "0b" Then
                        uival = Convert.ToUInt64(Mid(inputValue, 3), 2)
                        Return CheckRange(uival, xmlValue)
                    End If
                Catch ex2 As Exception              'no good value
                    Return Datatype_Interface.eUIInputError.notValid
                End Try
                Return Datatype_Interface.eUIInputError.notValid
            End Try
        End If
    End Function

    'check if value is in Range and save value
    Private Function CheckRange(Value As UInt64, ByRef xmlValue As String) As Datatype_Interface.eUIInputError
        Dim maxVal As UInt64
        Dim i As Integer
        ' A value inside any of the ranges is stored as it is.
        If IsNothing(vDT.ValueRange) = False Then
            'Check one nearst range if value is out of range if it is higher or lower to it
            'check for right range
            For i = 0 To vDT.ValueRange.Length - 1
                If Value >= CULng(vDT.ValueRange(i).LowerValue) And Value <= CULng(vDT.ValueRange(i).UpperValue) Then
                    'store the value
                    xmlValue = Value.ToString
                    Return Datatype_Interface.eUIInputError.ok
                End If
            Next

            'Value is not in any range then check if value is lower to the lowest value of to the higher value
            If vDT.ValueRange.Length > 1 Then
                ' With several ranges, a value outside all of them is rejected rather than
                ' clamped.
                Return Datatype_Interface.eUIInputError.notValid
            Else
                ' With a single range, an out-of-range value is clamped to the nearer bound: 150
                ' against 10..100 stores "100".
                If Value < CULng(vDT.ValueRange(0).LowerValue) Then
                    xmlValue = vDT.ValueRange(0).LowerValue.ToString
                    Return Datatype_Interface.eUIInputError.ok
                End If

                If Value > CULng(vDT.ValueRange(0).UpperValue) Then
                    xmlValue = vDT.ValueRange(0).UpperValue.ToString
                    Return Datatype_Interface.eUIInputError.ok
                End If
            End If


        End If

        'No range objects 
        'Max Value
        If vDT.bitLength >= 64 Then
            maxVal = UInt64.MaxValue
        Else
            ' Without ranges the limit is 2^bitLength − 1, built as (2^(n−1) − 1) + 2^(n−1), so 8
            ' bits give 127 + 128 = 255; a larger value is stored as that maximum.
            maxVal = CULng(Math.Pow(2, vDT.bitLength - 1) - 1)
            maxVal = maxVal + CULng(Math.Pow(2, vDT.bitLength - 1))
        End If

        If Value <= maxVal Then
            xmlValue = Value.ToString
        Else
            xmlValue = maxVal.ToString
        End If
        Return Datatype_Interface.eUIInputError.ok
    End Function


    Public Function GetInitial() As String Implements Datatype_Interface.GetInitial

        ' The first single value takes precedence over the first range's lower bound; with
        ' neither, the initial value is "0".
        If Not IsNothing(vDT.SingleValue) Then Return vDT.SingleValue(0).Value
        If Not IsNothing(vDT.ValueRange) Then Return vDT.ValueRange(0).LowerValue
        Return "0"

    End Function

    Public Function GetBitLength() As Integer Implements Datatype_Interface.GetBitLength
        Return vDT.bitLength
    End Function
End Class
