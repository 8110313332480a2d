''' <summary>
''' The rest of clsXML (linked from 016_IODDChecker) that the IOLDT parts call: the external
''' text collection of an IODD and its lookup.
''' </summary>
Partial Public Class clsXML

    Structure s_Text
        Dim id As String
        Dim value As String
    End Structure

    ''' <summary>
    ''' Language(0) is the primary language, the others follow in document order.
    ''' </summary>
    Structure s_Language
        Dim xmllang As clsText.e_Language
        Dim Text() As s_Text
        Dim TextRedefine() As s_Text
    End Structure

    Structure s_ExternalTextCollection
        Dim Language() As s_Language
    End Structure

    ''' <summary>
    ''' The text reference WriteElementWithTextRef writes (the device catalog keeps its own).
    ''' </summary>
    Class clsIODD
        Structure s_TextRef
            Dim textId As String
        End Structure
    End Class

    ''' <summary>
    ''' Text of textId in Language; a TextRedefine wins over a Text of the same id. Falls back to
    ''' the primary language and returns "" when neither has the id.
    ''' </summary>
    Public Function GetInternationalText(ByVal textId As String, ByVal Language As clsText.e_Language, _
                                         ByRef ETC As s_ExternalTextCollection) As String
        If IsNothing(ETC.Language) OrElse ETC.Language.Length = 0 Then Return ""
        For Each L As s_Language In ETC.Language
            If L.xmllang = Language Then
                Dim s As String = FindText(textId, L)
                If s <> "" Then Return s
                Exit For
            End If
        Next
        Return FindText(textId, ETC.Language(0))
    End Function

    Private Function FindText(ByVal textId As String, ByRef L As s_Language) As String
        For Each T() As s_Text In {L.TextRedefine, L.Text}
            If Not IsNothing(T) Then
                For Each x As s_Text In T
                    If x.id = textId Then Return x.value
                Next
            End If
        Next
        Return ""
    End Function

End Class
