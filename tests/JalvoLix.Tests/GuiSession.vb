''' <summary>
''' The built program, copied to a folder of its own and run with mono on an Xvfb display of the
''' test's own, driven with xdotool as a user drives it (needs mono, Xvfb and xdotool).
''' </summary>
Public Class GuiSession
    Implements IDisposable

    Public Const Exe As String = "IO-Link Device Tool.exe"
    Public ReadOnly AppDir As String
    Public ReadOnly Display As String
    Private ReadOnly Xvfb As Process
    Private App As Process
    ''' <summary>More environment for the program (set before Run).</summary>
    Public ReadOnly Env As New Dictionary(Of String, String)
    Private MainX, MainY As Integer

    Public Sub New()
        Dim src = GetType(GuiSession).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().First(Function(a) a.Key = "AppDir").Value
        AppDir = Path.Combine(Path.GetTempPath(), "jalvolix-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(AppDir)
        For Each d In Directory.GetDirectories(src, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(d.Replace(src, AppDir & Path.DirectorySeparatorChar))
        Next
        For Each f In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
            Dim n = Path.GetFileName(f)
            If n.StartsWith("IO-Link Device Tool INI") OrElse n.StartsWith("IO-Link Device Tool PID") Then Continue For
            If f.Contains(Path.DirectorySeparatorChar & "Projects" & Path.DirectorySeparatorChar) OrElse f.Contains("IO-Link" & Path.DirectorySeparatorChar) Then Continue For
            File.Copy(f, f.Replace(src, AppDir & Path.DirectorySeparatorChar))
        Next
        For n = 91 To 140
            If File.Exists("/tmp/.X11-unix/X" & n) OrElse File.Exists("/tmp/.X" & n & "-lock") Then Continue For
            Xvfb = Process.Start(New ProcessStartInfo("Xvfb", ":" & n & " -screen 0 1280x1024x24 -nolisten tcp -noreset") With {.UseShellExecute = False, .RedirectStandardError = True})
            For i = 1 To 50
                If File.Exists("/tmp/.X11-unix/X" & n) Then Display = ":" & n : Exit For
                Thread.Sleep(100)
            Next
            If Display IsNot Nothing Then Exit For
            If Not Xvfb.HasExited Then Xvfb.Kill()
        Next
        If Display Is Nothing Then Throw New InvalidOperationException("no Xvfb display")
    End Sub

    ''' <summary>Runs the program; Mono's trace of MsgBox on its output names each message shown.</summary>
    Public Function Run(args As String) As Process
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDir, Exe) & """ " & args) With {.UseShellExecute = False, .WorkingDirectory = AppDir, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("DISPLAY") = Display
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_ENV_OPTIONS") = "--trace=M:Microsoft.VisualBasic.Interaction:MsgBox"
        ' a full install's drivers and registry keys stay in the session's folder
        psi.EnvironmentVariables("windir") = Path.Combine(AppDir, "Windows")
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(AppDir, "registry")
        For Each kv In Env
            psi.EnvironmentVariables(kv.Key) = kv.Value
        Next
        App = Process.Start(psi)
        AddHandler App.OutputDataReceived, Sub(o, e)
                                               SyncLock Messages
                                                   Messages.AppendLine(e.Data)
                                               End SyncLock
                                           End Sub
        App.BeginOutputReadLine()
        Return App
    End Function
    Private ReadOnly Messages As New System.Text.StringBuilder

    ''' <summary>Waits for the program's message box that shows this text; returns its OK button.</summary>
    Public Function WaitForMessage(text As String) As String
        For i = 1 To 120
            SyncLock Messages
                If Messages.ToString.Contains(text) Then Return WaitForWindow("^OK$")
            End SyncLock
            Thread.Sleep(500)
        Next
        Return Nothing
    End Function

    ''' <summary>Install run ("/DEMO"), then a start that logs in as Operator (the INI's Operator password).</summary>
    Public Sub InstallDemoAndLogIn()
        Assert.True(Run("/DEMO").WaitForExit(60000), "install run did not end")
        Run("")
        LogIn()
    End Sub

    ''' <summary>Logs in as Operator at the start's login and finds the main window.</summary>
    Public Sub LogIn()
        Assert.NotNull(WaitForWindow("^Log In$"))
        XDoTool("key Return")
        Assert.True(WaitForNoWindow("^Log In$"), "login not accepted")
        Dim id = WaitForWindow("^ELNERO IO-Link Device Tool$")
        Assert.NotNull(id)
        Dim geo = XDoTool("getwindowgeometry --shell " & id).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        MainX = CInt(geo.First(Function(l) l.StartsWith("X=")).Substring(2))
        MainY = CInt(geo.First(Function(l) l.StartsWith("Y=")).Substring(2))
        Thread.Sleep(1000)
    End Sub

    ''' <summary>Clicks at a point of the main window (button 1 left, 3 right).</summary>
    Public Sub Click(x As Integer, y As Integer, Optional button As Integer = 1)
        XDoTool("mousemove " & (MainX + x) & " " & (MainY + y) & " click " & button)
        Thread.Sleep(800)
    End Sub

    Public Sub Hover(x As Integer, y As Integer)
        XDoTool("mousemove " & (MainX + x) & " " & (MainY + y))
        Thread.Sleep(800)
    End Sub

    ''' <summary>Drags the catalog splitter to the left, so the catalog tree has room.</summary>
    Public Sub WidenCatalog()
        For x = 1131 To 1139 Step 2
            XDoTool("mousemove " & (MainX + x) & " " & (MainY + 523) & " mousedown 1 sleep 0.2 mousemove_relative -- -50 0 sleep 0.2 mousemove_relative -- -150 0 sleep 0.2 mouseup 1")
        Next
        Thread.Sleep(500)
    End Sub

    ''' <summary>Drags with button 1 from one point of the main window to another.</summary>
    Public Sub Drag(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        XDoTool("mousemove " & (MainX + x1) & " " & (MainY + y1) & " mousedown 1 sleep 0.3 mousemove_relative -- -20 0 sleep 0.2 mousemove " &
                (MainX + x2) & " " & (MainY + y2) & " sleep 0.3 mousemove_relative 1 1 sleep 0.3 mouseup 1")
        Thread.Sleep(1000)
    End Sub

    ''' <summary>Clicks the shown button (or other control) whose text matches name.</summary>
    Public Sub ClickControl(name As String)
        Dim id = WaitForWindow(name, True)
        Assert.NotNull(id)
        XDoTool("mousemove --window " & id & " 10 8 click 1")
        Thread.Sleep(800)
    End Sub

    Public Function XDoTool(args As String) As String
        Dim psi As New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("DISPLAY") = Display
        Using p = Process.Start(psi)
            Dim o = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return o.Trim()
        End Using
    End Function

    Public Function WaitForWindow(name As String, Optional onlyVisible As Boolean = False) As String
        For i = 1 To 120
            Dim id = XDoTool("search " & If(onlyVisible, "--onlyvisible ", "") & "--name """ & name & """")
            If id <> "" Then Return id.Split(ControlChars.Lf)(0)
            Thread.Sleep(500)
        Next
        Return Nothing
    End Function

    Public Function WaitForNoWindow(name As String, Optional onlyVisible As Boolean = False) As Boolean
        For i = 1 To 60
            If XDoTool("search " & If(onlyVisible, "--onlyvisible ", "") & "--name """ & name & """") = "" Then Return True
            Thread.Sleep(500)
        Next
        Return False
    End Function

    ''' <summary>Waits until the program's work shows in a check of the test (up to 30 s).</summary>
    Public Shared Function WaitUntil(check As Func(Of Boolean)) As Boolean
        For i = 1 To 120
            If check() Then Return True
            Thread.Sleep(250)
        Next
        Return False
    End Function

    Public ReadOnly Property AppRunning As Boolean
        Get
            Return App IsNot Nothing AndAlso Not App.HasExited
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If AppRunning Then App.Kill()
        If Xvfb IsNot Nothing AndAlso Not Xvfb.HasExited Then Xvfb.Kill() : Xvfb.WaitForExit()
        If Display IsNot Nothing Then
            Try : File.Delete("/tmp/.X" & Display.Substring(1) & "-lock") : File.Delete("/tmp/.X11-unix/X" & Display.Substring(1)) : Catch : End Try
        End If
        Try : Directory.Delete(AppDir, True) : Catch : End Try
    End Sub
End Class
