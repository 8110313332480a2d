''' <summary>
''' Installs and starts the built program as a user does: "/DEMO" writes the INI, PID file and
''' folders and ends; the next start shows the splash and the login, and after it the main window
''' with its catalog.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub DemoInstallThenStartShowsLoginAndMainWindow()
        Using s As New GuiSession
            s.InstallDemoAndLogIn()
            Assert.Contains("ToolID=""3""", File.ReadAllText(Path.Combine(s.AppDir, "IO-Link Device Tool INI.xml")))
            Assert.True(File.Exists(Path.Combine(s.AppDir, "IO-Link Device Tool PID.xml")))
            Assert.True(Directory.Exists(Path.Combine(s.AppDir, "Projects")) AndAlso Directory.Exists(Path.Combine(s.AppDir, "TPF")))
            ' The title is set once the INI is read and the catalog tree is filled (INI.Init);
            ' the captions come from the text file.
            Assert.NotNull(s.WaitForWindow("^Catalog$"))
            Assert.NotNull(s.WaitForWindow("^Topology$"))
            Assert.True(s.AppRunning)
        End Using
    End Sub

End Class
