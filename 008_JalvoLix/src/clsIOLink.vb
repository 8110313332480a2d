''' <summary>
''' Holds the numeric codes for port modes, message types, commands, ports and trace filter bits
''' used when talking to an IO-Link master. It also provides helpers that turn hex text, UTF-8 and
''' UTF-16 strings into byte arrays, and a length-prefixed buffer back into text. ClsTHeader models
''' one message: a 16-bit little-endian Length, then Type, Command and Port bytes, then Data, whose
''' first four bytes carry index, subindex and data length for parameter services.
''' ConvertStructToString flattens it into exactly Length bytes, so Length must be set before
''' serializing, normally through the ParamData setter.
''' </summary>
Module modIoLinkApi

    'Set Port Mode
    Public Const MODE_IOLINK_INPUT = 1
    Public Const MODE_IOLINK_OUTPUT = 2
    Public Const MODE_SIO_INPUT = 3
    Public Const MODE_SIO_OUTPUT = 4


    ''' <summary>
    ''' These values are numbered independently of the MODE_ constants above: SIO_IN is 1 here, but
    ''' MODE_SIO_INPUT is 3, so the two sets must not be mixed.
    ''' </summary>
    Public Enum e_iolink_modes
        SIO_IN = 1
        SIO_OUT = 2
        SIO_DIAG = 3
        IOLINK_SIO = 4
        IOLINK = 5
        NC = 6
        ERR = 7
    End Enum


    'Type
    Public Const TYPE_STRING = 0
    Public Const TYPE_PROFIBUS = 1
    Public Const TYPE_IOLINK = 2

    'Command
    'Sends by Host Application to I/O-Link Master
    Public Const CMD_SETMODE = 1
    Public Const CMD_ALREADREQ = 2
    Public Const CMD_ALWRITEREQ = 3
    Public Const CMD_ALEVENTIND = 4
    Public Const CMD_ALABORTIND = 5

    'Sends by I/O-Link Master
    Public Const CMD_ALREADERR = 6
    Public Const CMD_ALWRITEERR = 7
    Public Const CMD_ALWRITECON = 8
    Public Const CMD_ALREADCON = 9

    'Process Data
    Public Const CMD_READPROCESSDATA = 10
    Public Const CMD_WRITEPROCESSDATA = 11
    Public Const CMD_TRANSFERPROCESSDATA = 12
    Public Const CMD_READPROCESSOUTPUTS = 13

    'Port-Mode
    Public Const CMD_GETMODE = 14

    'Misc
    Public Const CMD_SENDSTRING = 100
    Public Const CMD_SETTRACEFILTER = 101
    Public Const CMD_SENDCYCLICMESSAGE = 102
    Public Const CMD_VERSIONINFO = 103


    'Port
    Public Const PORT_IOLINK = &H0
    Public Const PORT_RESET = &H63  'Reset API and Application

    'Header
    Public Const HEADER_LENGTH = 6

    'Set Trace Filter (in Hex. values)
    Public Const TRACE_NOTHING = &H0
    ''' <summary>
    ''' From BSP through DEVICE, each NO_TRACE_ value is the 8-bit complement of its TRACE_ bit, for
    ''' example TRACE_LINE &amp;H2 and NO_TRACE_LINE &amp;HFD.
    ''' </summary>
    Public Const TRACE_BSP = &H1
    Public Const NO_TRACE_BSP = &HFE
    Public Const TRACE_LINE = &H2
    Public Const NO_TRACE_LINE = &HFD
    Public Const TRACE_CYCLE = &H4
    Public Const NO_TRACE_CYCLE = &HFB
    Public Const TRACE_PI = &H8
    Public Const NO_TRACE_PI = &HF7
    Public Const TRACE_PARAM = &H10
    Public Const NO_TRACE_PARAM = &HEF
    Public Const TRACE_STACK = &H20
    Public Const NO_TRACE_STACK = &HDF
    Public Const TRACE_APPL = &H40
    Public Const NO_TRACE_APPL = &HBF
    Public Const TRACE_DEVICE = &H80
    Public Const NO_TRACE_DEVICE = &H7F
    Public Const TRACE_SM = &H100
    Public Const NO_TRACE_SM = &H100
    Public Const TRACE_ALL = &HFFFF
    Public Const NO_TRACE_ALL = &H0
    Public Const TRACE_FRAME = &H200

    Function ConvertHexStringToByteArray(stringToConvert As String) As Byte()
        Dim bytes() As Byte
        Dim arr() As String
        Dim x, y As Integer
        Try
            arr = stringToConvert.Split(New Char() {" "c})
            ' The array is sized for one byte per token plus one. Empty tokens from repeated
            ' spaces are skipped, and ReDim Preserve trims the array to the count written, so "0A
            ' FF" gives {&H0A, &HFF}. A token that is not hex, or is larger than FF, throws inside
            ' the Try, shows its message and yields Nothing.
            ReDim bytes(arr.Length)

            y = 0
            For x = 0 To arr.Length - 1
                If arr(x) = "" Then Continue For
                bytes(y) = CByte("&H" + arr(x))
                y += 1
            Next
            ReDim Preserve bytes(y - 1)
            Return bytes
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    Function ConvertStringToByteArray(stringToConvert As String) As Byte()
        Return (New System.Text.UTF8Encoding).GetBytes(stringToConvert)
    End Function

    Function BytesToString(buf() As Byte) As String
        Dim x As Integer
        Dim ret_str As String = ""
        Dim ret_str_hex As String = ""
        Dim isStringData As Boolean

        isStringData = True
        ' buf(0) holds the payload length, and bytes 1 through buf(0) are read. Text is returned
        ' only when every byte lies in &H20 to &H7F, with the TRACE_STACK and NO_TRACE_DEVICE
        ' values serving as the bounds. Otherwise the result is a space-separated hex dump such as
        ' "1 A2 ".
        For x = 1 To buf(0)
            ret_str_hex = ret_str_hex + Hex(buf(x)) + " "
            ret_str = ret_str + Chr(buf(x))
            If buf(x) < TRACE_STACK Or buf(x) > NO_TRACE_DEVICE Then isStringData = False
        Next

        If isStringData = True Then
            Return ret_str
        Else
            Return ret_str_hex
        End If
    End Function

    Public Function StringToBytes(str As String) As Byte()
        Dim bytes As Integer
        Dim Buffer As Byte()

        bytes = System.Text.Encoding.Unicode.GetByteCount(str.ToCharArray(), 0, str.Length)
        ' ReDim with the byte count allocates one element more, so the UTF-16 bytes are followed
        ' by a zero byte: "ab" gives 5 bytes.
        ReDim Buffer(bytes)
        System.Text.Encoding.Unicode.GetBytes(str, 0, str.Length, Buffer, 0)

        Return Buffer
    End Function
End Module

Public Class ClsTHeader
    Public Length As Int16
    Public Type As Byte
    Public Command As Byte
    Public Port As Byte
    Public Data As Byte()

    Public Function ConvertStructToString() As Byte()
        Dim x As Integer
        Dim str As String = ""
        Dim buf() As Byte

        ' Length is written low byte first, so 300 gives 44 and then 1. After the five header
        ' bytes, the loop below copies Length - 5 Data bytes, so the output is exactly Length
        ' bytes long and Data must hold at least that many.
        str = str + Chr(Length Mod 256)
        str = str + Chr(Length \ 256)
        str = str + Chr(Type)
        str = str + Chr(Command)
        str = str + Chr(Port)

        'Daten
        For x = 0 To Length - 6
            str = str + Chr(Data(x))
        Next

        ReDim buf(str.Length - 1)

        For x = 1 To str.Length
            buf(x - 1) = Asc(Mid(str, x, 1))
        Next

        Return buf
    End Function

    ''' <summary>
    ''' Index is stored little-endian in Data(0) and Data(1): &amp;H1234 writes &amp;H34 and then
    ''' &amp;H12.
    ''' </summary>
    Property Index As UInt16
        Get
            Return (Data(0) + (Data(1) * 256))
        End Get

        Set(value As UInt16)
            'Get Index
            Data(0) = value Mod 256   'Low Byte
            Data(1) = value \ 256   'High Byte
        End Set
    End Property

    Property SubIndex As Byte
        Get
            Return (Data(2))
        End Get

        Set(value As Byte)
            Data(2) = value
        End Set
    End Property

    Property DataLength As Byte
        Get
            Return (Data(3))
        End Get

        Set(value As Byte)
            Data(3) = value
        End Set
    End Property

    Property ParamData As Byte()
        Get
            Return Nothing
        End Get

        Set(value As Byte())
            Dim x As Integer

            ' Nothing clears the data length and sets Length to 9, which is the five header bytes
            ' plus the four index, subindex and length bytes.
            If IsNothing(value) Then
                Data(3) = 0
                Length = 9
                Exit Property
            End If

            'Write Length
            Data(3) = value.Length

            'Copy Data
            For x = 0 To value.Length - 1
                Data(4 + x) = value(x)
            Next

            ' The payload starts at Data(4), so Data must already hold 4 + value.Length bytes. For
            ' example, two payload bytes give a Length of 11 and serialize as 11 bytes.
            Length = 9 + value.Length
        End Set
    End Property

End Class
