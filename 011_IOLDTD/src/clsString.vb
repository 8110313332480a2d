' Maps a text value to and from a fixed-length byte field, using the encoding chosen by the
' datatype given to the constructor. GetBytes encodes the text and then pads or cuts it to
' fixedLength bytes. GetRowData prints those bytes as 0xNN pairs, and PutBytes decodes received
' bytes back to text. PutValueUI shortens user input until its encoded form fits, while GetValueUI
' passes values through unchanged.
Imports IOLDT_DC

Public Class clsString
    Implements Datatype_Interface
    Private vDT As clsDeviceType.clsSimpleDatatype

    Public Sub New(ByRef DT As clsDeviceType.clsSimpleDatatype)
        vDT = DT
    End Sub

    Function GetBytes(ByVal Value As String) As Byte() Implements Datatype_Interface.GetBytes
        If IsNothing(Value) = True Then Return Nothing
        Dim b As Byte()
        ' Only US-ASCII and UTF-8 produce bytes. Any other encoding leaves an empty array, which
        ' the resize below fills with zeros.
        Select Case vDT.encoding
            Case clsIODD.eEncoding.USASCII
                b = Text.Encoding.ASCII.GetBytes(Value)
            Case clsIODD.eEncoding.UTF8
                b = Text.Encoding.UTF8.GetBytes(Value)
            Case Else
                ReDim b(-1)
        End Select
        ' The resize pads with zero bytes or cuts to fixedLength, so "AB" with fixedLength 4 gives
        ' 41 42 00 00.
        ReDim Preserve b(vDT.fixedLength - 1)
        Return b
    End Function

    Function GetRowData(ByVal Value As String) As String Implements Datatype_Interface.GetRowData
        Dim bytes As Byte()
        bytes = GetBytes(Value)
        Dim s As String
        s = ""
        For i = 0 To bytes.Length - 1
            ' Hex gives uppercase digits, so the padded "AB" above prints as
            ' "0x41,0x42,0x00,0x00".
            s += "0x" & Right("0000" & Hex(bytes(i)), 2)
            If i <> bytes.Length - 1 Then s += ","
        Next
        Return s
    End Function

    Function GetValueUI(ByVal Value As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As String Implements Datatype_Interface.GetValueUI
        Return Value
    End Function

    Function PutBytes(ByRef bytes() As Byte, ByRef value As String) As Datatype_Interface.eDataReadError Implements Datatype_Interface.PutBytes
        ' Only an overrun is rejected. Shorter arrays are decoded as they are, and any zero
        ' padding bytes are decoded as well.
        If vDT.fixedLength < bytes.Length Then Return Datatype_Interface.eDataReadError.lenOverRun

        Select Case vDT.encoding
            Case clsIODD.eEncoding.USASCII
                value = New String(Text.Encoding.ASCII.GetChars(bytes, 0, bytes.Length))
            Case clsIODD.eEncoding.UTF8
                value = New String(Text.Encoding.UTF8.GetChars(bytes, 0, bytes.Length))
            Case Else
                value = ""
        End Select
        Return Datatype_Interface.eDataReadError.ok
    End Function

    Function PutRowData(ByVal input As String, ByRef xmlValue As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutRowData

    End Function
    Function PutValueUI(ByVal inputValue As String, ByRef xmlValue As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutValueUI
        Dim value As String
        value = inputValue
        Dim bytes() As Byte
        ' Drops one character at a time from the end until the encoded length fits. For example,
        ' "ABCDE" with fixedLength 3 tries 5, then 4, then 3 bytes and stores "ABC". Here any
        ' encoding other than UTF-8 is measured as ASCII.
        Do
            If vDT.encoding = clsIODD.eEncoding.UTF8 Then
                bytes = Text.Encoding.UTF8.GetBytes(value)
            Else
                bytes = Text.Encoding.ASCII.GetBytes(value)
            End If

            If bytes.Length <= vDT.fixedLength Then
                xmlValue = value
            Else
                value = Mid(value, 1, value.Length - 1)
            End If
        Loop While bytes.Length > vDT.fixedLength
        Return Datatype_Interface.eUIInputError.ok
    End Function

    Function GetInitial() As String Implements Datatype_Interface.GetInitial
        Return ""
    End Function

    Function GetBitLength() As Integer Implements Datatype_Interface.GetBitLength
        Return 8 * vDT.fixedLength
    End Function
End Class
