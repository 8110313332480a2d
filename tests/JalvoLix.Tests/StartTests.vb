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

            ' Help > Info: the splash in click mode, with the version (demo) and the build date,
            ' stays past the start's 2 s until it is clicked.
            s.Click(211, 14)
            s.Click(238, 68)
            Assert.NotNull(s.WaitForWindow("^frmStart1$"))
            Assert.NotNull(s.WaitForWindow("^1\.0\.0   demo$"))
            Assert.NotNull(s.WaitForWindow("^20[0-9][0-9]-[0-9]+-[0-9]+$"))
            System.Threading.Thread.Sleep(2500)
            Assert.NotEqual("", s.XDoTool("search --name ""^frmStart1$"""))
            s.Click(467, 291)
            Assert.True(s.WaitForNoWindow("^frmStart1$"))
        End Using
    End Sub

    <Fact>
    Public Sub FullInstallInGermanStartsInGerman()
        Using s As New GuiSession
            Assert.True(s.Run("/ELNERO.DE").WaitForExit(60000), "install run did not end")
            Assert.Contains("<Language>1</Language>", File.ReadAllText(Path.Combine(s.AppDir, "IO-Link Device Tool INI.xml")))
            ' Mono's system folder is empty: the install copies into %windir%\system32.
            Assert.True(File.Exists(Path.Combine(s.AppDir, "Windows", "system32", "TMGnet.dll")))
            s.Run("")
            Assert.NotNull(s.WaitForWindow("^Benutzeranmeldung$"))
            s.XDoTool("key Return")
            Assert.NotNull(s.WaitForWindow("^Katalog$"))
        End Using
    End Sub

    <Fact>
    Public Sub UninstallAfterTheDemoRemovesTheIniWhereAnotherToolKeepsTciKeys()
        Using s As New GuiSession
            Dim ini = Path.Combine(s.AppDir, "IO-Link Device Tool INI.xml")
            Directory.CreateDirectory(Path.Combine(s.AppDir, "registry", "LocalMachine", "software", "profibus international", "tci", "tools"))
            Assert.True(s.Run("/DEMO").WaitForExit(60000), "install run did not end")
            Assert.True(File.Exists(ini))
            Assert.True(s.Run("/UNINSTALL").WaitForExit(30000), "uninstall run did not end")
            Assert.False(File.Exists(ini))
        End Using
    End Sub

End Class
