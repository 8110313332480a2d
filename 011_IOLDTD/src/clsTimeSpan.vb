' Converts a duration written as "PT<seconds>S" to and from an 8-byte field. The first four
' big-endian bytes hold whole seconds, and the last four big-endian bytes hold the fractional part
' in units of 2^-32. GetBytes and GetValueUI strip the two leading characters and the one trailing
' character, then parse the number through GetValSingle, which picks the decimal separator from
' the text. GetValueUI can scale that number linearly and formats it for the UI culture, while
' PutBytes turns received bytes back into the "PT...S" form. UI input is always rejected.
Imports IOLDT_DC

Public Class clsTimeSpan
    Implements Datatype_Interface
    Private vDT As clsDeviceType.clsSimpleDatatype

    Public Sub New(ByRef DT As clsDeviceType.clsSimpleDatatype)
        vDT = DT
    End Sub

    Function GetBytes(ByVal Value As String) As Byte() Implements Datatype_Interface.GetBytes
        If IsNothing(Value) = True Then Return Nothing
        Dim b(7) As Byte            'T 64
        Dim s As String
        Dim dblTemp As Long
        Dim fraction As Long

        If Value <> "" Then
            ' Removes the first two characters and the last one, so "PT12.5S" becomes "12.5". An
            ' empty value counts as 0.
            s = Mid(Value, 3, Value.Length - 3)
        Else
            s = "0"
        End If

        Dim [single] As Double = GetValSingle(s)

        dblTemp = Fix([single])
        ' For 12.5 the whole part is 12 and the fraction is 0.5 * 2^32 = 2147483648, giving the
        ' bytes 00 00 00 0C 80 00 00 00.
        fraction = ([single] - dblTemp) * (2 ^ 32)

        For i = 0 To 3
            b(3 - i) = dblTemp And &HFFL
            dblTemp = dblTemp >> 8
        Next
        For i = 0 To 3
            b(7 - i) = fraction And &HFFL
            fraction = fraction >> 8
        Next

        Return b

    End Function

    Private Function GetValSingle(ByVal s As String) As Single
        Dim value As Double
        ' Choosing the culture by whether a point is present lets both "12.5" and "12,5" parse as
        ' 12.5. Text that fails to parse gives 0.
        If InStr(s, ".") > 0 Then
            Try
                Dim culture = New Globalization.CultureInfo("en-US") 'use thousand , dec .
                value = Double.Parse(s, culture)
            Catch ex As Exception
                value = 0
            End Try
        Else
            Try
                Dim culture = New Globalization.CultureInfo("de-DE") 'use thousand . dec ,
                value = Double.Parse(s, culture)
            Catch ex As Exception
                value = 0
            End Try
        End If
        Return value
    End Function

    Function GetRowData(ByVal Value As String) As String Implements Datatype_Interface.GetRowData
        Dim bytes As Byte()
        bytes = GetBytes(Value)
        Dim s As String
        s = ""
        For i = 0 To bytes.Length - 1
            s += "0x" & Right("0000" & Hex(bytes(i)), 2)
            If i <> bytes.Length - 1 Then s += ","
        Next
        Return s
    End Function

    Function GetValueUI(ByVal Value As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As String Implements Datatype_Interface.GetValueUI
        Dim s As String
        If Value <> "" Then
            s = Mid(Value, 3, Value.Length - 3)
        Else
            s = "0"
        End If

        'in Single umsetzen
        Dim result As Single
        result = GetValSingle(s)

        ' With a gradient, the shown value is offset + gradient * value, and Val reads both with a
        ' point as decimal separator. For example, "PT2S" with gradient "0.5" and offset "1" shows
        ' 2.
        If gradient = "" Then
            Return DisplayFormatSingle(result)
        Else
            Return DisplayFormatSingle(Val(offset) + Val(gradient) * result)
        End If

    End Function

    Private Function DisplayFormatSingle(ByVal wert As Double) As String
        Dim Format As New System.Globalization.CultureInfo(My.Application.UICulture.ToString)
        Dim s As String
        ' Always shows four decimals in the current UI culture, so 2 appears as "2.0000" or
        ' "2,0000".
        s = wert.ToString("F4", Format)
        Return s
    End Function

    Function PutBytes(ByRef bytes() As Byte, ByRef value As String) As Datatype_Interface.eDataReadError Implements Datatype_Interface.PutBytes
        If 8 > bytes.Length Then Return Datatype_Interface.eDataReadError.lenUnderRun
        If 8 < bytes.Length Then Return Datatype_Interface.eDataReadError.lenOverRun
        Dim dblTemp As Double
        dblTemp = 0
        For i = 0 To 3
            dblTemp += bytes(3 - i) * (256 ^ i)
        Next
        Dim dblTemp2 As Double
        dblTemp2 = 0
        For i = 0 To 3
            dblTemp2 += bytes(7 - i) * (256 ^ i)
        Next
        dblTemp2 /= (2 ^ 32)
        ' Adds the fraction to the whole seconds and writes at most three decimals with a point.
        ' The bytes from the 12.5 example give "PT12.5S", and a whole count gives "PT12S".
        dblTemp += dblTemp2

        Dim x As System.Globalization.CultureInfo = New Globalization.CultureInfo("en-US")
        value = "PT" & dblTemp.ToString("0.###", x) & "S"
        Return Datatype_Interface.eDataReadError.ok
    End Function

    Function PutRowData(ByVal input As String, ByRef xmlValue As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutRowData

    End Function
    Function PutValueUI(ByVal inputValue As String, ByRef xmlValue As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutValueUI

        ' Every UI input is rejected, and xmlValue is left as it was.
        Return Datatype_Interface.eUIInputError.notValid
    End Function

    Function GetInitial() As String Implements Datatype_Interface.GetInitial
        Return "-PT7765.001S"
    End Function

    Function GetBitLength() As Integer Implements Datatype_Interface.GetBitLength
        ' Always 64 bits, whatever the datatype's fixedLength.
        Return 8 * 8
    End Function
End Class
