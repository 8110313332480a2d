''' <summary>
''' Base of the checks that Main_Check runs in turn (modParser.GetAllParser).
''' </summary>
Public MustInherit Class clsParser
    ''' <summary>
    ''' Warnings of the last Check; each parser sets it.
    ''' </summary>
    Public Shared myWarnings As Integer
    Public Parameters As Dictionary(Of String, clsBaseParameter)

    Public Overridable Sub AddParserSpecificParameters(ByRef Parameters As Dictionary(Of String, clsBaseParameter))
    End Sub

    ''' <summary>
    ''' Checks the file of "-f" and returns its own number of errors.
    ''' </summary>
    Public MustOverride Function Check(ByVal Parameters As Dictionary(Of String, clsBaseParameter), ByVal ErrorsSoFar As Integer) As Integer

    Protected Function FileName() As String
        Return Parameters(CMD_FILE).theValue(1)
    End Function

    Protected Function WarningsEnabled() As Boolean
        Return Not (Parameters.ContainsKey(CMD_WARNINGS_DISABLE) AndAlso Parameters(CMD_WARNINGS_DISABLE).mEnabled)
    End Function
End Class

''' <summary>
''' Well-formedness of the XML file.
''' </summary>
Public Class clsXMLReader
    Inherits clsParser

    Public Overrides Function Check(ByVal Parameters As Dictionary(Of String, clsBaseParameter), ByVal ErrorsSoFar As Integer) As Integer
        Me.Parameters = Parameters
        myWarnings = 0
        Dim Reader As Xml.XmlReader = Xml.XmlReader.Create(New IO.StringReader(My.Computer.FileSystem.ReadAllText(FileName)))
        Try
            Do While Reader.Read()
            Loop
        Catch ex As Xml.XmlException
            ConsoleWriteLine("check of well-formedness : errors occured")
            ConsoleWriteLine("  line " & ex.LineNumber & " column " & ex.LinePosition & " : error : " & ex.Message)
            Return 1
        Finally
            Reader.Close()
        End Try
        ConsoleWriteLine("check of well-formedness : ok")
        Return 0
    End Function
End Class

''' <summary>
''' Validation against the IODD V1.1 schema set written into TempPath by clsTempFolder. Sets
''' XMLValidationOK.
''' </summary>
Public Class clsXerces
    Inherits clsParser

    Public Overrides Function Check(ByVal Parameters As Dictionary(Of String, clsBaseParameter), ByVal ErrorsSoFar As Integer) As Integer
        Me.Parameters = Parameters
        myWarnings = 0
        Dim Msg As String = ""
        Dim Errors As Integer = 0
        Dim Settings As New Xml.XmlReaderSettings
        Settings.ValidationType = Xml.ValidationType.Schema
        Settings.Schemas.Add(Schemaname, IO.Path.Combine(TempPath, "IODD1.1.xsd"))
        AddHandler Settings.ValidationEventHandler,
            Sub(sender As Object, e As Xml.Schema.ValidationEventArgs)
                If e.Severity = Xml.Schema.XmlSeverityType.Error Then
                    Errors += 1
                    Msg &= vbCrLf & "  line " & e.Exception.LineNumber & " column " & e.Exception.LinePosition & " : error : " & e.Message
                End If
            End Sub
        Dim Reader As Xml.XmlReader = Xml.XmlReader.Create(New IO.StringReader(My.Computer.FileSystem.ReadAllText(FileName)), Settings)
        Try
            Do While Reader.Read()
            Loop
        Catch ex As Xml.XmlException
            Errors += 1
            Msg &= vbCrLf & "  line " & ex.LineNumber & " column " & ex.LinePosition & " : error : " & ex.Message
        Finally
            Reader.Close()
        End Try
        XMLValidationOK = (Errors = 0)
        ConsoleWriteLine("validation against schema IODD1.1.xsd : " & If(Errors = 0, "ok", "errors occured" & Msg))
        Return Errors
    End Function
End Class

''' <summary>
''' The business rules: every test case clsTestCases lists for the file's IODD type.
''' </summary>
Public Class clsBusinessRules
    Inherits clsParser

    Public Overrides Function Check(ByVal Parameters As Dictionary(Of String, clsBaseParameter), ByVal ErrorsSoFar As Integer) As Integer
        Me.Parameters = Parameters
        myWarnings = 0
        If ErrorsSoFar > 0 Then
            ConsoleWriteLine("Validation error. No check of business rules")
            Return 0
        End If
        Dim Errors As Integer = 0
        Dim TC As New clsTestCases(FileName, New clsIODD().GetIODDType(FileName).IODDType)
        For Each Key As String In TC.TCases
            Dim R As clsTestCases.sResult
            ' A case that fails on a structure it does not find is reported as its error.
            Try
                R = TC.TestCase(Key, True)
            Catch ex As Exception
                R = New clsTestCases.sResult
                R.myErrors = 1
                R.myErrorsMsg = "test case : """ & Key & """ : errors occured" & vbCrLf & "  error : " & ex.Message
            End Try
            Errors += R.myErrors
            If R.myErrorsMsg <> "" Then ConsoleWriteLine(R.myErrorsMsg)
            If WarningsEnabled() Then
                myWarnings += R.myWarnings
                If R.myWarningsMsg <> "" Then ConsoleWriteLine(R.myWarningsMsg)
            End If
            If R.noContinue Then Exit For
        Next
        Return Errors
    End Function
End Class
