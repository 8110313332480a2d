' Runs the IODD 1.1 checker from the command line. Main chooses between a single run and a batch
' run driven by TEST.LST. Main1 sends a language file through a check of its main IODD first, and
' Main_Check performs one complete check of one file. Main_Check builds a parameter dictionary
' from the global and per-parser parameters, checks the command line against it, then runs a
' namespace check, a stamp-only check or all parsers plus stamp handling. Output goes through
' ConsoleWriteLine, which writes to StrW instead of the console while LogFileRequired is set, so
' the two are set and cleared together.
Imports System.IO
Imports System.Globalization

Module modMain

    Public Const TEMP As String = "TMP_IODD11CHECKER_TMP"                    ' Name of temp directory
    Public Const TESTLST As String = "TEST.LST"                              ' contains files to be tested in batch mode
    ''' <summary>
    ''' Set once at the start of Main to the system temp path plus TEMP; Path.GetTempPath already
    ''' ends with a separator, so none is added between them.
    ''' </summary>
    Public TempPath As String                                                   ' Temp path of TEMP
    Public Const AZ As String = Chr(34)                                         ' Anführungszeichen
    Public Const TABwidth As Integer = 2

    ''' <summary>
    ''' File names of the standard definition files in each language; when -def is enabled,
    ''' Main_Check compares the checked file's name against them case-insensitively and skips the
    ''' parser run on a match.
    ''' </summary>
    Public Const STDDEF As String = "IODD-StandardDefinitions1.1.xml"
    Public Const STDDEFDE As String = "IODD-StandardDefinitions1.1-de.xml"
    Public Const STDDEFFR As String = "IODD-StandardDefinitions1.1-fr.xml"
    Public Const STDDEFES As String = "IODD-StandardDefinitions1.1-es.xml"
    Public Const STDDEFIT As String = "IODD-StandardDefinitions1.1-it.xml"
    Public Const STDDEFJA As String = "IODD-StandardDefinitions1.1-ja.xml"
    Public Const STDDEFKO As String = "IODD-StandardDefinitions1.1-ko.xml"
    Public Const STDDEFPT As String = "IODD-StandardDefinitions1.1-pt.xml"
    Public Const STDDEFRU As String = "IODD-StandardDefinitions1.1-ru.xml"
    Public Const STDDEFZH As String = "IODD-StandardDefinitions1.1-zh.xml"
    Public Const UNITDEF As String = "IODD-StandardUnitDefinitions1.1.xml"
    Public Const UNITDEFDE As String = "IODD-StandardUnitDefinitions1.1-de.xml"
    Public Const UNITDEFFR As String = "IODD-StandardUnitDefinitions1.1-fr.xml"

    ''' <summary>
    ''' Module-wide clsXML instance; Main_Check declares its own local xLib, which hides this one
    ''' inside that function.
    ''' </summary>
    Public xLib As New clsXML
    
    ''' <summary>
    ''' Returned from Main as the process exit code, so these numbers are what a calling script
    ''' sees; batch mode only ever returns Ok or CommandlineError.
    ''' </summary>
    Private Enum eResult
        Ok = 0
        CheckingError = 1
        ValidationError = 2
        NotWellFormed = 3
        Help = 4
        CommandlineError = 5
        AccessDenied = 6
        CrcError = 7
    End Enum

    ''' <summary>
    ''' Reset to False at the start of every Main_Check; when the parsers report errors it chooses
    ''' the exit code, True giving CheckingError and False giving ValidationError.
    ''' </summary>
    Public XMLValidationOK As Boolean = False
    ''' <summary>
    ''' Log writer opened by Main_Check when -l is enabled and closed at its end; it is only written
    ''' while LogFileRequired is True.
    ''' </summary>
    Dim StrW As StreamWriter
    Dim StrR As StreamReader
    ' I will read commandolines from this file, if no CMD line present and argument -ELNERO is submittet
    Private LogFileRequired As Boolean = False                                            ' Globals --------------------------
    ''' <summary>
    ''' The returned eResult number is the exit code. With exactly the one argument -ELNERO it runs
    ''' the batch from TEST.LST; any other argument list is passed to Main1 once.
    ''' </summary>
    Function Main(ByVal cmdArgs() As String) As Integer
        Dim Result As eResult
        TempPath = Path.GetTempPath & TEMP

        ' "-ELNERO" as the only argument switches to batch mode, driven by TEST.LST in the program
        ' directory. Any other argument list goes straight to Main1 below.
        If cmdArgs.Length = 1 Then
            If cmdArgs(0) = "-ELNERO" Then
                Dim Plus As Boolean = False
                Dim Help As Boolean = False
                ' Emptied so that the first non-comment line of TEST.LST is parsed as the argument
                ' line; every later line names a file to check.
                cmdArgs = New String() {}
                If Dir(My.Application.Info.DirectoryPath & "\" & TESTLST) <> "" Then
                    StrR = My.Computer.FileSystem.OpenTextFileReader(My.Application.Info.DirectoryPath & "\" & TESTLST)

                    Dim OneRun As Boolean
                    Dim Files() As String = New String() {}
                    Do While Not StrR.EndOfStream
                        Dim Line As String = StrR.ReadLine
                        ' Beginnt die Zeile mit "'", dann soll diese nicht gewertet werden
                        If Strings.Mid(Line, 1, 1) <> "'" Then
                            ' GetArgsFromLine always grows cmdArgs by at least one slot, so only
                            ' the very first non-comment line takes this branch, even when that
                            ' line is empty.
                            If cmdArgs.Length = 0 Then
                                GetArgsFromLine(Line, cmdArgs, Plus, Help)
                            Else
                                Dim Temp As String
                                ' With -+ on the argument line only lines starting with "+" are
                                ' files, e.g. "+a.xml" gives "a.xml" while "b.xml" is ignored;
                                ' without -+ every line is a file.
                                If Plus Then
                                    If Strings.Mid(Line, 1, 1) = "+" Then
                                        Temp = Strings.Mid(Line, 2, Line.Length)
                                    Else
                                        Temp = ""
                                    End If
                                Else
                                    Temp = Line
                                End If
                                If Temp <> "" Then
                                    ReDim Preserve Files(Files.Length)
                                    ' A path is kept as given only when its second character is
                                    ' ":" or it starts with "/". Anything else is joined to the
                                    ' program directory.
                                    If Strings.Mid(Temp, 2, 1) <> ":" And Strings.Mid(Temp, 1, 1) <> "/" Then
                                        Temp = My.Application.Info.DirectoryPath & "\" & Temp
                                    End If
                                    Files(Files.Length - 1) = Temp
                                    ' A single missing file stops the whole batch before any check
                                    ' has run.
                                    If Dir(Temp) = "" Then
                                        Console.WriteLine("########################## File not found: " & Temp)
                                        Console.ReadKey()
                                        Return eResult.CommandlineError
                                    End If
                                End If
                            End If
                        End If
                    Loop
                    ' Help requested on the argument line shows the help once instead of checking
                    ' the listed files.
                    If cmdArgs.Length = 1 AndAlso cmdArgs(0) = "-?" Then
                        Main1(cmdArgs, OneRun)
                    Else
                        ' Slot 0 was left free by GetArgsFromLine and receives each file in turn.
                        ' OneRun is False only for the first file, so a log named with -l is
                        ' overwritten for it and appended to for every later file.
                        For I = 0 To Files.Length - 1
                            cmdArgs(0) = Files(I)
                            Main1(cmdArgs, OneRun)
                            OneRun = True
                        Next
                    End If
                Else
                    Console.WriteLine("########################## File not found: " & TESTLST)
                End If
                ' The batch returns Ok whatever the individual checks found; their results appear
                ' only in the output.
                Return eResult.Ok
            End If
        End If

        Result = Main1(cmdArgs, False)
#If ConsoleRun = 1 Then
        ' Compiled in only when the ConsoleRun constant is 1, keeping the console open until a key
        ' is pressed.
        Call Console.ReadKey()
#End If

        Return Result

    End Function

    ''' <summary>
    ''' Splits one argument line at spaces, keeping text between double quotes together so paths
    ''' with spaces survive. -? and -+ are turned into the ByRef flags; every other token is
    ''' appended to cmdArgs.
    ''' </summary>
    Private Sub GetArgsFromLine(ByVal Line As String, ByRef cmdArgs As String(), ByRef RunPlus As Boolean,
                            ByRef Help As Boolean)
        Dim Text As String
        Dim s As String
        ' Reserves slot 0 for the file name that Main writes into it for each batch run.
        ReDim Preserve cmdArgs(cmdArgs.Length)
        Text = Line
        ' Each pass removes one argument from the front of Text. Because And binds tighter than
        ' Or, an argument counts as unquoted when there is no quote at all or a space comes before
        ' the first quote.
        Do While Text.Length > 0
            ' In Text stehen mehrere Argument, wir greifen das 1. heraus
            If InStr(Text, " ") < InStr(Text, Chr(34)) And InStr(Text, " ") > 0 Or InStr(Text, Chr(34)) = 0 Then
                ' Argument ohne "Anfuehrungszeichen"
                If InStr(Text, " ") = 0 Then
                    s = Mid(Text, 1, Text.Length)
                Else
                    s = Mid(Text, 1, InStr(Text, " ") - 1)
                End If
                ' Drops the token and the one space after it; the rest is not trimmed, so two
                ' spaces in a row yield an empty argument, e.g. "a  b" gives "a", "" and "b".
                Text = Mid(Text, s.Length + 2, Text.Length)
            Else
                ' Argument mit "Anfuehrungszeichen"
                s = Mid(Text, 1, InStr(Text, Chr(34)) - 1)
                ' Text before the opening quote is kept as a prefix and joined to the quoted text,
                ' with both quotes removed, e.g. -x"a b" c gives the argument -xa b and leaves c;
                ' the rest is trimmed after the closing quote.
                Text = Mid(Text, s.Length + 2, Text.Length)
                s = s & Mid(Text, 1, InStr(Text, Chr(34)) - 1)
                Text = Trim(Mid(Text, InStr(Text, Chr(34)) + 1, Text.Length))
            End If
            Select Case s
                Case "-?"   ' Rueckgabe Help
                    ' -? discards every argument collected so far and any that follow on the line,
                    ' leaving only -?.
                    ReDim cmdArgs(0)
                    cmdArgs(0) = "-?"
                    Help = True
                    Exit Sub
                ' -+ is a batch-only switch and is not passed on to the checker.
                Case "-+"   ' Rueckgabe Plus
                    RunPlus = True
                Case Else
                    ReDim Preserve cmdArgs(cmdArgs.Length)
                    cmdArgs(cmdArgs.Length - 1) = s
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Finds the file to check and, for an external language text document, first checks its main
    ''' IODD from the same folder; the language file is checked only if that check returns Ok. Any
    ''' other IODD goes straight to Main_Check.
    ''' </summary>
    Private Function Main1(ByVal cmdArgs() As String, ByVal Append As Boolean) As eResult
        Dim Checksum As UInt32 = 0
        Dim IODDType As clsIODD.eIODDType
        Dim FileName As String = ""
        Dim IODD As clsIODD
        Dim File As String
        Dim Arg As String
        Dim Arg1 As String
        Dim Arg2 As String
        Dim Datei As String
        Dim i As Integer
        Dim cmdArgs1() As String
        Dim Zw As eResult
        ' The first argument not starting with - is taken as the file; without one Main_Check
        ' still runs, so it can report the command line or show help.
        For Each Arg In cmdArgs
            If Mid(Arg, 1, 1) <> "-" Then
                FileName = Arg
                Exit For
            End If
        Next
        If FileName = "" Then
            Return Main_Check(cmdArgs, Append, Checksum)
        End If
        IODD = New clsIODD
        IODDType = IODD.GetIODDType(FileName).IODDType
        ' Both unparseable XML and XML that is not an IODD return NotWellFormed; with -k among the
        ' arguments it waits for a key first.
        If IODDType = clsIODD.eIODDType.NotWellFormed Then
            Console.WriteLine("XML file not well formed: " & FileName)
            For Each Arg1 In cmdArgs
                If Arg1 = "-k" Then
                    Console.ReadKey()
                End If
            Next
            Return eResult.NotWellFormed
        ElseIf IODDType = clsIODD.eIODDType.NoIODDType Then
            Console.WriteLine("XML file is not an IODD type: " & FileName)
            For Each Arg2 In cmdArgs
                If Arg2 = "-k" Then
                    Console.ReadKey()
                End If
            Next
            Return eResult.NotWellFormed
        ElseIf IODDType = clsIODD.eIODDType.ExternalTextDocument Then
            ' The name alone is used to derive the main IODD's name, which is then looked for in
            ' the language file's folder.
            File = GetFile(FileName)
            ' Starts before the four-character extension and cuts at the last "-", e.g.
            ' "ABC-IODD1.1-de.xml" becomes "ABC-IODD1.1.xml" (the extension kept as written). With
            ' no "-" the name stays unchanged.
            For i = File.Length - 4 To 1 Step -1
                If Mid(File, i, 1) = "-" Then
                    File = Mid(File, 1, i - 1) & Mid(File, File.Length - 3)
                    Exit For
                End If
            Next
            ' When no main IODD name can be derived, or no file of that name exists, the language
            ' file is checked on its own.
            If File = "" Then
                Return Main_Check(cmdArgs, Append, Checksum)
            End If
            Datei = GetPathWithSlash(FileName) & File
            If Dir(Datei) = "" Then
                Return Main_Check(cmdArgs, Append, Checksum)
            End If
            ' A copy is changed so that cmdArgs still names the language file for the second
            ' check; only the first non-dash argument is replaced.
            cmdArgs1 = DirectCast(cmdArgs.Clone, String())
            For i = 0 To cmdArgs1.Length - 1
                If Mid(cmdArgs1(i), 1, 1) <> "-" Then
                    cmdArgs1(i) = GetPathWithSlash(FileName) & File
                    Exit For
                End If
            Next
            ' Checksum is the same variable in both calls, so whatever the main file's check
            ' leaves in it is what the language file's check starts with.
            Zw = Main_Check(cmdArgs1, Append, Checksum)
            Select Case Zw
                Case eResult.Ok
                    ' Append is forced to True for the language file, so its results follow the
                    ' main file's in one log.
                    Return Main_Check(cmdArgs, True, Checksum)
                Case Else
                    ' A failed main IODD returns its own result, and the language file is not
                    ' checked.
                    Console.WriteLine(vbCr & "No check of language file if validation error with main IODD")
                    For Each Arg In cmdArgs
                        If Arg = "-k" Then
                            Console.ReadKey()
                        End If
                    Next
                    Return Zw
            End Select
        Else
            Return Main_Check(cmdArgs, Append, Checksum)
        End If
    End Function

    ''' <summary>
    ''' Performs one full check of one file. The order is fixed: type check, temp folder, parameter
    ''' collection, command line check, then either help, a namespace failure, a stamp-only check or
    ''' the parser run with stamp handling, and finally cleanup.
    ''' </summary>
    Private Function Main_Check(ByVal cmdArgs() As String, ByVal Append As Boolean, ByRef Checksum As UInt32) As eResult
        XMLValidationOK = False
        Dim theKey As clsBaseParameter = Nothing
        Dim ErrorStr As String = ""
        Dim IODDType As clsIODD.eIODDType
        Dim File As String
        Dim xLib As clsXML
        Dim Parameters As New Dictionary(Of String, clsBaseParameter)
        Dim parsers As List(Of clsParser)
        Dim check As clsBaseParameter.eCheck
        Dim Result As eResult = eResult.Ok
        ' Output goes to the console until -l is evaluated below, so ShowTitle always prints to
        ' the console first.
        LogFileRequired = False       ' Akklammer im Compiler ein &define CONSOLERUN=1
        ShowTitle()

        Dim Temp As clsTempFolder
        Dim FileWithPath As String = ""
        Dim IODD As clsIODD
        Dim XMLDoc As String
        Dim XMLOK As Boolean
        Dim UnitCheckOnly As Boolean

        Dim Arg As String
        Dim Arg1 As String
        Dim Arg2 As String
        Dim i As Integer
        Dim i1 As Integer
        Dim s As String
        Dim StandardDefinitionsFile As Boolean

        For Each Arg In cmdArgs
            If Mid(Arg, 1, 1) <> "-" Then
                FileWithPath = Arg
                Exit For
            End If
        Next
        If FileWithPath = "" Then
        Else
            IODD = New clsIODD
            With IODD
                ' The type is checked again here because the main IODD derived in Main1 reaches
                ' this function unchecked.
                Dim sIODDType = IODD.GetIODDType(FileWithPath)
                IODDType = sIODDType.IODDType
                If IODDType = clsIODD.eIODDType.NotWellFormed Then
                    Console.WriteLine("XML file is not well formed: " & FileWithPath)
                    For Each Arg1 In cmdArgs
                        If Arg1 = "-k" Then
                            Console.ReadKey()
                        End If
                    Next
                    Return eResult.NotWellFormed
                ElseIf IODDType = clsIODD.eIODDType.NoIODDType Then
                    Console.WriteLine("XML file is not an IODD type: " & FileWithPath)
                    For Each Arg2 In cmdArgs
                        If Arg2 = "-k" Then
                            Console.ReadKey()
                        End If
                    Next
                    Return eResult.NotWellFormed
                End If
            End With
        End If


        ' check if temp folder are created
        Temp = New clsTempFolder
        ' Returns before any parameter is read if the temp folder can't be made; there is then
        ' nothing to remove.
        If Not Temp.CreateTempFolder() Then
            ConsoleWriteLine("can't create temp folder, access denied")
            ConsoleWriteLine("no check")
            Return eResult.AccessDenied
        End If

        ' Every parser adds its own switches to the one dictionary, keyed by switch, before the
        ' command line is checked against it.
        parsers = modParser.GetAllParser()

        modParser.AddGlobalParameters(Parameters)

        For Each p As clsParser In parsers
            p.AddParserSpecificParameters(Parameters)
        Next

        ' For C_NOMATCH the error text comes from ErrorStr, for the other failures from theKey;
        ' every failure prints the error and the help and sets CommandlineError, which skips all
        ' checks below.
        check = modParser.CheckCommandLine(cmdArgs, theKey, ErrorStr, Parameters)
        Select Case check
            Case clsBaseParameter.eCheck.C_NOMATCH
                modParser.WriteCommandLineError(ErrorStr, check)
                modParser.WriteCommandLineHelp(Parameters)
                Result = eResult.CommandlineError

            Case clsBaseParameter.eCheck.C_OK

            Case clsBaseParameter.eCheck.C_PARAERROR
                modParser.WriteCommandLineError(theKey.theKey, check)
                modParser.WriteCommandLineHelp(Parameters)
                Result = eResult.CommandlineError

            Case clsBaseParameter.eCheck.C_PARAMISSING
                ' A missing parameter is tolerated when the only argument is -?, so the help can
                ' still be shown.
                If cmdArgs.Length = 1 Then
                    If cmdArgs(0) = "-?" Then
                        Exit Select
                    End If
                End If
                modParser.WriteCommandLineError(theKey.theKey, check)
                modParser.WriteCommandLineHelp(Parameters)
                Result = eResult.CommandlineError

            Case clsBaseParameter.eCheck.C_MULTIPLE
                modParser.WriteCommandLineError(theKey.theKey, check)
                modParser.WriteCommandLineHelp(Parameters)
                Result = eResult.CommandlineError

            Case clsBaseParameter.eCheck.C_ACCESSDENIED
                modParser.WriteCommandLineError(theKey.theKey, check)
                modParser.WriteCommandLineHelp(Parameters)
                Result = eResult.CommandlineError

        End Select

        ' Help is shown only when the command line was otherwise valid; Result then becomes Help
        ' and no file is read.
        If Parameters.ContainsKey("-?") Then
            Dim b As clsBaseParameter = Parameters("-?")
            If b.mEnabled And Result = eResult.Ok Then
                ' Hifetext anzeigen
                modParser.WriteCommandLineHelp(Parameters)
                Result = eResult.Help
            ElseIf Result = eResult.Ok Then
                ' ConsolReports mit Eintrag Checkt <file.xml> in Logdatei
                ConsoleWriteLine("Checks file : " & Parameters("-f").theValue(1))
                ' check if a result logfile in cmdargs
                If Parameters.ContainsKey("-l") Then
                    Dim logFileParam As clsBaseParameter = Parameters("-l")
                    ' From here on ConsoleWriteLine goes to the log, so the title and file line
                    ' are written again into it, and the summary below is copied to the console as
                    ' well.
                    If logFileParam.mEnabled Then
                        ' Write to internal Log file
                        LogFileRequired = True
                        ' Append is False for a single run or the first batch file, which
                        ' overwrites the log, and True otherwise.
                        StrW = My.Computer.FileSystem.OpenTextFileWriter(logFileParam.theValue(1), Append)
                        ShowTitle()
                        ConsoleWriteLine("Checks file : " & Parameters("-f").theValue(1))
                    End If
                End If
                UnitCheckOnly = False
                ' check if file is an xml file, if valid exit and give result errors
                XMLDoc = My.Computer.FileSystem.ReadAllText(Parameters("-f").theValue(1))
                xLib = New clsXML
                ' A file whose root namespace is not the IODD 1.1 one is reported as a validation
                ' error and none of the parsers run.
                If xLib.GetNameSpaceIODD(XMLDoc) <> "http://www.io-link.com/IODD/2010/10" Then
                    ErrorStr = "Namespace '" & xLib.GetNameSpaceIODD(XMLDoc) & "' is not valid for IODD1.1"
                    Result = eResult.ValidationError
                    ConsoleWriteLine(ErrorStr)
                    ConsoleWriteLine("======================================================")
                    If LogFileRequired Then
                        Console.WriteLine(ErrorStr)
                        Console.WriteLine("======================================================")
                    End If
                    UnitCheckOnly = True
                ElseIf Parameters.ContainsKey("-crc") Then
                    ' Stamps useful with parser IODD this ISN'T a language parser
                    Dim StampParam As clsBaseParameter = Parameters("-crc")
                    ' -crc only checks the existing stamp; Result becomes Ok or CrcError and the
                    ' parsers are skipped.
                    If StampParam.mEnabled Then
                        Dim C As New clsCRC
                        Dim E As New clsErr
                        Dim C1 As clsErr.Code
                        C1 = C.CheckCRC(Parameters("-f").theValue(1), Checksum)
                        If C1 = clsErr.Code.ok Then
                            ErrorStr = "Stamp is valid"
                            Result = eResult.Ok
                        Else
                            ErrorStr = "Stamp is not valid"
                            Result = eResult.CrcError
                        End If
                        ConsoleWriteLine(ErrorStr)
                        ConsoleWriteLine("======================================================")
                        If LogFileRequired Then
                            Console.WriteLine(ErrorStr)
                            Console.WriteLine("======================================================")
                        End If
                        UnitCheckOnly = True
                    End If
                End If
                If Not UnitCheckOnly Then

                    StandardDefinitionsFile = False
                    If Parameters.ContainsKey("-def") Then
                        Dim StdDefParam As clsBaseParameter = Parameters("-def")
                        If StdDefParam.mEnabled Then
                            ' GetFile makes the comparison use the name only and UCase makes it
                            ' case-insensitive; both Case lists have the same effect, so any of
                            ' these names skips the parser run and leaves the error count at 0.
                            Select Case UCase(GetFile(Parameters("-f").theValue(1)))
                                Case UCase(STDDEF), UCase(UNITDEF)
                                    StandardDefinitionsFile = True
                                Case UCase(STDDEFDE), UCase(STDDEFFR), UCase(STDDEFES), UCase(STDDEFIT), UCase(STDDEFJA),
                                     UCase(STDDEFKO), UCase(STDDEFPT), UCase(STDDEFRU), UCase(STDDEFZH),
                                     UCase(UNITDEFDE), UCase(UNITDEFFR)
                                    StandardDefinitionsFile = True
                            End Select
                        End If
                    End If

                    i = 0
                    i1 = 0
                    If Not StandardDefinitionsFile Then
                        ' Each parser gets the full parameter dictionary and the error count so
                        ' far; its return value is added, so i is the total of all parsers'
                        ' errors. Warnings are summed from clsParser.myWarnings as it stands after
                        ' each parser's Check.
                        For Each p In parsers
                            p.Parameters = Parameters
                            i += p.Check(Parameters, i)
                            i1 += clsParser.myWarnings
                        Next
                    End If

                    s = "" ' Stamp setzen oder prüfen
                    File = Parameters("-f").theValue(1)
                    ' With no errors and -s enabled the stamp is written (third argument False);
                    ' with errors it is set to 0 (True). Without -s enabled the stamp is only
                    ' checked, and a valid stamp on a file with errors is reported as a warning.
                    ' If -s is not a known key, s stays empty.
                    If i = 0 Then
                        If Parameters.ContainsKey("-s") Then
                            If Parameters("-s").Enabled Then
                                Dim C As New clsCRC
                                Dim E As clsErr.Code
                                E = C.WriteStamp(File, File, False, Checksum, True)
                                If E = clsErr.Code.ok Then
                                    s = "Stamp written"
                                Else
                                    s = "Stamp can't be written"
                                End If
                            Else
                                Dim C As New clsCRC
                                Dim E As New clsErr
                                Dim C1 As clsErr.Code
                                C1 = C.CheckCRC(File, Checksum)
                                If C1 = clsErr.Code.ok Then
                                    s = "Stamp is valid"
                                Else
                                    s = "Stamp is not valid"
                                End If
                            End If
                        End If
                    Else
                        If Parameters.ContainsKey("-s") Then
                            If Parameters("-s").Enabled Then
                                Dim C As New clsCRC
                                Dim E As clsErr.Code
                                E = C.WriteStamp(File, File, True, Checksum, True)
                                If E = clsErr.Code.ok Then
                                    s = "Stamp set to 0"
                                Else
                                    s = "Stamp can't be set to 0"
                                End If
                            Else
                                Dim C As New clsCRC
                                Dim E As New clsErr
                                Dim C1 As clsErr.Code
                                C1 = C.CheckCRC(File, Checksum)
                                If C1 = clsErr.Code.ok Then
                                    s = "Warning: Stamp is valid"
                                Else
                                    s = "Stamp is not valid"
                                End If
                            End If
                        End If
                    End If
                    ' The summary goes through ConsoleWriteLine, so with a log it lands there, and
                    ' the block below repeats it on the console with the log's path.
                    ConsoleWriteLine("======================================================")
                    ConsoleWriteLine("Result of validation and business rules ..............")
                    ConsoleWriteLine(i & " errors found")
                    ConsoleWriteLine(i1 & " warnings found")
                    ConsoleWriteLine(s)
                    ConsoleWriteLine("======================================================")
                    If LogFileRequired Then
                        Console.WriteLine("======================================================")
                        Console.WriteLine("Result of validation and business rules ..............")
                        Console.WriteLine(i & " errors found")
                        Console.WriteLine(i1 & " warnings found")
                        Console.WriteLine(s)
                        Console.WriteLine("Logfile written to " & Parameters("-l").theValue(1))
                        Console.WriteLine("======================================================")
                    End If
                    ' Zero errors gives Ok even when the stamp could not be written or is not
                    ' valid; otherwise XMLValidationOK chooses between CheckingError and
                    ' ValidationError.
                    If i = 0 Then
                        Result = eResult.Ok
                    Else
                        If XMLValidationOK Then
                            Result = eResult.CheckingError
                        Else
                            Result = eResult.ValidationError
                        End If
                    End If
                End If
            End If
        End If

        ' Reached by every path that got past the temp folder creation, including help and command
        ' line errors.
        Temp.RemoveTempFolder()

        ' The next Main_Check resets LogFileRequired before writing anything, so the closed writer
        ' is not written to again.
        If Not IsNothing(StrW) Then
            StrW.Close()
        End If
        ' -k waits for a key at the end so the console stays open.
        If Parameters.ContainsKey("-k") Then
            Dim b As clsBaseParameter = Parameters("-k")
            If b.mEnabled = True Then
                Call Console.ReadKey()
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Writes through ConsoleWriteLine, so the banner reaches the log when one is open. A revision
    ''' of 0 is shown as R1 and any other as Beta plus its number, e.g. revision 3 gives Beta 3.
    ''' </summary>
    Private Sub ShowTitle()
        ConsoleWriteLine("======================================================")
        Dim Revision As String = My.Application.Info.Version.Revision
        ' The Integer revision is converted to a String here, so the comparison is against the
        ' text "0".
        If Revision = "0" Then
            Revision = " R1"
        Else
            Revision = " Beta " & My.Application.Info.Version.Revision
        End If
        ConsoleWriteLine("IO Device Description Checker V" & My.Application.Info.Version.Major & "." &
                         My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & Revision)
        ConsoleWriteLine("Checks an IODD V1.1 for syntax and semantic errors")
        ConsoleWriteLine("Copyright (c) 2015-2021 by Sample Consortium")
        ConsoleWriteLine("======================================================")
    End Sub

    ''' <summary>
    ''' Returns the text after the last "\" or "/", e.g. "C:\a\b.xml" gives "b.xml". A name without
    ''' a separator is returned unchanged.
    ''' </summary>
    Public Function GetFile(ByVal FileWithPath As String) As String
        ' Datei aus FileWithPath selektiert
        If InStr(FileWithPath, "\") = 0 And InStr(FileWithPath, "/") = 0 Then
            GetFile = FileWithPath
        Else
            Dim i As Integer
            ' Scans backwards to the last separator; the check above ensures one exists, so the
            ' loop always stops on it. A path ending in a separator gives "".
            For i = Len(FileWithPath) To 1 Step -1
                If Mid(FileWithPath, i, 1) = "\" Or Mid(FileWithPath, i, 1) = "/" Then
                    Exit For
                End If
            Next
            GetFile = Mid(FileWithPath, i + 1, Len(FileWithPath))
        End If
    End Function

    ''' <summary>
    ''' Returns the folder without the trailing "\" or "/", e.g. "C:\a\b.xml" gives "C:\a". Returns ""
    ''' when there is no separator.
    ''' </summary>
    Public Function GetPath(ByVal Datei As String) As String
        ' Path f. Datei
        If InStr(Datei, "\") = 0 And InStr(Datei, "/") = 0 Then Return ""
        ' The check above ensures a separator exists, so this loop stops at it; e.g. "C:\a\b.xml"
        ' is cut to "C:\a\" before the final step drops the separator.
        Do While Microsoft.VisualBasic.Right(Datei, 1) <> "\" And Microsoft.VisualBasic.Right(Datei, 1) <> "/"
            Datei = Microsoft.VisualBasic.Left(Datei, Len(Datei) - 1)
        Loop
        GetPath = Microsoft.VisualBasic.Left(Datei, Len(Datei) - 1)
    End Function

    ''' <summary>
    ''' Like GetPath but keeps the trailing separator, e.g. "C:\a\". Returns "" when there is none, so
    ''' joining it with a name leaves the bare name.
    ''' </summary>
    Public Function GetPathWithSlash(ByVal Datei As String) As String
        ' Path f. Datei
        If InStr(Datei, "\") = 0 And InStr(Datei, "/") = 0 Then Return ""
        ' Same trimming as GetPath, but the separator is kept, so the result can be joined
        ' directly with a file name.
        Do While Microsoft.VisualBasic.Right(Datei, 1) <> "\" And Microsoft.VisualBasic.Right(Datei, 1) <> "/"
            Datei = Microsoft.VisualBasic.Left(Datei, Len(Datei) - 1)
        Loop
        GetPathWithSlash = Datei
    End Function

    ' Writes text to the log file if required, otherwise to the console
    Public Sub ConsoleWriteLine(Optional ByVal Text As String = "")

        ' StrW must be open whenever LogFileRequired is True; Main_Check opens it right after
        ' setting the flag.
        If LogFileRequired Then
            StrW.WriteLine(Text)
        Else
            Console.WriteLine(Text)
        End If

    End Sub

    ''' <summary>
    ''' Parses a date with the culture its separator suggests; Date.Parse throws a FormatException
    ''' when the text does not fit the chosen culture.
    ''' </summary>
    Public Function GetDateAndTimeFromString(ByVal DatumZeit As String) As Date
        Dim FileDateTime As DateTime
        ' check if date time format mm/dd/yyyy (IODD 1.1)
        If InStr(DatumZeit, "/") > 0 Then
            Dim EnglishCulture As CultureInfo = New CultureInfo("en-US")
            FileDateTime = Date.Parse(DatumZeit, EnglishCulture)
        Else
            ' Without a slash the German culture is used, which expects day, month and year
            ' separated by dots.
            Dim GermanCulture As CultureInfo = New CultureInfo("de-DE")
            FileDateTime = Date.Parse(DatumZeit, GermanCulture)
        End If
        Return FileDateTime
    End Function

End Module
