' Builds the IODD checker's command-line parameter table, checks the program arguments against it,
' and prints the help and error text. AddGlobalParameters fills a dictionary keyed by switch.
' CheckCommandLine then offers each argument to the entries' CheckSyntax until one accepts it,
' relaxes dependent mandatory entries, and reports any mandatory entry whose mEnabled flag is
' still False. WriteCommandLineHelp and WriteCommandLineError turn the same table and eCheck codes
' into console output. GetAllParser supplies the three checking stages as a list in a fixed order.
Imports System.Xml
Imports System.Reflection.Assembly
Imports System.IO

Module modParser
    Public Const Schemaname As String = "http://www.io-link.com/IODD/2010/10"

    'Commandline Parameters
    Public Const CMD_FILE = "-f"
    Public Const CMD_LOGFILE = "-l"
    Public Const CMD_HELP = "-?"
    Public Const CMD_WARNINGS_DISABLE = "-w"
    Public Const CMD_STAMP_ENABLE = "-s"
    Public Const CMD_CHECKDEFINITIONS = "-def"
    Public Const CMD_CHECKSTAMPONLY = "-crc"
    Public Const CMD_WAITONKEY = "-k"

    ''' <summary>
    ''' Each call creates new parser instances, so callers never share parser state between lists;
    ''' the order is XML reader, Xerces, then business rules.
    ''' </summary>
    Function GetAllParser() As List(Of clsParser)
        Dim AllParser As New List(Of clsParser)
        AllParser.Add(New clsXMLReader)
        AllParser.Add(New clsXerces)
        AllParser.Add(New clsBusinessRules)
        Return AllParser
    End Function

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key, so calling this twice on the same dictionary fails
    ''' at the first entry. The key always equals the switch passed to the constructor, so lookups
    ''' by mDepend use the same strings.
    ''' </summary>
    Sub AddGlobalParameters(ByRef Parameters As Dictionary(Of String, clsBaseParameter))
        Parameters.Add(CMD_FILE, New clsBaseParameter(CMD_FILE, clsBaseParameter.eFormat.F_FILE, "<Filename>", "defines the full pathname of the XML file which shall be checked", True, False, ""))
        Parameters.Add(CMD_HELP, New clsBaseParameter(CMD_HELP, clsBaseParameter.eFormat.F_NOTHING, CMD_HELP, "displays this help", False, False, ""))
        Parameters.Add(CMD_LOGFILE, New clsBaseParameter(CMD_LOGFILE, clsBaseParameter.eFormat.F_LOGFILE, "-l<Filename>", "defines the full pathname of the log file which will contain all messages of IODD-Checker. Default: no logfile", False, False, ""))
        Parameters.Add(CMD_WARNINGS_DISABLE, New clsBaseParameter(CMD_WARNINGS_DISABLE, clsBaseParameter.eFormat.F_NOTHING, CMD_WARNINGS_DISABLE, "disables warnings. Default: enable warnings", False, False, ""))
        Parameters.Add(CMD_STAMP_ENABLE, New clsBaseParameter(CMD_STAMP_ENABLE, clsBaseParameter.eFormat.F_NOTHING, CMD_STAMP_ENABLE, "enables to write stamp. Default: Stamp will not be written", False, False, ""))
        ' Registered with an empty help text, so WriteCommandLineHelp leaves -def out of the
        ' listing while the switch is still accepted.
        Parameters.Add(CMD_CHECKDEFINITIONS, New clsBaseParameter(CMD_CHECKDEFINITIONS, clsBaseParameter.eFormat.F_NOTHING, CMD_CHECKDEFINITIONS, "", False, False, ""))
        Parameters.Add(CMD_CHECKSTAMPONLY, New clsBaseParameter(CMD_CHECKSTAMPONLY, clsBaseParameter.eFormat.F_NOTHING, CMD_CHECKSTAMPONLY, "checks only stamp. Default: validation and check business rules", False, False, ""))
        Parameters.Add(CMD_WAITONKEY, New clsBaseParameter(CMD_WAITONKEY, clsBaseParameter.eFormat.F_NOTHING, CMD_WAITONKEY, "Checker waits on key after check. Default: no wait on key", False, False, ""))
    End Sub

    ''' <summary>
    ''' Returns the first failure found, with errPara naming the offending entry or errString
    ''' holding an unrecognised argument. If every check passes, the function result is never
    ''' assigned and the enum's default (zero) value is returned. Entries keep whatever state
    ''' CheckSyntax and the dependency pass leave on them, so the dictionary is consumed by this
    ''' call.
    ''' </summary>
    Function CheckCommandLine(ByRef cmdargs() As String, ByRef errPara As clsBaseParameter, ByRef errString As String, ByRef Parameters As Dictionary(Of String, clsBaseParameter)) As clsBaseParameter.eCheck
        Dim myPara As KeyValuePair(Of String, clsBaseParameter)
        Dim match As Boolean
        Dim listagain As Boolean

        errPara = Nothing
        errString = ""

        For Each commandArgs As String In cmdargs
            match = False

            If (Not IsNothing(errPara)) Then
                Exit For
            End If
            ' The first entry in dictionary order whose CheckSyntax answers C_OK claims the
            ' argument, and later entries are not asked. A syntax error, a repeated switch or
            ' denied access stops the whole check at once.
            For Each myPara In Parameters
                Dim cr = myPara.Value.CheckSyntax(commandArgs)
                Select Case cr
                    Case clsBaseParameter.eCheck.C_NOMATCH
                        'tryagain...
                    Case clsBaseParameter.eCheck.C_OK
                        match = True
                        Exit For
                    Case clsBaseParameter.eCheck.C_PARAERROR
                        errPara = myPara.Value
                        CheckCommandLine = clsBaseParameter.eCheck.C_PARAERROR
                        Exit Function
                    Case clsBaseParameter.eCheck.C_MULTIPLE
                        errPara = myPara.Value
                        CheckCommandLine = clsBaseParameter.eCheck.C_MULTIPLE
                        Exit Function
                    Case clsBaseParameter.eCheck.C_ACCESSDENIED
                        errPara = myPara.Value
                        CheckCommandLine = clsBaseParameter.eCheck.C_ACCESSDENIED
                        Exit Function
                End Select
            Next

            ' No entry accepted the argument, so the raw text is passed back in errString rather
            ' than through errPara.
            If (Not match) Then
                errString = commandArgs
                CheckCommandLine = clsBaseParameter.eCheck.C_NOMATCH
                Exit Function
            End If
        Next

        'now disable parameters where the mandatory parameter is not set || .Enabled = False)
        listagain = True
        ' Clears mMandatory on an entry whose mDepend names a switch that is either not registered
        ' or not enabled. A pass that clears anything sets listagain to False and forces another
        ' pass; the loop ends after a pass with no change. For example, a mandatory entry
        ' depending on "-f" stops being required when -f was not given.
        Do
            listagain = True

            For Each myPara In Parameters
                If ((myPara.Value.mDepend <> "") And (myPara.Value.mMandatory = True)) Then
                    If (Not Parameters.ContainsKey(myPara.Value.mDepend)) Then
                        myPara.Value.mMandatory = False
                        listagain = False
                    ElseIf (Parameters(myPara.Value.mDepend).mEnabled = False) Then
                        myPara.Value.mMandatory = False
                        listagain = False
                    End If
                End If
            Next
        Loop Until listagain

        ' Check is all mandatory parameters are set
        For Each myPara In Parameters
            ' Whatever is still mandatory after the dependency pass but was not enabled during
            ' parsing is reported as missing, first one in dictionary order.
            If (myPara.Value.mMandatory = True) Then
                If (myPara.Value.mEnabled = False) Then
                    errPara = myPara.Value
                    CheckCommandLine = clsBaseParameter.eCheck.C_PARAMISSING
                    Exit Function
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Parameters appear in dictionary order, and only those with help text are printed. The
    ''' return-value table is fixed text and does not come from the eCheck values.
    ''' </summary>
    Sub WriteCommandLineHelp(ByRef Parameters As Dictionary(Of String, clsBaseParameter))

        ConsoleWriteLine("")
        ConsoleWriteLine("IODD V1.1 Checker : checks an IODD for syntax and semantic errors")
        ConsoleWriteLine("")
        ConsoleWriteLine("Usage    : IODDChecker <parameter>")
        ConsoleWriteLine("")
        ConsoleWriteLine("Parameter:")
        ConsoleWriteLine("")

        For Each myPara As KeyValuePair(Of String, clsBaseParameter) In Parameters
            If (myPara.Value.theHelp <> "") Then WriteParameter(myPara.Value.theUsage, myPara.Value.theHelp)
        Next

        ConsoleWriteLine("")
        ConsoleWriteLine("Return values:")
        ConsoleWriteLine(" 0 = Ok")
        ConsoleWriteLine(" 1 = CheckingError        Validation ok. Errors with business rules")
        ConsoleWriteLine(" 2 = ValidationError      Validation error. No check of business rules")
        ConsoleWriteLine(" 3 = NotWellFormedError")
        ConsoleWriteLine(" 4 = Help                 No check, only help text showed")
        ConsoleWriteLine(" 5 = CommandlineError")
        ConsoleWriteLine(" 6 = AccessDeniedError")
        ConsoleWriteLine(" 7 = Stamp not valid      Only used with parameter -crc")

    End Sub

    ''' <summary>
    ''' Word-wraps one help entry. The first line is three spaces plus the usage, padded to column
    ''' 20; if the usage is longer, nMaxStart grows so continuation lines indent to the same width.
    ''' Words are taken up to and including their trailing space while they fit within 79
    ''' characters.
    ''' </summary>
    Private Sub WriteParameter(ByVal sName As String, ByVal sHelp As String)
        Dim sTemp As String
        Dim bAgain As Boolean
        Dim nLine As Integer = 1
        Dim nMaxStart As Integer = 20
        Dim nMaxTec As Integer = 79

        Do While sHelp <> ""
            sTemp = "   "
            If nLine = 1 Then
                sTemp = sTemp & sName
                If sTemp.Length < nMaxStart Then
                    sTemp = sTemp & Space(nMaxStart - Len(sTemp))
                Else
                    nMaxStart = sTemp.Length
                End If
            Else
                sTemp = Space(nMaxStart)
            End If

            bAgain = False
            ' Trace for "-?": the prefix is 20 characters. "displays " ends at 29 and "this " ends
            ' at 34, leaving "help" with no space (case 0). Since 4 + 34 <= 79 it is appended, the
            ' line is printed and sHelp becomes empty, which ends both loops.
            Do While (sTemp.Length) <= nMaxTec And sHelp <> "" And bAgain = False
                Select Case Microsoft.VisualBasic.InStr(sHelp, " ")
                    Case 0
                        If (sHelp.Length + sTemp.Length) <= nMaxTec Then
                            sTemp = sTemp & sHelp
                            sHelp = ""
                            ConsoleWriteLine(sTemp)
                            bAgain = True
                        Else
                            ConsoleWriteLine(sTemp)
                            bAgain = True
                        End If
                    Case Else
                        ' InStr returns the 1-based position of the space, which is also the
                        ' length of the word including that space. This lets the width test and
                        ' the Left call use the same number.
                        If (Microsoft.VisualBasic.InStr(sHelp, " ") + sTemp.Length) <= nMaxTec Then
                            sTemp = sTemp & Microsoft.VisualBasic.Left(sHelp, Microsoft.VisualBasic.InStr(sHelp, " "))
                            sHelp = Microsoft.VisualBasic.Mid(sHelp, Microsoft.VisualBasic.InStr(sHelp, " ") + 1)
                        Else
                            ConsoleWriteLine(sTemp)
                            bAgain = True
                        End If
                End Select
            Loop
            nLine = nLine + 1
        Loop
    End Sub

    ''' <summary>
    ''' -f is shown as "&lt;Filename&gt;" to match its usage text. Codes not listed here, such as
    ''' C_OK, print nothing.
    ''' </summary>
    Sub WriteCommandLineError(ByVal errPara As String, ByVal errorcode As clsBaseParameter.eCheck)
        If (errPara = CMD_FILE) Then
            errPara = "<Filename>"
        End If

        Select Case errorcode
            Case clsBaseParameter.eCheck.C_NOMATCH
                ConsoleWriteLine("Parameter " & errPara & " not existing")
            Case clsBaseParameter.eCheck.C_PARAERROR
                ConsoleWriteLine("Error in Parameter: " & errPara)
            Case clsBaseParameter.eCheck.C_PARAMISSING
                ConsoleWriteLine("Parameter " & errPara & " missing")
            Case clsBaseParameter.eCheck.C_MULTIPLE
                ConsoleWriteLine("Parameter " & errPara & " has been entered multiple times")
            Case clsBaseParameter.eCheck.C_ACCESSDENIED
                ConsoleWriteLine("Parameter " & errPara & " access denied")
        End Select

    End Sub
End Module
