''' <summary>
''' Stand-in for a PROFIBUS/PROFINET gateway head with IO-Link ports (the BNI/Cube heads that
''' JalvoLix's ClsBAL0x0B1A and IOLDT_CICS's clsCS_Comm/clsCI_CS address), as its DPV1 records
''' show it. Index 255 takes an ISDU request [8, port, 2 bytes, 3 read | 2 write, index hi,
''' index lo, subindex, data...]; its answer is read back from index 255, busy ("80c200") until the
''' device has answered: the request's 8 bytes with byte 4 = 0 and the data read. A failed request
''' in the IOL_CALL form (bytes 2-3 FE 4A, IOLDT_CICS) answers byte 4 = &amp;H80 and the IO-Link
''' error code (2 bytes); in the head's own form (FA 00, ClsBAL0x0B1A) the read of index 255 fails
''' with that code. Index 200 holds the process data [input length, inputs
''' of all ports, output length, outputs]. The devices on the ports come from the configuration
''' "port:VendorId:DeviceId[:inLength:outLength] ..."; each has its own ISDU store.
''' </summary>
Public Class clsGatewayHead

    Public Class clsPort
        Public InLength As Integer = 2
        Public OutLength As Integer = 1
        Public Outputs() As Byte
        Public Isdu As New Dictionary(Of Integer, Byte())  ' key index * 256 + subindex
    End Class

    ''' <summary>Time an ISDU takes on the IO-Link wire before its answer can be read.</summary>
    Public Const IsduTime As Integer = 30
    Public Const Busy As String = "80c200"
    Public Const InvalidIndex As String = "80b0"

    Public ReadOnly Ports As New SortedDictionary(Of Integer, clsPort)
    Private ReadOnly Answers As New Dictionary(Of Integer, Byte())   ' by slot
    Private ReadOnly Failed As New Dictionary(Of Integer, String)   ' by slot
    Private ReadOnly Due As New Dictionary(Of Integer, DateTime)
    Private ReadOnly Since As DateTime = Now

    Public Sub New(ByVal Configuration As String)
        For Each d As String In Split(Trim(Configuration & ""), " ")
            If d = "" Then Continue For
            Dim v() As Integer = d.Split(":"c).Select(Function(s) CInt(If(s.StartsWith("0x", StringComparison.OrdinalIgnoreCase), Convert.ToInt64(s.Substring(2), 16), CLng(s)))).ToArray
            AddDevice(v(0), v(1), v(2), If(v.Length > 3, v(3), 2), If(v.Length > 4, v(4), 1))
        Next
    End Sub

    ''' <summary>
    ''' A device on a port, with the ISDU store it starts with (modDevice of the master stand-in).
    ''' </summary>
    Private Sub AddDevice(ByVal Port As Integer, ByVal VendorId As Integer, ByVal DeviceId As Integer, ByVal InLength As Integer, ByVal OutLength As Integer)
        Dim p As New clsPort With {.InLength = InLength, .OutLength = OutLength}
        ReDim p.Outputs(OutLength - 1)
        p.Isdu = DeviceIsdu(Port, VendorId, DeviceId, InLength, OutLength)
        Ports(Port) = p
    End Sub

    ''' <summary>DPV1 write of a record; returns "" or the error code.</summary>
    Public Function WriteRecord(ByVal Slot As Integer, ByVal Index As Integer, ByVal Data() As Byte) As String
        SyncLock Me
            If Index <> 255 OrElse Data.Length < 8 OrElse Data(0) <> 8 Then Return InvalidIndex
            Answers(Slot) = Isdu(Data)
            Failed.Remove(Slot)
            If Answers(Slot)(4) = &H80 AndAlso Not (Data(2) = &HFE AndAlso Data(3) = &H4A) Then
                Failed(Slot) = Answers(Slot)(8).ToString("x2") & Answers(Slot)(9).ToString("x2")
            End If
            Due(Slot) = Now.AddMilliseconds(IsduTime)
            Return ""
        End SyncLock
    End Function

    ''' <summary>DPV1 read of a record; returns "" with Data, or the error code.</summary>
    Public Function ReadRecord(ByVal Slot As Integer, ByVal Index As Integer, ByRef Data() As Byte) As String
        SyncLock Me
            Select Case Index
                Case 255
                    If Not Answers.ContainsKey(Slot) Then Return InvalidIndex
                    If Now < Due(Slot) Then Return Busy
                    Data = Answers(Slot)
                    Answers.Remove(Slot)
                    If Failed.ContainsKey(Slot) Then Return Failed(Slot)
                    Return ""
                Case 200
                    Dim inputs As New List(Of Byte), outputs As New List(Of Byte)
                    For Each p As clsPort In Ports.Values
                        inputs.AddRange(InputCounter(Since, p.InLength))
                        outputs.AddRange(p.Outputs)
                    Next
                    Data = New Byte() {CByte(inputs.Count)}.Concat(inputs).Concat({CByte(outputs.Count)}).Concat(outputs).ToArray
                    Return ""
            End Select
            Return InvalidIndex
        End SyncLock
    End Function

    ''' <summary>
    ''' A DPV1 record access of the FNL board stand-in (stubs/tmgnet) to the process's head: the
    ''' second byte of the error code (0 done), then the data read.
    ''' </summary>
    Public Shared Function Dpv1(ByVal Write As Integer, ByVal Slot As Integer, ByVal Index As Integer, ByVal Data() As Byte) As Byte()
        Dim err As String = If(Write <> 0, CommServer.Head.WriteRecord(Slot, Index, Data), CommServer.Head.ReadRecord(Slot, Index, Data))
        If err <> "" Then Return {Convert.ToByte(err.Substring(2, 2), 16)}
        Return New Byte() {0}.Concat(If(Write <> 0, New Byte() {}, Data)).ToArray
    End Function

    ''' <summary>Runs an ISDU request on its port's device and gives the answer record.</summary>
    Private Function Isdu(ByVal f() As Byte) As Byte()
        Dim head() As Byte = f.Take(8).ToArray
        Dim key As Integer = (f(5) * 256 + f(6)) * 256 + f(7)
        Dim p As clsPort = Nothing
        Ports.TryGetValue(f(1), p)
        Dim data() As Byte = Nothing
        If p IsNot Nothing Then
            If f(4) = 2 Then
                p.Isdu(key) = f.Skip(8).ToArray
                data = {}
            ElseIf f(4) = 3 AndAlso p.Isdu.ContainsKey(key) Then
                data = p.Isdu(key)
            End If
        End If
        If data Is Nothing Then
            head(4) = &H80
            Return head.Concat({CByte(&H80), CByte(&H11)}).ToArray   ' index not available
        End If
        head(4) = 0
        Return head.Concat(data).ToArray
    End Function
End Class
