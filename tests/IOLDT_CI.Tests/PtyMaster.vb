Imports System.Runtime.InteropServices

''' <summary>
''' Test helper: an IO-Link master on a pseudo-terminal, speaking the serial telegrams
''' ([length LE][type 2][command][port][payload]). It answers GETMASTERINFO from its identity,
''' ISDU read/write from its own per-port index store (unknown index: error 80 11).
''' </summary>
Friend Class PtyMaster
    <DllImport("libc")> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function read(ByVal fd As Integer, ByVal buf() As Byte, ByVal n As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function write(ByVal fd As Integer, ByVal buf() As Byte, ByVal n As IntPtr) As IntPtr
    End Function

    Public ReadOnly PortName As String
    Public Store As New Dictionary(Of String, Byte())
    Private ReadOnly Fd As Integer

    Public Sub New()
        Fd = posix_openpt(&H102) ' O_RDWR | O_NOCTTY
        grantpt(Fd) : unlockpt(Fd)
        PortName = Marshal.PtrToStringAnsi(ptsname(Fd))
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve()
        Dim pending As New List(Of Byte)
        Dim buf(4095) As Byte
        Do
            Dim n As Integer = read(Fd, buf, New IntPtr(buf.Length)).ToInt32
            If n <= 0 Then Exit Do
            pending.AddRange(buf.Take(n))
            While pending.Count >= 5 AndAlso pending.Count >= pending(0) + 256 * pending(1)
                Dim f() As Byte = pending.Take(pending(0) + 256 * pending(1)).ToArray
                pending.RemoveRange(0, f.Length)
                Dim port As Byte = f(4)
                Select Case f(3)
                    Case &H67 ' firmware "120", type "SE", vendor 0x014F, device 0, stack 1.3.0, config state 1
                        Send(New Byte() {&H67, 0, Asc("1"), Asc("2"), Asc("0"), Asc("S"), Asc("E"), 0, &H1, &H4F, 0, 0, 0, Asc("1"), 3, Asc("0"), 1})
                    Case 2
                        Dim key As String = port & "/" & (f(5) + 256 * f(6))
                        If Store.ContainsKey(key) Then
                            Send(New Byte() {9, port, CByte(Store(key).Length)}.Concat(Store(key)).ToArray)
                        Else
                            Send(New Byte() {6, port, &H80, &H11})
                        End If
                    Case 3
                        Store(port & "/" & (f(5) + 256 * f(6))) = f.Skip(9).Take(f(8)).ToArray
                        Send(New Byte() {8, port})
                End Select
            End While
        Loop
    End Sub

    Private Sub Send(ByVal body() As Byte)
        Dim t() As Byte = New Byte() {CByte(body.Length + 3), 0, 2}.Concat(body).ToArray
        write(Fd, t, New IntPtr(t.Length))
    End Sub
End Class
