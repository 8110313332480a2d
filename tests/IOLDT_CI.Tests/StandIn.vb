''' <summary>
''' Test helper: the IO-Link master stand-in (stubs/IOLMaster, built beside the tests) run as its
''' own process with the given command line; ready once each front end has printed its line.
''' Killed, and its serial port link removed, on Dispose. Its output goes to pipes of its own, so a
''' stand-in left behind by a killed test program holds none of that program's caller's pipes open.
''' </summary>
Public Class StandIn
    Implements IDisposable
    Private ReadOnly P As Diagnostics.Process
    Public ReadOnly Lines As New List(Of String)
    Public ReadOnly Link As String = ""

    Public Sub New(ParamArray args() As String)
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IOLMaster.exe")
        P = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim i As Integer = Array.IndexOf(args, "--pty")
        If i >= 0 AndAlso i + 1 < args.Length AndAlso args(i + 1).StartsWith("/") Then Link = args(i + 1)
        Dim fronts As Integer = args.Count(Function(a) a = "--udp" Or a = "--pty")
        While Lines.Where(Function(l) l.StartsWith("udp ") Or l.StartsWith("pty ")).Count < fronts
            Dim line As String = P.StandardOutput.ReadLine
            If line Is Nothing Then Throw New InvalidOperationException("stand-in ended: " & String.Join("|", Lines))
            Lines.Add(line)
        End While
    End Sub

    ''' <summary>A serial port name of this test run that SerialPort.GetPortNames lists.</summary>
    Public Shared Function PortName(ByVal n As Integer) As String
        Return "/dev/ttyUSB" & Diagnostics.Process.GetCurrentProcess.Id & n
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not P.HasExited Then P.Kill()
        P.WaitForExit()
        If Link <> "" Then IO.File.Delete(Link)
    End Sub
End Class
