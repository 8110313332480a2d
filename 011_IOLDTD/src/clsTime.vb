' Converts a date-time value to and from an 8-byte field. The first four big-endian bytes hold
' whole seconds counted from a fixed origin, and the last four big-endian bytes hold the fraction
' of a second in units of 2^-32. GetBytes parses the text and builds the field, GetRowData prints
' it as 0xNN pairs, and PutBytes reads a received field back into "yyyy-MM-dd HH:mm:ss" text with
' optional milliseconds. PutValueUI rejects every UI input.
Imports IOLDT_DC
Public Class clsTime
    Implements Datatype_Interface
    Private vDT As clsDeviceType.clsSimpleDatatype

    Public Sub New(ByRef DT As clsDeviceType.clsSimpleDatatype)
        vDT = DT
    End Sub


    Function GetBytes(ByVal Value As String) As Byte() Implements Datatype_Interface.GetBytes
        If IsNothing(Value) = True Then Return Nothing
        Dim b(7) As Byte

        Dim val As DateTime = DateTime.Parse(Value)
        Dim origin As DateTime = DateTime.Parse("1900-01-01 0:00:00 AM")

        ' The count can exceed 32 bits or fall below zero, and only its low 32 bits are written
        ' below.
        Dim secondsSinceOrigin As Long = DateDiff(DateInterval.Second, origin, val)
        ' The milliseconds as a fraction of 2^32, rounded up so that PutBytes reads them back.
        Dim fraction As Long = Math.Ceiling(val.Millisecond * 2 ^ 32 / 1000)

        ' b(3) receives the lowest byte and b(0) the highest.
        For i = 0 To 3
            b(3 - i) = secondsSinceOrigin And &HFFL
            secondsSinceOrigin = secondsSinceOrigin >> 8
        Next
        ' For 500 ms the fraction is 2^31, which is written as 80 00 00 00 in b(4) to b(7).
        For i = 0 To 3
            b(7 - i) = fraction And &HFFL
            fraction = fraction >> 8
        Next

        Return b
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
        Return Value
    End Function

    Function PutBytes(ByRef bytes() As Byte, ByRef value As String) As Datatype_Interface.eDataReadError Implements Datatype_Interface.PutBytes
        If 8 > bytes.Length Then Return Datatype_Interface.eDataReadError.lenUnderRun
        If 8 < bytes.Length Then Return Datatype_Interface.eDataReadError.lenOverRun

        Dim newDate As DateTime

        Dim secondsSinceOrigin As ULong = 0
        For i = 0 To 3
            ' Rebuilds the 32-bit seconds count, with b(0) as the most significant byte.
            secondsSinceOrigin += (bytes(3 - i) * (256 ^ i))
        Next

        ' Counts below &H9DFF4400 (1984-01-01) are counted from the later base date, and larger ones from 1900.
        If secondsSinceOrigin < &H9DFF4400& Then
            newDate = DateTime.Parse("2036-02-07 06:28:16")
            ' The count is passed to DateAdd in one piece below Int32.MaxValue and in two pieces
            ' otherwise.
            If secondsSinceOrigin < Int32.MaxValue Then
                newDate = DateAdd(DateInterval.Second, secondsSinceOrigin, newDate)
            Else
                newDate = DateAdd(DateInterval.Second, Int32.MaxValue, newDate)
                newDate = DateAdd(DateInterval.Second, secondsSinceOrigin - Int32.MaxValue, newDate)
            End If
        Else
            newDate = DateTime.Parse("1900-01-01 00:00:00 AM")
            If secondsSinceOrigin < Int32.MaxValue Then
                newDate = DateAdd(DateInterval.Second, secondsSinceOrigin, newDate)
            Else
                newDate = DateAdd(DateInterval.Second, Int32.MaxValue, newDate)
                newDate = DateAdd(DateInterval.Second, secondsSinceOrigin - Int32.MaxValue, newDate)
            End If
        End If

        Dim fraction As Double = 0
        For i = 0 To 3
            fraction += bytes(7 - i) * (256 ^ i)
        Next
        fraction = fraction / (2 ^ 32)
        ' Truncates to whole milliseconds, so the 500 ms field value 2^31 gives exactly 500.
        fraction = Int(fraction * 1000)
        Dim millisSec As Long = fraction

        Dim ret As String
        ' Each part after the year is zero-padded to two digits, and the hour uses a 24-hour
        ' clock.
        ret = newDate.Year & "-" & Right("0" & newDate.Month, 2) & "-" & Right("0" & newDate.Day, 2) & " " & Right("0" & newDate.Hour, 2) & ":" & Right("0" & newDate.Minute, 2) & ":" & Right("0" & newDate.Second, 2)
        ' Milliseconds are appended only when non-zero and are padded to three digits, so 7 gives
        ' ".007".
        If millisSec > 0 Then ret &= "." & Right("00" & millisSec, 3)
        value = ret
        Return Datatype_Interface.eDataReadError.ok
    End Function

    Function PutRowData(ByVal input As String, ByRef xmlValue As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutRowData

    End Function
    Function PutValueUI(ByVal inputValue As String, ByRef xmlValue As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutValueUI

        ' Every UI input is rejected, and xmlValue is left as it was.
        Return Datatype_Interface.eUIInputError.notValid
    End Function

    Function GetInitial() As String Implements Datatype_Interface.GetInitial
        Return "2012-01-01T09:00:00.001"
    End Function

    Function GetBitLength() As Integer Implements Datatype_Interface.GetBitLength
        ' Always 64 bits, whatever the datatype's fixedLength.
        Return 8 * 8
    End Function
End Class
