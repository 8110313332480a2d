''' <summary>
''' The rules of IOLDT_C that the catalogs, transports and the main window rest on.
''' </summary>
Public Class CommonTests

    ' A stamped IODD: crc is the CRC-32 of the file with the crc value emptied; the seeded one
    ' also has the seed's decimal digits appended before the CRC is taken.
    Private Const IODD As String = "<?xml version=""1.0"" encoding=""utf-8""?><IODevice xmlns=""http://www.io-link.com/IODD/2010/10""><DocumentInfo version=""V1.0"" releaseDate=""2024-01-01"" /><Stamp crc=""{0}""><Checker name=""IODD-Checker V1.1.0"" version=""V1.1.0"" /></Stamp></IODevice>"
    Private Const Seed As UInteger = 1478194083UI

    Private Shared Function Stamped(ByVal crc As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(String.Format(IODD, crc))
    End Function

    <Fact>
    Public Sub CheckCRC_AcceptsStampedFile_RefusesTamperedOrWrongSeed()
        Dim C As New clsCRC
        Assert.Equal(clsErr.Code.NoError, C.CheckCRC(Stamped("474211536"), 0UI))
        Assert.Equal(clsErr.Code.OK, C.CheckCRC(Stamped("2889847953"), Seed))

        Dim Tampered() As Byte = System.Text.Encoding.UTF8.GetBytes(String.Format(IODD, "474211536").Replace("2024-01-01", "2024-01-02"))
        Assert.Equal(clsErr.Code.crcError, C.CheckCRC(Tampered, 0UI))
        Assert.NotEqual(clsErr.Code.ok, C.CheckCRC(Stamped("474211536"), Seed))
        Assert.NotEqual(clsErr.Code.ok, C.CheckCRC(System.Text.Encoding.UTF8.GetBytes("<IODevice><DocumentInfo/></IODevice>"), 0UI))
    End Sub

    <Fact>
    Public Sub XmlPaths_ReadIndexedElementsAttributesAndText()
        Dim X As New clsXML
        Dim s As String = "<Root><A x=""1"" /><A x=""2""><B>text</B><B>more</B></A><A x=""3"" /></Root>"
        Assert.Equal(3, X.XmlGetNumberOfElements(s, "Root\A"))
        Assert.Equal("1", X.XmlGetValue(s, "Root\A(0)", "x"))
        Assert.Equal("2", X.XmlGetValue(s, "Root\A(1)", "x"))
        Assert.Equal("3", X.XmlGetValue(s, "Root\A(2)", "x"))
        Assert.Equal(2, X.XmlGetNumberOfElements(s, "Root\A(1)\B"))
        Assert.Equal("more", X.XmlGetValue(s, "Root\A(1)\B(1)", ""))
        Assert.Null(X.XmlGetValue(s, "Root\A(3)", "x"))
        Assert.Equal(0, X.XmlGetNumberOfElements(s, "Root\C"))
        ' A second document of the same length gives its own values, not the first one's.
        Assert.Equal("9", X.XmlGetValue(s.Replace("x=""3""", "x=""9"""), "Root\A(2)", "x"))
        ' A search by attribute passes over a sibling without that attribute.
        Dim t As String = "<Root><A /><A id=""b"" x=""2"" /></Root>"
        Assert.Equal("2", X.XmlFindValue(t, "Root\A", "id", "b", "x"))
    End Sub

End Class

''' <summary>
''' Tests of modCommon's shared state (texts, log, add-in); one class, so they never run at once.
''' </summary>
Public Class CommonStateTests

    <Fact>
    Public Sub ModCommon_LoadsTheAddInBesideTheProgram_AndItsCheckRefuses()
        Assert.NotNull(Custom.AddIn)
        Assert.Equal(Custom.AddIn.C2, cTitel)
        Assert.EndsWith(Custom.AddIn.C3 & "\" & Custom.AddIn.C21, PathUserData)
        Assert.NotEqual("", Custom.CheckValidity)
    End Sub

    <Fact>
    Public Sub Msg_TranslatesFromTheTextsFile_ElseGivesTheDefault()
        Dim L As clsText.e_Language = Texts.Language
        Try
            Texts.Language = clsText.e_Language.de
            Assert.StartsWith("Die Kommunikation", msg("UPDOpenError", "The communication is blocked"))
            Texts.Language = clsText.e_Language.fr
            Assert.Equal("Please close other applications like TIA Portal if they call this tool",
                         msg("UninstallCloseApplication", "changed default"))
            Assert.Equal("Not in the file", msg("NoSuchTextId", "Not in the file"))
        Finally
            Texts.Language = L
        End Try
    End Sub

    <Fact>
    Public Sub Texts_WithoutFile_GiveDefaults_AndWriteThemBack()
        Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), "IOLDT_Texts_" & Guid.NewGuid.ToString & ".xml")
        Try
            Dim T As New clsText(File)
            Assert.Equal("First default", T.Getmsg("Id1", "First default"))
            T.WriteTexts()
            Dim T2 As New clsText(File)
            Assert.Equal("First default", T2.Getmsg("Id1", "Other default"))
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub Texts_ChangedEnglishDefault_IsWrittenBackOnce()
        Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), "IOLDT_Texts_" & Guid.NewGuid.ToString & ".xml")
        Try
            Dim T As New clsText(File)
            T.Getmsg("Id1", "First default")
            T.WriteTexts()
            Dim T2 As New clsText(File)
            T2.Language = clsText.e_Language.en
            For i As Integer = 1 To 3
                Assert.Equal("First default", T2.Getmsg("Id1", "Other default"))
            Next
            T2.WriteTexts()
            Assert.Equal(2, IO.File.ReadAllText(File).Split({"textId=""Id1"""}, StringSplitOptions.None).Length - 1)
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub WriteLog_WritesPlainAndStampedLines()
        Dim Saved As String = PathUserData
        Dim Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "IOLDT_Log_" & Guid.NewGuid.ToString)
        IO.Directory.CreateDirectory(IO.Path.Combine(Dir, "Temp"))
        Try
            PathUserData = Dir
            WriteLog("", eWriteLog.NewSession)
            WriteLog("plain line", eWriteLog.normal)
            WriteLog("stamped line", eWriteLog.withTimestamp)
            LogFileWriter.Close()
            LogFileWriter = Nothing
            Dim Lines() As String = IO.File.ReadAllLines(IO.Path.Combine(Dir, "Temp", c_FileName_Logfile))
            Assert.Equal(cTitel, Lines(0))
            Assert.Contains("plain line", Lines)
            Assert.Contains(Lines, Function(l) l.EndsWith(" : stamped line"))
        Finally
            PathUserData = Saved
            IO.Directory.Delete(Dir, True)
        End Try
    End Sub

End Class
