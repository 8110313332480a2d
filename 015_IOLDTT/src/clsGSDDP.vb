Public Class clsGSDDP
	Inherits clsBaseGSD

#Region "Functions"

	''' <summary>
	''' Returns False for a null, empty or missing path, on the first malformed Module section, or
	''' on a section without its end line.
	''' Modules added before that failure stay in Modules.
	''' </summary>
	Public Overrides Function Import(ByVal GSD As String, ByVal ModulID As String, ByVal IsSTEP7 As Boolean) As Boolean

		If IsNothing(GSD) Then Return False
		If Dir(GSD) = "" Or GSD = "" Then Return False

		' Datei in String laden, an Zeilenende auftrennen und jede Zeile trimmen
		Dim FString As String = My.Computer.FileSystem.ReadAllText(GSD)
		' Splits on CR and LF separately, so every CRLF leaves an empty entry; the cleaning loop
		' below drops those.
		Dim FLines() As String = FString.Split(vbCrLf.ToCharArray)
		Dim CleanPDLines() As String = {}

		' Das GSD wird als Typ #Profibus_DP erkannt, Zeilen vorher komplett bereinigen
		Dim ii As Integer
		Dim LL As String

		If IsNothing(FLines) = False Then
			For ii = 0 To FLines.Count - 1

				LL = CleanLine(FLines(ii))

				'Füllzeilen oder bereinigte Zeilen weglassen
				If Left(LL, 1) = ";" Or LL = "" Then
				Else
					ReDim Preserve CleanPDLines(CleanPDLines.Length)
					CleanPDLines(CleanPDLines.Length - 1) = LL
				End If

			Next ii
		End If

		'Hauptschleife
		Dim SubDefLines() As String
		Dim i As Integer

		' GetSubLines moves i onto the section's end line, so the loop resumes after it. Lines
		' inside a section are never tested as section headers.
		For i = 0 To CleanPDLines.Length - 1

			If UCase(Left(CleanPDLines(i), 12)) = UCase("#Profibus_DP") Then 'Falls die Profibus_DP-Zeile übergeben wurde
			ElseIf UCase(Left(CleanPDLines(i), 7)) = UCase("PrmText") Then  'falls PrmText-Sektion erreicht
				SubDefLines = GetSubLines(CleanPDLines, i, "EndPrmText")
				If IsNothing(SubDefLines) Then Return False

			ElseIf UCase(Left(CleanPDLines(i), 14)) = UCase("ExtUserPrmData") Then 'falls ExtUserPrmData-Sektion erreicht
				SubDefLines = GetSubLines(CleanPDLines, i, "EndExtUserPrmData")
				If IsNothing(SubDefLines) Then Return False

			ElseIf UCase(Left(CleanPDLines(i), 6)) = UCase("Module") Then  'falls Module-Sektion erreicht
				' Die Modul-Sektion muß umgehend ausgewertet werden, da sie direkt in die Modules-Variable eingearbeitet wird
				SubDefLines = GetSubLines(CleanPDLines, i, "EndModule")
				' Modules must be parsed here, as each section is read, because GetModulDefinition
				' appends straight into Modules.
				If IsNothing(SubDefLines) OrElse Me.GetModulDefinition(SubDefLines) = False Then Return False 'Fehler auswerten und aussteigen

			ElseIf UCase(Left(CleanPDLines(i), 14)) = UCase("SlotDefinition") Then 'falls SlotDefinition-Sektion erreicht
				SubDefLines = GetSubLines(CleanPDLines, i, "EndSlotDefinition")
				If IsNothing(SubDefLines) Then Return False
				Me.GetSlotDefinition(SubDefLines)
			ElseIf UCase(Left(CleanPDLines(i), 16)) = UCase("X_Unit_Diag_Area") Then 'falls X_Unit_Diag_Area-Sektion erreicht
				SubDefLines = GetSubLines(CleanPDLines, i, "X_Unit_Diag_Area_End")
				If IsNothing(SubDefLines) Then Return False
			ElseIf UCase(Left(CleanPDLines(i), 12)) = UCase("UnitDiagType") Then 'falls UnitDiagType-Sektion erreicht
				SubDefLines = GetSubLines(CleanPDLines, i, "EndUnitDiagType")
				If IsNothing(SubDefLines) Then Return False
			Else
			End If

		Next i

		Return True

	End Function

#End Region

#Region "Private Functions"

	''' <summary>
	''' Trims LF and spaces first, then cuts at the first ";" outside double quotes. Text before the
	''' ";" keeps its trailing spaces, and tabs are not trimmed.
	''' </summary>
	Private Function CleanLine(ByVal line As String) As String
		line = line.Trim(vbLf.ToCharArray)
		line = line.Trim(" ".ToCharArray)

		Dim InString As Boolean = False
		For i As Integer = 1 To line.Length
			If Mid(line, i, 1) = """" Then InString = Not InString
			If Mid(line, i, 1) = ";" And Not InString Then
				line = Left(line, i - 1)
				Exit For
			End If
		Next i

		Return line
	End Function
	''' <summary>
	''' Returns the header through the end line (a line starting with EndDef, case-insensitive) and
	''' leaves i on the end line. Nothing when the lines end before the end line.
	''' </summary>
	Private Function GetSubLines(ByRef lines As String(), ByRef i As Integer, ByVal EndDef As String) As String()
		Dim ListLines() As String = New String() {lines(i)}
		Do
			If i + 1 >= lines.Length Then Return Nothing
			i += 1
			ReDim Preserve ListLines(ListLines.Length)
			' Writes the cleaned text back into the caller's array as well as into the result.
			lines(i) = CleanLine(lines(i))
			ListLines(ListLines.Length - 1) = lines(i)
		Loop Until UCase(Left(lines(i), EndDef.Length)) = UCase(EndDef)
		Return ListLines
	End Function
	''' <summary>
	''' When the first character is a quote, drops the first and last characters. This assumes the
	''' closing quote is last, e.g. "abc" gives abc.
	''' </summary>
	Private Function AZTrim(ByVal Wert As String) As String
		If Mid(Wert, 1, 1) = """" Then Wert = Mid(Wert, 2, Wert.Length - 2)
		Return Wert
	End Function
	Private Function GetModulDefinition(ByVal lines As String()) As Boolean

		'Zeilen sind:
		'  Module = "DP V0 2WORD out, 2WORD in" 0x80,0x23,0x23
		'  48
		'  Ext_Module_Prm_Data_Len = 2
		'  EndModule
		Dim i As Integer
		Dim Config() As Byte
		Dim Bytes As Integer
		Dim sVal As String
		Dim ModName As String
		Dim Ref As String
		Dim DataLen As Integer

		'Falls die Definitionszeile der Zeilenreferenz-Definition fehlt
		If InStr(lines(0), "=") = 0 Then Return False
		'Inhalt nach der Definition ausschneiden
		sVal = Mid(lines(0), InStr(lines(0), "=") + 1, lines(0).Length).Trim(" ".ToCharArray)
		'Auf Kommata und Leerzeichen testen
		If Mid(sVal, 1, 1) <> """" Then Return False
		sVal = Mid(sVal, 2, sVal.Length)
		ModName = Left(sVal, InStr(sVal, """") - 1)
		sVal = Mid(sVal, InStr(sVal, """") + 1, sVal.Length).Trim(" ".ToCharArray)

		'Parameter einlesen
		Bytes = (sVal.Length + 1) \ 5
		ReDim Config(0 To Bytes - 1)
		For i = 0 To Bytes - 1
			' The digits of entry i start at 5*i+3, after "0x". Val("&H23") = 35.
			Config(i) = Val("&H" & Mid(sVal, 5 * i + 3, 2))
		Next i

		'Anzahl der Nutzsignale ist über das Flags-Byte zu bestimmen

		'Zweite Zeile hat die Nummer
		Ref = lines(1)

		' Stays 0 when the third line is not Ext_Module_Prm_Data_Len.
		DataLen = 0
		If InStr(lines(2), "Ext_Module_Prm_Data_Len") > 0 Then
			'Länge der Device-spezifischen Parameter
			DataLen = Val(Mid(lines(2), InStr(lines(2), "=") + 1))
		End If

		'Return Module
		ReDim Preserve Modules(Modules.Length)
		Modules(Modules.Length - 1).Name = ModName
		Modules(Modules.Length - 1).Config = Config
		' A non-numeric reference line gives 0.
		Modules(Modules.Length - 1).Reference = Val(Ref)
		Modules(Modules.Length - 1).ExtParDataLen = DataLen

		' Kompaktes Format: Bit 4 = Input, Bit 5 = Output, Bits 0-3 = Länge - 1, Bit 6 = Wortformat
		If Config.Length > 0 AndAlso (Config(0) And &H30) <> 0 Then
			Dim cLen As Integer = (Config(0) And &HF) + 1
			If (Config(0) And &H40) > 0 Then cLen = cLen * 2
			If (Config(0) And &H10) > 0 Then Modules(Modules.Length - 1).NbOfInputData = cLen
			If (Config(0) And &H20) > 0 Then Modules(Modules.Length - 1).NbOfOutputData = cLen
		' A special-format identifier with a single config byte leaves both data sizes at 0.
		ElseIf Config.Length > 1 Then
			Dim wCount As Integer

			' The top two bits choose the direction: 00 none, 40 input, 80 output, C0 both. Bit 40
			' of a length byte doubles the count. Example: 0x80,0x23 gives outputs (0x23 And
			' 0x3F)+1 = 36.
			Select Case Config(0) And &HC0
				Case Is = 0
					Modules(Modules.Length - 1).NbOfInputData = 0
					Modules(Modules.Length - 1).NbOfOutputData = 0
				Case Is = &H40
					If (Config(1) And &H40) > 0 Then wCount = 2 Else wCount = 1
					Modules(Modules.Length - 1).NbOfInputData = ((Config(1) And &H3F) + 1) * wCount
					Modules(Modules.Length - 1).NbOfOutputData = 0
				Case Is = &H80
					If (Config(1) And &H40) > 0 Then wCount = 2 Else wCount = 1
					Modules(Modules.Length - 1).NbOfInputData = 0
					Modules(Modules.Length - 1).NbOfOutputData = ((Config(1) And &H3F) + 1) * wCount
				' For C0, byte 1 holds the output length and byte 2 the input length, so this case
				' reads three config bytes.
				Case Is = &HC0
					If (Config(1) And &H40) > 0 Then wCount = 2 Else wCount = 1
					Modules(Modules.Length - 1).NbOfOutputData = ((Config(1) And &H3F) + 1) * wCount
					If (Config(2) And &H40) > 0 Then wCount = 2 Else wCount = 1
					Modules(Modules.Length - 1).NbOfInputData = ((Config(2) And &H3F) + 1) * wCount
			End Select
		End If

		Return True
	End Function
	Private Function GetSlotDefinition(ByVal lines As String()) As Boolean

		'Zeilen sind:
		'  Slot(        3) = "KF-comF    ",110, ,141, ,142, ,143, ,144, ,172, ,173, ,174
		'Wir interessieren lediglich Slot, Default Modul-ID und eventuell alternative Modul-IDs
		Dim i As Integer
		Dim Default_Module As String
		Dim sVal As String
		Dim Name As String
		' This local array shadows the inherited Modules field, so filling it leaves the module
		' definitions untouched.
		Dim Modules() As UInt64
		Dim SlotNr As Integer

		For i = 0 To lines.Length - 1
			If UCase(Left(lines(i), 5)) = UCase("Slot(") Then

				'Slot
				SlotNr = Val(Mid(lines(i), 6))

				'Slotname
				sVal = Mid(lines(i), InStr(lines(i), "=") + 1, lines(i).Length).Trim(" ".ToCharArray)
				If Mid(sVal, 1, 1) <> """" Then Return False
				sVal = Mid(sVal, 2, sVal.Length)
				Name = Left(sVal, InStr(sVal, """") - 1)
				sVal = Mid(sVal, InStr(sVal, """") + 1, sVal.Length).Trim(" ".ToCharArray)

				'Default Modul-Referenz aus Slot
				If InStr(sVal, " ") = 0 Then sVal = sVal & " "
				Default_Module = Left(sVal, InStr(sVal, " ") - 1).Trim(",".ToCharArray)
				sVal = Mid(sVal, InStr(sVal, " ") + 1, sVal.Length).Trim(" ".ToCharArray)

				'Alternative Module ermitteln
				Modules = Nothing
				While sVal <> ""
					If IsNothing(Modules) = True Then
						ReDim Modules(0)
					Else
						ReDim Preserve Modules(Modules.Length)
					End If
					'Trimmen auf den nächsten Modulnr.-Eintrag falls vorhanden
					'oder auslesen falls letzter Eintrag
					If InStr(sVal, ",") > 0 Then
						Modules(Modules.Length - 1) = Val(Left(sVal, InStr(sVal, ",") - 1))
					Else
						Modules(Modules.Length - 1) = Val(sVal)
					End If

					'Aufräumen
					If InStr(sVal, ",") > 0 Then
						sVal = Mid(sVal, InStr(sVal, ",") + 1, sVal.Length).Trim(" ".ToCharArray)
					Else
						sVal = ""
					End If

				End While

				'Array erweitern
				If IsNothing(SlotDefinitions) = True Then
					ReDim SlotDefinitions(0)
				Else
					' Appends, so repeated calls add to SlotDefinitions rather than replacing it.
					ReDim Preserve SlotDefinitions(SlotDefinitions.Length)
				End If

				SlotDefinitions(SlotDefinitions.Length - 1).Slot = SlotNr
				SlotDefinitions(SlotDefinitions.Length - 1).Name = Name
				SlotDefinitions(SlotDefinitions.Length - 1).Default_Module = Val(Default_Module)
				SlotDefinitions(SlotDefinitions.Length - 1).Modules = Modules

			End If
		Next i

		Return True
	End Function

#End Region

End Class
