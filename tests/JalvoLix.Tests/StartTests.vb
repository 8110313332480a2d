Imports System.Diagnostics
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Installs and starts the built program as a user does, on an Xvfb display of its own:
''' "/DEMO" writes the INI, PID file and folders and ends; the next start shows the splash and the
''' login, where the user logs in as Operator (the INI's own Operator password), and then the main
''' window with its catalog. Needs mono, Xvfb and xdotool.
''' </summary>
Public Class StartTests

    Private Const Exe As String = "IO-Link Device Tool.exe"

    <Fact>
    Public Sub DemoInstallThenStartShowsLoginAndMainWindow()
        Dim appDir = CopyProgram()
        Dim display = StartXvfb()
        Try
            Dim install = RunApp(appDir, display.Item1, "/DEMO")
            Assert.True(install.WaitForExit(60000), "install run did not end")
            Dim ini = File.ReadAllText(Path.Combine(appDir, "IO-Link Device Tool INI.xml"))
            Assert.Contains("ToolID=""3""", ini)
            Assert.True(File.Exists(Path.Combine(appDir, "IO-Link Device Tool PID.xml")))
            Assert.True(Directory.Exists(Path.Combine(appDir, "Projects")) AndAlso Directory.Exists(Path.Combine(appDir, "TPF")))

            Dim app = RunApp(appDir, display.Item1, "")
            Try
                Assert.NotNull(WaitForWindow(display.Item1, "^Log In$"))
                XDoTool(display.Item1, "key Return")
                Assert.True(WaitForNoWindow(display.Item1, "^Log In$"), "login not accepted")
                ' The title is set once the INI is read and the catalog tree is filled (INI.Init);
                ' the captions come from the text file.
                Assert.NotNull(WaitForWindow(display.Item1, "^ELNERO IO-Link Device Tool$"))
                Assert.NotNull(WaitForWindow(display.Item1, "^Catalog$"))
                Assert.NotNull(WaitForWindow(display.Item1, "^Topology$"))
                Assert.False(app.HasExited)
            Finally
                If Not app.HasExited Then app.Kill()
            End Try
        Finally
            If Not display.Item2.HasExited Then display.Item2.Kill() : display.Item2.WaitForExit()
            Dim n = display.Item1.Substring(1)
            Try : File.Delete("/tmp/.X" & n & "-lock") : File.Delete("/tmp/.X11-unix/X" & n) : Catch : End Try
            Try : Directory.Delete(appDir, True) : Catch : End Try
        End Try
    End Sub

    Private Shared Function CopyProgram() As String
        Dim src = GetType(StartTests).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().First(Function(a) a.Key = "AppDir").Value
        Dim dst = Path.Combine(Path.GetTempPath(), "jalvolix-" & Guid.NewGuid().ToString("N"))
        For Each d In Directory.GetDirectories(src, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(d.Replace(src, dst & Path.DirectorySeparatorChar))
        Next
        Directory.CreateDirectory(dst)
        For Each f In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
            If Path.GetFileName(f).StartsWith("IO-Link Device Tool INI") OrElse Path.GetFileName(f).StartsWith("IO-Link Device Tool PID") Then Continue For
            File.Copy(f, f.Replace(src, dst & Path.DirectorySeparatorChar))
        Next
        Return dst
    End Function

    Private Shared Function StartXvfb() As Tuple(Of String, Process)
        For n = 91 To 120
            If File.Exists("/tmp/.X11-unix/X" & n) OrElse File.Exists("/tmp/.X" & n & "-lock") Then Continue For
            Dim p = Process.Start(New ProcessStartInfo("Xvfb", ":" & n & " -screen 0 1280x1024x24 -nolisten tcp") With {.UseShellExecute = False, .RedirectStandardError = True})
            For i = 1 To 50
                If File.Exists("/tmp/.X11-unix/X" & n) Then Return Tuple.Create(":" & n, p)
                Thread.Sleep(100)
            Next
            If Not p.HasExited Then p.Kill()
        Next
        Throw New InvalidOperationException("no Xvfb display")
    End Function

    Private Shared Function RunApp(dir As String, display As String, args As String) As Process
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(dir, Exe) & """ " & args) With {.UseShellExecute = False, .WorkingDirectory = dir}
        psi.EnvironmentVariables("DISPLAY") = display
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    Private Shared Function XDoTool(display As String, args As String) As String
        Dim psi As New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("DISPLAY") = display
        Using p = Process.Start(psi)
            Dim o = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return o.Trim()
        End Using
    End Function

    Private Shared Function WaitForNoWindow(display As String, name As String) As Boolean
        For i = 1 To 60
            If XDoTool(display, "search --name """ & name & """") = "" Then Return True
            Thread.Sleep(500)
        Next
        Return False
    End Function

    Private Shared Function WaitForWindow(display As String, name As String) As String
        For i = 1 To 120
            Dim id = XDoTool(display, "search --name """ & name & """")
            If id <> "" Then Return id
            Thread.Sleep(500)
        Next
        Return Nothing
    End Function

End Class
