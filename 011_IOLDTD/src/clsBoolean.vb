''' <summary>
''' Converts a boolean item between four forms: the stored text "true" or "false", a one-byte device
''' encoding, the text shown in the UI, and row-data hex text. When displaying a value or parsing
''' user input, the datatype's named single values are checked first, so an entry's Name maps to its
''' stored Value and back. On read, byte 0 gives "false" and 1 or 255 give "true"; on write, false
''' becomes 0 and true becomes 255.
''' </summary>
Public Class clsBoolean
    Implements Datatype_Interface
    Private vDT As IOLDT_DC.clsDeviceType.clsSimpleDatatype
    Public Sub New(ByRef DT As IOLDT_DC.clsDeviceType.clsSimpleDatatype)
        vDT = DT
    End Sub
    Public Function GetBytes(ByVal Value As String) As Byte() Implements Datatype_Interface.GetBytes
        Dim DeviceByte() As Byte


        ' Nothing in gives Nothing out, so ReadBytesFromVar skips an unset item instead of packing
        ' a zero.
        If IsNothing(Value) Then
            Return Nothing

        End If
        ReDim DeviceByte(0)



        ' UCase makes the match case-insensitive; any other text leaves the byte at its zero
        ' default, so it encodes like false.
        Select Case UCase(Value)
            Case "0", "FALSE"
                DeviceByte(0) = 0
            Case "1", "TRUE"
                DeviceByte(0) = 255
        End Select
        Return DeviceByte


    End Function
    Public Function GetRowData(ByVal Value As String) As String Implements Datatype_Interface.GetRowData
        ' Matching here is case-sensitive: only exactly "true" or "1" give "0x01", and "TRUE"
        ' gives "0x00".
        Select Case Value
            Case "true", "1"
                Return "0x01"
            Case Else
                Return "0x00"
        End Select

    End Function


    Public Function GetValueUI(ByVal Value As String, ByVal displayFormat As String, _
      ByVal gradient As String, ByVal offset As String) As String Implements Datatype_Interface.GetValueUI
        Dim i As Integer

        ' Named single values take priority over the format rule: a stored value equal to an
        ' entry's Value is shown as that entry's Name.
        If Not IsNothing(vDT.SingleValue) Then


            For i = 0 To vDT.SingleValue.Length - 1
                If Value = vDT.SingleValue(i).Value Then

                    Return vDT.SingleValue(i).Name
                End If

            Next
        End If
        ' A display format starting with "dec", in any case, shows "1" for "true" and "0" for
        ' everything else; other formats show the stored text unchanged.
        If LCase(Mid(displayFormat, 1, 3)) = "dec" Then
            If LCase(Value) = "true" Then
                Return "1"
            Else
                Return "0"
            End If
        Else
            Return Value
        End If

    End Function


    Public Function PutBytes(ByRef bytes() As Byte, ByRef value As String) As Datatype_Interface.eDataReadError Implements Datatype_Interface.PutBytes
        ' Only the first byte is read; both 1 and the 255 that GetBytes writes decode to true.
        Select Case bytes(0)

            Case 0
                value = "false"

                Return Datatype_Interface.eDataReadError.ok
            Case 1, 255
                value = "true"

                Return Datatype_Interface.eDataReadError.ok
            Case Else
                ' Any other byte clears the output and reports outOfRange, which the item turns
                ' into error &H8030.
                value = Nothing

                Return Datatype_Interface.eDataReadError.outOfRange
        End Select
    End Function
    Public Function PutRowData(ByVal input As String, ByRef xmlValue As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutRowData

    End Function
    Public Function PutValueUI(ByVal inputValue As String, ByRef xmlValue As String, ByVal displayFormat As String, _
        ByVal gradient As String, ByVal offset As String) As Datatype_Interface.eUIInputError Implements Datatype_Interface.PutValueUI


        Dim i As Integer
        If Not IsNothing(vDT.SingleValue) Then

            For i = 0 To vDT.SingleValue.Length - 1


                ' The first entry matching by Name or by Value wins, and the stored form is always
                ' that entry's Value.
                If inputValue = vDT.SingleValue(i).Name Or inputValue = vDT.SingleValue(i).Value Then
                    xmlValue = vDT.SingleValue(i).Value
                    Return Datatype_Interface.eUIInputError.ok
                End If
            Next
        End If
        ' Example: "TRUE" or "1" is stored as lowercase "true"; unmatched input returns notValid
        ' and leaves xmlValue as it was.
        Select Case UCase(inputValue)
            Case "0", "FALSE"
                xmlValue = "false"
                Return Datatype_Interface.eUIInputError.ok
            Case "1", "TRUE"
                xmlValue = "true"
                Return Datatype_Interface.eUIInputError.ok

            Case Else
                Return Datatype_Interface.eUIInputError.notValid

        End Select

    End Function
    Public Function GetInitial() As String Implements Datatype_Interface.GetInitial
        Return "false"
    End Function
    Public Function GetBitLength() As Integer Implements Datatype_Interface.GetBitLength
        Return 1
    End Function

End Class
