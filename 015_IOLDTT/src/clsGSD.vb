''' <summary>
''' Base for device description readers. Import fills Modules and, in subclasses, may append to
''' SlotDefinitions; the lookups below only read them.
''' </summary>
Public MustInherit Class clsBaseGSD

#Region "Structures"

' Benötigt werden die Moduldefinitionen, die Attribute (brauchen wir derzeit nicht, aber ich habs mal gleich mit implementiert) sowie die Slot-Definitionen.
' Von jedem Modul wird der Modulname, die Modulreferenz (Modul-ID), die Parameterdatenkonfiguration sowie die Anzahl der IO-Daten benötigt.
' Diese Werte stehen für jeden Slot zur Verfügung, der in der Slot-Definition angelegt wurde.

'Attributes
Private Structure s_Attribute
	Dim Name As String
	Dim Wert As String
End Structure

Public Structure s_Module
	Dim Name As String
	Dim Config() As Byte
	Dim Reference As UInt64
	Dim NbOfInputData As UInt16
	Dim NbOfOutputData As UInt16
	Dim ExtParDataLen As Integer
	Dim Param() As Byte												    'für den Aufbau der Device-Parameter
End Structure

Public Structure s_SlotDefinition
	Dim Slot As Integer
	Dim Name As String
	Dim Default_Module As UInt64
	Dim Modules() As UInt64
End Structure

#End Region

#Region "Variables"

Private Attributes() As s_Attribute 'Allgemeine Attribute
''' <summary>
''' Starts as an empty array rather than Nothing, so appends can use Modules.Length without a
''' Nothing check.
''' </summary>
Public Modules() As s_Module = New s_Module() {}
Public SlotDefinitions() As s_SlotDefinition 'Array für Slot-Definitionen

#End Region

#Region "Functions"

Public MustOverride Function Import(ByVal GSD As String, ByVal ModulID As String, ByVal IsSTEP7 As Boolean) As Boolean
''' <summary>
''' Names match case-insensitively. Returns "" both when the name is absent and when it was stored
''' as "".
''' </summary>
Public Function GetAttribute(ByVal Name As String) As String

	Dim i As Integer

	If IsNothing(Attributes) = False Then
		For i = 0 To Attributes.Length - 1

			If LCase(Attributes(i).Name) = LCase(Name) Then
				Return Attributes(i).Wert
			End If

		Next
		Return ""
	Else
		Return ""
	End If

End Function
''' <summary>
''' Overwrites the first entry whose name matches case-insensitively, otherwise appends. The stored
''' name takes the casing of this call.
''' </summary>
Public Sub PutAttribute(ByVal Name As String, ByVal Wert As String)

	Dim i As Integer = -1
	Dim j As Integer

	If IsNothing(Attributes) Then
		ReDim Attributes(0)
		i = 0
	Else
		For j = 0 To Attributes.Length - 1
			If UCase(Attributes(j).Name) = UCase(Name) Then
				i = j
				Exit For
			End If
		Next

		If i = -1 Then
			ReDim Preserve Attributes(Attributes.Length)
			i = Attributes.Length - 1
		End If
	End If

	Attributes(i).Name = Name
	Attributes(i).Wert = Wert
End Sub

Public Function GetSlotDefinition() As s_SlotDefinition()
	Return SlotDefinitions
End Function

''' <summary>
''' Returns the first module with this reference. If none matches, the result is an empty s_Module
''' with Reference 0 and Nothing arrays.
''' </summary>
Public Overridable Function GetModule(ByVal Reference As UInt64) As s_Module
	Dim Result As New s_Module
	Dim i As Integer

	If IsNothing(Modules) = False Then
		For i = 0 To Modules.Length - 1
			If Modules(i).Reference = Reference Then
				Return Modules(i)
			End If
		Next i
	End If

	Return Result
End Function

#End Region

End Class
