''' <summary>
''' Runs the checker as a user does, through modMain.Main, on copies of the sample IODD in Data.
''' One class, so the tests run one after another (modMain keeps its state in module fields).
''' </summary>
Public Class CheckerTests
    Implements IDisposable
    Private Const IODD As String = "Acme-Sensor1-20240101-IODD1.1.xml"
    Private Const LANG As String = "Acme-Sensor1-20240101-IODD1.1-de.xml"
    Private ReadOnly Folder As String

    Public Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "iodd-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        For Each src In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"))
            File.Copy(src, Path.Combine(Folder, Path.GetFileName(src)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    Private Function F(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ''' <summary>Writes a variant of the sample IODD: Change(original text) gives the new one.</summary>
    Private Sub Edit(name As String, Change As Func(Of String, String))
        File.WriteAllText(F(name), Change(File.ReadAllText(F(name))))
    End Sub

    ''' <summary>The IODD text with Xml in its variable collection, after the standard variables.</summary>
    Private Shared Function WithVariables(s As String, Xml As String) As String
        Return s.Replace("<StdVariableRef id=""V_DirectParameters_2""/>", "<StdVariableRef id=""V_DirectParameters_2""/>" & Xml)
    End Function

    Private Function Run(ByRef Output As String, ParamArray args() As String) As Integer
        Dim sw As New StringWriter, old = Console.Out
        Console.SetOut(sw)
        Try
            Return modMain.Main(args)
        Finally
            Console.SetOut(old)
            Output = sw.ToString()
        End Try
    End Function

    <Fact>
    Sub ChecksOneIODD()
        Dim o As String = ""
        Assert.Equal(0, Run(o, F(IODD)))
        Assert.Contains("validation against schema IODD1.1.xsd : ok", o)
        Assert.Equal(38, o.Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.StartsWith("test case : ") AndAlso l.TrimEnd().EndsWith(": ok")))
        Assert.Contains("0 errors found", o)
        Assert.Contains("Stamp is not valid", o)
    End Sub

    <Fact>
    Sub LogFileAndNoWarnings()
        Dim o As String = ""
        Assert.Equal(0, Run(o, F(LANG), "-l" & F("check.log")))
        Assert.Contains("5 warnings found", o)
        Dim log = File.ReadAllText(F("check.log"))
        Assert.Contains("Checks file : " & F(IODD), log)
        Assert.Contains("Checks file : " & F(LANG), log)
        Assert.Equal(0, Run(o, F(LANG), "-w", "-k"))
        Assert.DoesNotContain("warning :", o)
        Assert.Contains("0 warnings found", o)
    End Sub

    <Fact>
    Sub DefSkipsStandardDefinitionFiles()
        Dim o As String = ""
        File.Copy(F(IODD), F("IODD-StandardDefinitions1.1.xml"))
        Edit("IODD-StandardDefinitions1.1.xml", Function(s) s.Replace("2024-01-01", "2024-01-02"))
        Assert.Equal(1, Run(o, F("IODD-StandardDefinitions1.1.xml")))
        Assert.Equal(0, Run(o, F("IODD-StandardDefinitions1.1.xml"), "-def"))
        Assert.DoesNotContain("test case", o)
    End Sub

    <Fact>
    Sub StampWrittenCheckedAndTampered()
        Dim o As String = ""
        Assert.Equal(7, Run(o, F(IODD), "-crc"))
        Assert.Equal(0, Run(o, F(IODD), "-s"))
        Assert.Contains("Stamp written", o)
        Assert.DoesNotContain("crc=""0""", File.ReadAllText(F(IODD)))
        Assert.Equal(0, Run(o, F(IODD), "-crc"))
        Assert.DoesNotContain("test case", o)
        Assert.Equal(0, Run(o, F(IODD)))
        Assert.Contains("Stamp is valid", o)
        Edit(IODD, Function(s) s.Replace("A small sensor", "A large sensor"))
        Assert.Equal(7, Run(o, F(IODD), "-crc"))
        ' With errors, -s resets the stamp to 0.
        Edit(IODD, Function(s) s.Replace("2024-01-01", "2024-01-02"))
        Assert.Equal(1, Run(o, F(IODD), "-s"))
        Assert.Contains("Stamp set to 0", o)
        Assert.Contains("crc=""0""", File.ReadAllText(F(IODD)))
    End Sub

    <Fact>
    Sub HelpAndCommandLineErrors()
        Dim o As String = ""
        Assert.Equal(4, Run(o, "-?"))
        Assert.Contains("Return values:", o)
        Assert.Equal(5, Run(o, F(IODD), "-x"))
        Assert.Contains("Parameter -x not existing", o)
        Assert.Equal(5, Run(o, F("missing.xml")))
        Assert.Contains("Error in Parameter: <Filename>", o)
    End Sub

    <Fact>
    Sub BatchRunsTheFilesOfTestLst()
        Dim o As String = ""
        Dim lst = Path.Combine(Path.GetDirectoryName(GetType(clsParser).Assembly.Location), "TEST.LST")
        Try
            ' Only "+" lines count with -+; the missing file is not marked.
            File.WriteAllText(lst, "' comment" & vbLf & "-w -l" & F("batch.log") & " -+" & vbLf &
                              "+" & F(IODD) & vbLf & F("missing.xml") & vbLf & "+" & F(LANG) & vbLf)
            Assert.Equal(0, Run(o, "-ELNERO"))
            Dim log = File.ReadAllText(F("batch.log"))
            Assert.Equal(3, log.Split({"Checks file : "}, StringSplitOptions.None).Length - 1)
            Assert.Contains("Checks file : " & F(LANG), log)
            File.Delete(lst)   ' the checker keeps the list open
            File.WriteAllText(lst, "' only a comment" & vbLf)
            Assert.Equal(0, Run(o, "-ELNERO"))
        Finally
            File.Delete(lst)
        End Try
    End Sub

    <Fact>
    Sub LanguageFileNotCheckedWhenMainIODDFails()
        Dim o As String = ""
        Edit(IODD, Function(s) s.Replace("2024-01-01", "2024-01-02"))
        Assert.Equal(1, Run(o, F(LANG)))
        Assert.DoesNotContain("Checks file : " & F(LANG), o)
    End Sub

    <Fact>
    Sub FaultyFilesGiveTheirExitCodes()
        Dim o As String = ""
        Dim orig = File.ReadAllText(F(IODD))
        File.WriteAllText(F(IODD), orig.Replace("</ProfileHeader>", "</ProfileHeade>"))
        Assert.Equal(3, Run(o, F(IODD)))
        File.WriteAllText(F(IODD), orig.Replace("IODD/2010/10""", "IODD/2009/11"""))
        Assert.Equal(2, Run(o, F(IODD)))
        Assert.Contains("is not valid for IODD1.1", o)
        File.WriteAllText(F(IODD), orig.Replace("<DocumentInfo version=""V1.0"" releaseDate=""2024-01-01"" copyright=""Copyright 2024 Acme""/>", ""))
        Assert.Equal(2, Run(o, F(IODD)))
        Assert.Contains("No check of business rules", o)
        File.WriteAllText(F(IODD), orig.Replace("<ObserverRoleMenuSet>" & vbLf & "          <IdentificationMenu menuId=""M_Ident""/>", "<ObserverRoleMenuSet>" & vbLf & "          <IdentificationMenu menuId=""M_None""/>"))
        Assert.Equal(1, Run(o, F(IODD)))
        Assert.Contains("test case : ""User interface menuset references"" : errors occured", o)
    End Sub

    <Fact>
    Sub LinkedImageIsChecked()
        Dim o As String = ""
        Edit(IODD, Function(s) s.Replace("<DeviceVariant productId=""S1"">", "<DeviceVariant productId=""S1"" deviceIcon=""Acme-Sensor1-icon.png"">"))
        Assert.Equal(1, Run(o, F(IODD)))
        Assert.Contains("test case : ""File name convention and format of linked files""", o)
    End Sub

    <Fact>
    Sub ConditionIsReadWithoutStdVariableRef()
        Dim o As String = ""
        Edit(IODD, Function(s) s.Replace("<StdVariableRef id=""V_DirectParameters_1""/>" & vbLf & "        <StdVariableRef id=""V_DirectParameters_2""/>",
                                         "<Variable id=""V_Sel"" index=""64"" accessRights=""ro""><Datatype xsi:type=""UIntegerT"" bitLength=""8""/><Name textId=""TI_PDIn""/></Variable>") _
                                .Replace("<VariableRef variableId=""V_DirectParameters_1""/>", "<VariableRef variableId=""V_Sel""/><MenuRef menuId=""M_Sub""><Condition variableId=""V_Other"" value=""1""/></MenuRef>"))
        Assert.Equal(1, Run(o, F(IODD)))
        Assert.DoesNotContain("test case : ""TC_ReadIODDStructures"" : errors occured", o)
        Assert.Contains("error : StdVariableRef id=V_DirectParameters_1 is missing", o)
        Assert.Contains("error : variable referenced by the condition not found", o)
    End Sub

    <Fact>
    Sub IntegerBeyondLongRangeIsOutOfRange()
        Dim o As String = ""
        Edit(IODD, Function(s) WithVariables(s,
            "<Variable id=""V_Big"" index=""64"" accessRights=""ro""><Datatype xsi:type=""IntegerT"" bitLength=""64""><ValueRange lowerValue=""0"" upperValue=""99999999999999999999""/></Datatype><Name textId=""TI_PDIn""/></Variable>"))
        Assert.Equal(1, Run(o, F(IODD)))
        Assert.Contains("error : upperValue out of range", o)
        Assert.DoesNotContain("too large or too small", o)
    End Sub

    <Fact>
    Sub FloatRangeIsReadWithItsPointUnderACommaLocale()
        Dim o As String = ""
        Edit(IODD, Function(s) WithVariables(s,
            "<Variable id=""V_F"" index=""64"" accessRights=""ro""><Datatype xsi:type=""Float32T""><ValueRange lowerValue=""1.5"" upperValue=""10""/></Datatype><Name textId=""TI_PDIn""/></Variable>"))
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Run(o, F(IODD))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
        Assert.Contains("test case : ""Variable Definition"" : ok", o)
    End Sub

    <Fact>
    Sub LanguageFileWithoutTexts()
        Dim o As String = ""
        Edit(LANG, Function(s) s.Replace("    <Text id=""TI_VendorText"" value=""Acme Sensoren""/>" & vbLf, "").Replace("    <Text id=""TI_ProductDescr"" value=""Ein kleiner Sensor""/>" & vbLf, ""))
        Assert.Equal(0, Run(o, F(LANG)))
        Assert.Contains("warning : Text id=TI_VendorText is not translated", o)
        Assert.Contains("7 warnings found", o)
    End Sub

    <Fact>
    Sub ConditionOnWholeRecordIsNotAllowed()
        Dim o As String = ""
        Edit(IODD, Function(s) WithVariables(s,
            "<Variable id=""V_Rec"" index=""64"" accessRights=""ro""><Datatype xsi:type=""RecordT"" bitLength=""16"">" &
            "<RecordItem subindex=""1"" bitOffset=""8""><SimpleDatatype xsi:type=""UIntegerT"" bitLength=""8""/><Name textId=""TI_PDIn""/></RecordItem>" &
            "<RecordItem subindex=""2"" bitOffset=""0""><SimpleDatatype xsi:type=""UIntegerT"" bitLength=""8""/><Name textId=""TI_PDIn""/></RecordItem>" &
            "</Datatype><Name textId=""TI_PDIn""/></Variable>") _
                                .Replace("<VariableRef variableId=""V_DirectParameters_1""/>", "<VariableRef variableId=""V_DirectParameters_1""/><MenuRef menuId=""M_Sub""><Condition variableId=""V_Rec"" value=""1""/></MenuRef>"))
        Assert.Equal(1, Run(o, F(IODD)))
        Assert.DoesNotContain("test case : ""TC_MenuCondition""", o)
        Assert.Contains("error : xsi:type RecordT not allowed", o)
    End Sub

    <Fact>
    Sub LanguageFileNameWithoutDashBetweenVendorAndDevice()
        Dim o As String = ""
        File.Move(F(LANG), F("AcmeSensor1-20240101-IODD1.1-de.xml"))
        Run(o, F("AcmeSensor1-20240101-IODD1.1-de.xml"))
        Assert.Contains("error : IODD language file name convention", o)
    End Sub

    <Fact>
    Sub ArrayOfTwentyBytesNeedsConfig3()
        Dim o As String = ""
        Edit(IODD, Function(s) WithVariables(s,
            "<Variable id=""V_Arr"" index=""64"" accessRights=""rw""><Datatype xsi:type=""ArrayT"" count=""20""><SimpleDatatype xsi:type=""UIntegerT"" bitLength=""8""/></Datatype><Name textId=""TI_PDIn""/></Variable>"))
        Assert.Equal(1, Run(o, F(IODD)))
        Assert.Contains("error : variable with length > 12 bytes is found. Test/Config3 shall be defined", o)
    End Sub

    <Fact>
    Sub RecordItemWithTooManyValueRanges()
        Dim o As String = ""
        Edit(IODD, Function(s) WithVariables(s,
            "<Variable id=""V_Rec"" index=""64"" accessRights=""ro""><Datatype xsi:type=""RecordT"" bitLength=""8"">" &
            "<RecordItem subindex=""1"" bitOffset=""0""><SimpleDatatype xsi:type=""UIntegerT"" bitLength=""8"">" & String.Concat(Enumerable.Range(0, 33).Select(Function(i) "<ValueRange lowerValue=""" & 2 * i & """ upperValue=""" & 2 * i + 1 & """/>")) &
            "</SimpleDatatype><Name textId=""TI_PDIn""/></RecordItem></Datatype><Name textId=""TI_PDIn""/></Variable>"))
        Assert.Equal(1, Run(o, F(IODD)))
        Assert.Contains("error : number of SingleValues exceeds 255 or number of ValueRanges exceeds 32", o)
    End Sub

    <Fact>
    Sub UnknownStdVariableRefIsNotCheckedAgainstAnotherVariable()
        Dim o As String = ""
        Edit(IODD, Function(s) WithVariables(s,
            "<StdVariableRef id=""V_Unknown""><ValueRange lowerValue=""0"" upperValue=""1""/></StdVariableRef>"))
        Run(o, F(IODD))
        Assert.DoesNotContain("error : lowerValue out of range", o)
    End Sub

    <Fact>
    Sub UnionVariableOtherThanProcessDataIsAnError()
        Dim o As String = ""
        Edit(IODD, Function(s) WithVariables(s,
            "<Variable id=""V_Union"" index=""64"" accessRights=""ro""><Datatype xsi:type=""ProcessDataInUnionT""/><Name textId=""TI_PDIn""/></Variable>") _
                                .Replace("<VariableRef variableId=""V_DirectParameters_1""/>", "<VariableRef variableId=""V_DirectParameters_1""/><VariableRef variableId=""V_Union""/>"))
        Assert.Equal(1, Run(o, F(IODD)))
        Assert.Contains("test case : ""Menu references"" : errors occured", o)
        Assert.DoesNotContain("test case : ""Menu references"" : warnings occured", o)
    End Sub
End Class

''' <summary>
''' The checker's own XML paths, read through clsXML as the test cases read them.
''' </summary>
Public Class XmlPathTests

    <Fact>
    Sub PathBelowSelfClosingRootIsNotFound()
        Dim x As New clsXML
        Dim t = Threading.Tasks.Task.Run(Function() x.XmlGetElementString("<IODevice/>", "IODevice\Stamp"))
        Assert.True(t.Wait(TimeSpan.FromSeconds(10)), "the path search does not end")
        Assert.Equal("", t.Result)
    End Sub

    <Fact>
    Sub AttributeValuePassesOverAnElementWithoutTheWhereAttribute()
        Dim s As String = "<IODevice xmlns=""http://www.io-link.com/IODD/2010/10""><Text value=""a""/><Text id=""T2"" value=""b""/></IODevice>"
        Assert.Equal("b", New clsXML().GetAttributeValue(s, "//iodd:Text", "id", "T2", "value"))
        ' the matched element without the attribute asked for
        Assert.Equal("", New clsXML().GetAttributeValue(s, "//iodd:Text", "id", "T2", "lang"))
    End Sub
End Class
