' Reads a PROFIBUS device description text file line by line and fills a clsGSDdata with its name
' = value attributes, its Module blocks and its slot definitions. Import cleans each line and
' recognizes block keywords by the start of the line, case-insensitively. GetSubLines collects a
' block up to its end keyword and moves the shared line index past it. Import then hands Module
' and SlotDefinition blocks to their parsers and drops the other blocks; every remaining line must
' be an attribute. The first failure stops the import with its code and keeps everything already
' appended to GSDdata.
Imports Microsoft.VisualBasic

Public Class clsGSDDP

    Public Function Import(ByVal GSD As String, ByRef GSDdata As clsGSDdata) As Integer
        ' 0 = OK, 1 = Datei nicht vorhanden, 2 = Keine Lesekompatibilität,
        ' 3 = Fehler in Modul-Parameter 4 = Fehler in SlotDefinition
        Dim Lines(), Line, Line1() As String
        Dim i As Integer

        If IsNothing(GSD) Then Return 1
        If Dir(GSD) = "" Or GSD = "" Then Return 1

        Line1 = My.Computer.FileSystem.ReadAllText(GSD).Split(ControlChars.CrLf)
        If Not IsNothing(Line1) Then

            ' GetSubLines advances i to a block's end line, so the next pass continues after the
            ' block instead of reading its lines as attributes.
            For i = 0 To Line1.Length - 1

                ' Kommentarzeilen entfernen und am Anfang / Ende Spaces entfernen
                Line1(i) = CleanLine(Line1(i))

                If Left(Line1(i), 1) = ";" Then Continue For
                If UCase(Left(Line1(i), 12)) = UCase("#Profibus_DP") Then Continue For

                If UCase(Left(Line1(i), 7)) = UCase("PrmText") Then
                    ' Text, extended parameter and diagnosis blocks are only collected and
                    ' discarded; the only check is that their end keyword exists.
                    Lines = GetSubLines(Line1, i, "EndPrmText")
                    If IsNothing(Lines) Then Return 2
                ElseIf UCase(Left(Line1(i), 14)) = UCase("ExtUserPrmData") Then
                    Lines = GetSubLines(Line1, i, "EndExtUserPrmData")
                    If IsNothing(Lines) Then Return 2

                ElseIf UCase(Left(Line1(i), 6)) = UCase("Module") Then
                    ' Module
                    Lines = GetSubLines(Line1, i, "EndModule")

                    If IsNothing(Lines) OrElse Not GetModulDefinition(Lines, GSDdata) Then
                        Return 3
                    End If

                ElseIf UCase(Left(Line1(i), 14)) = UCase("SlotDefinition") Then
                    ' SlotDefinition
                    Lines = GetSubLines(Line1, i, "EndSlotDefinition")

                    If IsNothing(Lines) OrElse Not GetSlotDefinition(Lines, GSDdata) Then
                        Return 4
                    End If

                ElseIf UCase(Left(Line1(i), 16)) = UCase("X_Unit_Diag_Area") Then
                    Lines = GetSubLines(Line1, i, "X_Unit_Diag_Area_End")
                    If IsNothing(Lines) Then Return 2
                ElseIf UCase(Left(Line1(i), 12)) = UCase("UnitDiagType") Then
                    Lines = GetSubLines(Line1, i, "EndUnitDiagType")
                    If IsNothing(Lines) Then Return 2

                Else

                    ' Any other line is treated as name = value; an empty line passes, and a
                    ' non-empty line without = aborts with 2.
                    If Not GetAttribute(Line1(i), GSDdata) Then
                        Return 2
                    End If

                End If

            Next i

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Line feeds and then spaces are trimmed from both ends before the cut, so text left before a
    ''' comment keeps its trailing space. Example: Vendor_Name = "A;B" ; note becomes Vendor_Name =
    ''' "A;B" followed by a space, because each double quote toggles s. Tabs are not trimmed.
    ''' </summary>
    Private Function CleanLine(ByVal line As String) As String
        Dim i As Integer
        Dim s As Boolean

        ' Kommentare entfernen und am Anfang / Ende Spaces entfernen
        line = line.Trim(ControlChars.Lf)
        line = line.Trim(" ")

        ' ";" Kommentare entfernen
        s = False
        For i = 1 To line.Length
            If Mid(line, i, 1) = Chr(34) Then s = Not s
            If Mid(line, i, 1) = ";" And Not s Then
                line = Left(line, i - 1)
                Exit For
            End If
        Next

        Return line

    End Function

    ''' <summary>
    ''' The result holds the start line, every line in between and the end line, each cleaned. i is
    ''' passed ByRef and left on the end line. Nothing when the file ends before the end line.
    ''' </summary>
    Private Function GetSubLines(ByRef lines() As String, ByRef i As Integer, ByVal EndDef As String) As String()
        Dim ll() As String

        ReDim ll(0)
        ll(0) = lines(i)

        Do

            ' The check comes before i is advanced, so a missing end keyword returns Nothing
            ' without indexing past the array.
            If i + 1 >= lines.Length Then Return Nothing
            i = i + 1
            ReDim Preserve ll(ll.Length)

            ' Kommentarzeilen entfernen und am Anfang / Ende Spaces entfernen
            lines(i) = CleanLine(lines(i))

            ' The end test compares only the first EndDef.Length characters and never looks at the
            ' start line itself.
            ll(ll.Length - 1) = lines(i)

        Loop Until UCase(Left(lines(i), EndDef.Length)) = UCase(EndDef)

        Return ll

    End Function

    ''' <summary>
    ''' The line is split at the first =, so a value may itself contain =. Each call appends a new
    ''' entry, so a repeated name is stored twice. A line with no = or with an empty name is
    ''' rejected, which Import reports as 2.
    ''' </summary>
    Private Function GetAttribute(ByVal line As String, ByRef GSDdata As clsGSDdata) As Boolean
        Dim Wert, Name As String

        If line = "" Then Return True

        If InStr(line, "=") = 0 Then Return False

        Name = Left(line, InStr(line, "=") - 1).Trim(" ")
        Wert = Mid(line, InStr(line, "=") + 1, line.Length).Trim(" ")
        If Name = "" Then Return False

        If IsNothing(GSDdata.GSDdata.Attributes) Then
            ReDim GSDdata.GSDdata.Attributes(0)
        Else
            ReDim Preserve GSDdata.GSDdata.Attributes(GSDdata.GSDdata.Attributes.Length)
        End If
        GSDdata.GSDdata.Attributes(GSDdata.GSDdata.Attributes.Length - 1).Name = Name
        GSDdata.GSDdata.Attributes(GSDdata.GSDdata.Attributes.Length - 1).Wert = AZTrim(Wert)

        Return True

    End Function

    ''' <summary>
    ''' Only the leading character is tested; the last character is dropped without being checked.
    ''' Example: "ABC" becomes ABC, while 123 is returned unchanged.
    ''' </summary>
    Private Function AZTrim(ByVal Wert As String) As String
        Dim i As Integer

        If Mid(Wert, 1, 1) = Chr(34) Then
            ' "" am Anfang und Ende entfernen
            Wert = Mid(Wert, 2, Wert.Length - 2)
        End If

        Return Wert

    End Function

    ''' <summary>
    ''' Appends a module to GSDdata, then derives its input and output byte counts from the first
    ''' config values. It returns False when the Module line has no =, the value does not begin with
    ''' a double quote, or no config value follows the quoted name.
    ''' </summary>
    Private Function GetModulDefinition(ByVal lines() As String, ByRef GSDdata As clsGSDdata) As Boolean
        Dim Name, Wert As String
        Dim Config() As Integer
        Dim i, h As Integer
        Dim dt As clsDataTypes

        dt = New clsDataTypes

        ' Definitionszeile
        If InStr(lines(0), "=") = 0 Then Return False
        Wert = Mid(lines(0), InStr(lines(0), "=") + 1, lines(0).Length).Trim(" ")
        If Mid(Wert, 1, 1) <> Chr(34) Then Return False
        ' " entfernen
        Wert = Mid(Wert, 2, Wert.Length)
        Name = Left(Wert, InStr(Wert, Chr(34)) - 1)
        Wert = Mid(Wert, InStr(Wert, Chr(34)) + 1, Wert.Length).Trim(" ")

        ' Config
        Config = Nothing
        ' Each pass cuts the first comma-separated item and passes it through dt.GetVal and then
        ' Val. For example, "a, b" yields a and then b.
        Do Until Wert = ""
            If IsNothing(Config) Then
                ReDim Config(0)
            Else
                ReDim Preserve Config(Config.Length)
            End If

            If InStr(Wert, ",") > 0 Then
                Config(Config.Length - 1) = Val(dt.GetVal(Left(Wert, InStr(Wert, ",") - 1)))
            Else
                Config(Config.Length - 1) = Val(dt.GetVal(Wert))
            End If

            If InStr(Wert, ",") > 0 Then
                Wert = Mid(Wert, InStr(Wert, ",") + 1, Wert.Length).Trim(" ")
            Else
                Wert = ""
            End If
        Loop

        If IsNothing(Config) Then Return False

        ' Reference
        Wert = lines(1)

        ' The line right after the Module line is the reference and is stored in the ULong
        ' Reference field. The module is appended before its counts are set.
        If IsNothing(GSDdata.GSDdata.Modules) Then
            ReDim GSDdata.GSDdata.Modules(0)
        Else
            ReDim Preserve GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length)
        End If
        GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).Name = Name
        GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).Config = Config
        GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).Reference = Wert

        ' Kompaktes Format: Bit 4 = Input, Bit 5 = Output, Bits 0-3 = Länge - 1, Bit 6 = Wortformat
        If (Config(0) And &H30) <> 0 Then
            ' Examples: &H13 has bit 4 and length bits 3, which gives 4 input bytes. &H61 has bit
            ' 5, word bit 6 and length 1, which gives 2 words, that is 4 output bytes. With bits 4
            ' and 5 both set, both counts get the same value.
            h = (Config(0) And &HF) + 1
            If (Config(0) And &H40) <> 0 Then h = h * 2
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfInputData = 0
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfOutputData = 0
            If (Config(0) And &H10) <> 0 Then GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfInputData = h
            If (Config(0) And &H20) <> 0 Then GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfOutputData = h
            Return True
        End If

        ' Neither bit 4 nor bit 5 is set, so only bits 6 and 7 decide which following config
        ' values hold lengths, each as its low seven bits plus one. Example: &HC0, &H03, &H07
        ' gives 4 output bytes from the second value and 8 input bytes from the third.
        h = Config(0) And &HC0
        If h = &H0 Then
            ' Kein Input oder Output Data
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfInputData = 0
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfOutputData = 0
        ElseIf h = &H40 Then
            ' Input Data
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfInputData = (Config(1) And &H7F) + 1
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfOutputData = 0
        ElseIf h = &H80 Then
            ' Output Data
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfInputData = 0
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfOutputData = (Config(1) And &H7F) + 1
        ElseIf h = &HC0 Then
            ' Input & Output Data
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfInputData = (Config(2) And &H7F) + 1
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfOutputData = (Config(1) And &H7F) + 1
        End If

        Return True

    End Function

    ''' <summary>
    ''' Only lines that start with Slot( are read, case-insensitively, and all other lines are
    ''' ignored. The result is False only when a slot's value does not begin with a double quote,
    ''' and True otherwise, even for a block with no slots.
    ''' </summary>
    Private Function GetSlotDefinition(ByVal lines() As String, ByRef GSDdata As clsGSDdata) As Boolean
        Dim Module_Reference, Wert, DefaultModule As String
        Dim ModuleReference() As ULong
        Dim Slot, i As Integer

        For i = 0 To lines.Length - 1
            If UCase(Left(lines(i), 5)) = UCase("Slot(") Then

                ' Val skips spaces and stops at the closing parenthesis, so Slot(2) and
                ' Slot(  2) give 2.
                Slot = Val(Mid(lines(i), 6))

                Wert = Mid(lines(i), InStr(lines(i), "=") + 1, lines(i).Length).Trim(" ")
                If Mid(Wert, 1, 1) <> Chr(34) Then Return False
                Wert = Mid(Wert, 2, Wert.Length)
                Module_Reference = Left(Wert, InStr(Wert, """") - 1)
                Wert = Mid(Wert, InStr(Wert, """") + 1, Wert.Length).Trim(" ")

                ' The first space-separated token is the default, with commas trimmed from its
                ' ends; appending a space lets a lone default work. Example: "Name" 1 1,2,3 gives
                ' default 1 and modules 1, 2 and 3, while "Name" 1 gives default 1 and leaves
                ' Modules as Nothing.
                If InStr(Wert, " ") = 0 Then Wert = Wert & " "
                DefaultModule = Left(Wert, InStr(Wert, " ") - 1).Trim(",")
                Wert = Mid(Wert, InStr(Wert, " ") + 1, Wert.Length).Trim(" ")

                ModuleReference = Nothing
                Do Until Wert = ""
                    If IsNothing(ModuleReference) Then
                        ReDim ModuleReference(0)
                    Else
                        ReDim Preserve ModuleReference(ModuleReference.Length)
                    End If

                    If InStr(Wert, ",") > 0 Then
                        ModuleReference(ModuleReference.Length - 1) = Val(Left(Wert, InStr(Wert, ",") - 1))
                    Else
                        ModuleReference(ModuleReference.Length - 1) = Val(Wert)
                    End If

                    If InStr(Wert, ",") > 0 Then
                        Wert = Mid(Wert, InStr(Wert, ",") + 1, Wert.Length).Trim(" ")
                    Else
                        Wert = ""
                    End If
                Loop

                If IsNothing(GSDdata.GSDdata.SlotDefinitions) Then
                    ReDim GSDdata.GSDdata.SlotDefinitions(0)
                Else
                    ReDim Preserve GSDdata.GSDdata.SlotDefinitions(GSDdata.GSDdata.SlotDefinitions.Length)
                End If
                GSDdata.GSDdata.SlotDefinitions(GSDdata.GSDdata.SlotDefinitions.Length - 1).Slot = Slot
                GSDdata.GSDdata.SlotDefinitions(GSDdata.GSDdata.SlotDefinitions.Length - 1).Name = Module_Reference
                GSDdata.GSDdata.SlotDefinitions(GSDdata.GSDdata.SlotDefinitions.Length - 1).Default_Module = Val(DefaultModule)
                GSDdata.GSDdata.SlotDefinitions(GSDdata.GSDdata.SlotDefinitions.Length - 1).Modules = ModuleReference

            End If
        Next i

        Return True

    End Function

End Class
