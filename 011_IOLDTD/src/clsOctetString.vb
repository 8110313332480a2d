' Converts an octet-string value between three forms: text, a list of byte values, and the
' fixed-length byte array of the datatype given to the constructor. GetOctets splits the text into
' decimal strings and turns any 0x-prefixed hex piece into decimal. GetBytes, GetRowData,
' GetValueUI and PutValueUI all start from that list. GetRowData, GetValueUI and PutValueUI
' produce the comma-separated 0xNN form. PutBytes turns received bytes back into a comma-separated
' decimal list that GetOctets can read again. The datatype's fixedLength sets the array size, the
' length checks, the initial value and the bit length.
Imports IOLDT_DC

Public Class clsOctetString
    Implements Datatype_Interface
    ''' <summary>
    ''' Supplies fixedLength, which is read on every call for array sizing, length checks and the
    ''' initial value.
    ''' </summary>
    Private vDT As clsDeviceType.clsSimpleDatatype

    Public Sub New(ByRef DT As clsDeviceType.clsSimpleDatatype)
        vDT = DT
    End Sub

    Function GetBytes(ByVal Value As String) As Byte() Implements Datatype_Interface.GetBytes
        If IsNothing(Value) = True Then Return Nothing
        ' The result always has fixedLength bytes: input octets past that count are dropped, and
        ' missing ones are set to 0.
        Dim arrOctetsOut(vDT.fixedLength - 1) As Byte
        Dim arrOctetsIn As String()

        arrOctetsIn = GetOctets(Value)

        For o = 0 To arrOctetsOut.Length - 1
            If arrOctetsIn.Length - 1 >= o Then
                Try
                    ' Val gives a Double, and a value outside 0 to 255 fails the Byte conversion,
                    ' so it is stored as 0.
                    arrOctetsOut(o) = Val(arrOctetsIn(o))
                Catch ex As Exception
                    arrOctetsOut(o) = 0
                End Try
            Else
                arrOctetsOut(o) = 0
            End If
        Next

        Return arrOctetsOut
    End Function

    Private Function GetOctets(ByVal OctetString As String) As String()
        Dim sTemp As String
        Dim arrOctets(-1) As String

        sTemp = Trim(OctetString)
        If sTemp = "" Then Return arrOctets

        ' Comma splits are taken before space splits. For example, "0x1F, 2 3" yields "0x1F", then
        ' "2", and "3" is left over as the final entry.
        While InStr(sTemp, " ") > 0 Or InStr(sTemp, ",") > 0
            ReDim Preserve arrOctets(arrOctets.Length)
            If InStr(sTemp, ",") > 0 Then
                arrOctets(arrOctets.Length - 1) = Mid(sTemp, 1, InStr(sTemp, ",") - 1)
                sTemp = Trim(Mid(sTemp, InStr(sTemp, ",") + 1))
            Else
                arrOctets(arrOctets.Length - 1) = Mid(sTemp, 1, InStr(sTemp, " ") - 1)
                sTemp = Trim(Mid(sTemp, InStr(sTemp, " ") + 1))
            End If

        End While
        ReDim Preserve arrOctets(arrOctets.Length)
        arrOctets(arrOctets.Length - 1) = sTemp

        For o = 0 To arrOctets.Length - 1
            ' Hex pieces become decimal text, so "0x1F" turns into "31". A blank or
            ' whitespace-only input has already returned an empty array at this point.
            If LCase(Mid(arrOctets(o), 1, 2)) = "0x" Then arrOctets(o) = Val("&H" & Mid(arrOctets(o), 3)).ToString
        Next

        Return arrOctets
    End Function

    Function GetRowData(ByVal Value As String) As String Implements Datatype_Interface.GetRowData
        Dim arrOctets As String()
        Dim s As String
        Dim dez As Integer
        arrOctets = GetOctets(Value)
        s = ""

        For Each o As String In arrOctets
            dez = Val(o)
            ' Convert.ToString gives lowercase hex, which is padded to two digits, so 31 gives
            ' "0x1f" and 5 gives "0x05".
            s += "0x" + Right("0" & Convert.ToString(dez, 16), 2) + ","
        Next

        If s <> "" Then s = Mid(s, 1, s.Length - 1)

        Return s
    End Function

    Function GetValueUI(ByVal Value As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As String Implements Datatype_Interface.GetValueUI
        Dim arrOctets As String()
        Dim s As String
        Dim dez As Integer
        arrOctets = GetOctets(Value)
        s = ""

        For Each o As String In arrOctets
            dez = Val(o)
            s += "0x" + Right("0" & Convert.ToString(dez, 16), 2) + ","
        Next

        If s <> "" Then s = Mid(s, 1, s.Length - 1)

        Return s
    End Function

    Function PutBytes(ByRef bytes() As Byte, ByRef value As String) As Datatype_Interface.eDataReadError Implements Datatype_Interface.PutBytes
        ' Only arrays of exactly fixedLength bytes are accepted. They are written as decimals, so
        ' {1, 31} becomes "1,31".
        If vDT.fixedLength > bytes.Length Then Return Datatype_Interface.eDataReadError.lenUnderRun
        If vDT.fixedLength < bytes.Length Then Return Datatype_Interface.eDataReadError.lenOverRun

        Dim sTemp As String
        sTemp = ""
        For i = 0 To bytes.Length - 1
            If i < bytes.Length - 1 Then
                sTemp += bytes(i) & ","
            Else
                sTemp &= bytes(i)
            End If
        Next

        value = sTemp.ToString
        Return Datatype_Interface.eDataReadError.ok
    End Function

    Function PutRowData(ByVal input As String, ByRef xmlValue As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutRowData

    End Function
    Function PutValueUI(ByVal inputValue As String, ByRef xmlValue As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutValueUI
        Dim arrOctets As String()
        arrOctets = GetOctets(inputValue)


        If IsNothing(arrOctets) = False Then
            ' The number of octets must equal fixedLength. The stored value is then normalized, so
            ' "1 0x1F" with fixedLength 2 becomes "0x01,0x1f".
            If vDT.fixedLength <> arrOctets.Length Then Return Datatype_Interface.eUIInputError.notValid
            xmlValue = GetValueUI(inputValue, "", "", "")
            Return Datatype_Interface.eUIInputError.ok
        Else
            Return Datatype_Interface.eUIInputError.notValid
        End If
    End Function

    Function GetInitial() As String Implements Datatype_Interface.GetInitial
        Dim s As String
        s = ""
        ' Builds fixedLength zero octets, so 3 gives "0x00,0x00,0x00" and fixedLength 0 gives an
        ' empty string.
        For i = 0 To vDT.fixedLength - 1
            If i = vDT.fixedLength - 1 Then
                s += "0x00"
            Else
                s += "0x00,"
            End If
        Next
        Return s
    End Function

    Function GetBitLength() As Integer Implements Datatype_Interface.GetBitLength
        Return 8 * vDT.fixedLength
    End Function
End Class
