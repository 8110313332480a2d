' Holds one parsed device description in a public structure with three growable arrays:
' attributes, modules and slot definitions. clsGSDDP.Import appends to these arrays, and callers
' then read or change attributes by name below.
Imports System.Windows.Forms

Public Class clsGSDdata

    Public GSDdata As s_GSDdata

    Public Structure s_GSDdata
        Dim Attributes() As s_Attribute
        Dim Modules() As s_Module
        Dim SlotDefinitions() As s_SlotDefinition

        Structure s_Attribute
            Dim Name As String
            Dim Wert As String
        End Structure

        Structure s_Module
            Dim Name As String
            Dim Config() As Integer
            Dim Reference As ULong
            ''' <summary>
            ''' These are byte counts decoded by clsGSDDP from the first Config entries, while
            ''' Config keeps the raw values.
            ''' </summary>
            Dim NbOfInputData As Integer
            Dim NbOfOutputData As Integer
        End Structure

        Structure s_SlotDefinition
            Dim Slot As Integer
            Dim Name As String
            Dim Default_Module As ULong
            Dim Modules() As ULong
        End Structure
    End Structure

    ''' <summary>
    ''' Names are compared case-insensitively and the first match is returned, so a name imported
    ''' twice yields its earlier value. A missing name and an empty value both give "".
    ''' </summary>
    Public Function GetAttribute(ByVal Name As String) As String
        Dim i As Integer

        If Not IsNothing(GSDdata.Attributes) Then
            For i = 0 To GSDdata.Attributes.Length - 1
                If LCase(GSDdata.Attributes(i).Name) = LCase(Name) Then
                    Return GSDdata.Attributes(i).Wert
                End If
            Next i
            Return ""
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Overwrites the first case-insensitive match, including its name's spelling, or appends a new
    ''' entry, so unlike the parser it never creates duplicates.
    ''' </summary>
    Public Sub PutAttribute(ByVal Name As String, ByVal Wert As String)
        Dim i, j As Integer

        i = -1
        If IsNothing(GSDdata.Attributes) Then
            ReDim GSDdata.Attributes(0)
            i = 0
        Else
            For j = 0 To GSDdata.Attributes.Length - 1
                If UCase(GSDdata.Attributes(j).Name) = UCase(Name) Then
                    i = j
                    Exit For
                End If
            Next j

            If i = -1 Then
                ReDim Preserve GSDdata.Attributes(GSDdata.Attributes.Length)
                i = GSDdata.Attributes.Length - 1
            End If

        End If

        GSDdata.Attributes(i).Name = Name
        GSDdata.Attributes(i).Wert = Wert

    End Sub

End Class
