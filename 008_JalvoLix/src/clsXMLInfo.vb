Public Class clsXMLInfo
    ''' <summary>
    ''' Adding an existing key appends the value, and the indexer then returns all values for that
    ''' key comma-joined.
    ''' </summary>
    Private Col_IODD As New System.Collections.Specialized.NameValueCollection
    Private NotWellFormed As Boolean = False

    Sub New(ByRef sXML As String)
        Dim xmlSr As System.IO.TextReader
        Dim XMLR As Xml.XmlReader
        Dim Depth As Integer
        Dim ElementPath() As String
        Dim XmlVersion As String
        'Open xml-reader
        xmlSr = New IO.StringReader(sXML)
        XMLR = New Xml.XmlTextReader(xmlSr) With {.XmlResolver = Nothing}

        'Read xml
        Depth = -1
        ' ElementPath(d) holds the name, with any index, of the open element at depth d.
        ReDim ElementPath(-1)

        With XMLR
            Do While ReadNode(XMLR)
                Select Case .NodeType
                    Case Xml.XmlNodeType.Element
                        'Store in Col_IODD
                        ReDim Preserve ElementPath(.Depth)
                        If .Depth <= ElementPath.Length - 1 And .Depth > 0 Then
                            Dim Ep, Ep2 As String
                            Dim i, j As Integer
                            Dim SameElementName As Boolean
                            Ep = ""
                            For i = 0 To ElementPath.Length - 2
                                Ep = Ep & ElementPath(i) & "\"
                            Next
                            Ep2 = Ep & .Name
                            SameElementName = False

                            ' Keys are scanned newest first while they still contain the parent
                            ' prefix. The first key naming an earlier sibling with this name gives
                            ' the next index: "A\B\@x" makes this element "B(1)", and "A\B(1)\@x"
                            ' makes it "B(2)". Only siblings that stored an attribute or text can
                            ' be found, so an element with neither does not raise the index.
                            For i = Col_IODD.Count - 1 To 0 Step -1
                                If InStr(Col_IODD.Keys(i), Ep) <= 0 Then Exit For
                                If .Name = GetElementFromPath(Ep, Col_IODD.Keys(i)) Then
                                    j = GetElementIndexFromPath(Ep2, Col_IODD.Keys(i))
                                    ElementPath(ElementPath.Length - 1) = .Name & "(" & j & ")"
                                    SameElementName = True
                                    Exit For
                                End If
                            Next
                            If SameElementName = False Then
                                ElementPath(ElementPath.Length - 1) = .Name
                            End If
                        Else
                            ElementPath(ElementPath.Length - 1) = .Name
                        End If
                        If .AttributeCount > 0 Then
                            Dim k As Integer
                            For k = 0 To .AttributeCount - 1
                                .MoveToNextAttribute()
                                Col_IODD.Add(ElementPathToString(ElementPath, .Name), .Value)
                            Next
                        End If
                    Case Xml.XmlNodeType.Text
                        ' A text node's Name is empty, so the key is the element path itself, e.g.
                        ' "A\B" for <A><B>hi</B></A>.
                        Col_IODD.Add(ElementPathToString(ElementPath, .Name), .Value)
                    Case Xml.XmlNodeType.XmlDeclaration
                        XmlVersion = .Value
                        ' The declaration's attributes are stored under "\@name", e.g. "\@encoding".
                        Do While .MoveToNextAttribute
                            Col_IODD.Add("\@" & .Name, .Value)
                        Loop
                End Select
            Loop
        End With

        'Close xml-reader
        XMLR.Close()
        'Close Sr
        xmlSr.Close()

    End Sub
    ''' <summary>
    ''' Reads the next node. Text that is not well-formed ends the reading and sets IsNotWellFormed;
    ''' what was read before the fault stays stored.
    ''' </summary>
    Private Function ReadNode(ByVal XMLR As Xml.XmlReader) As Boolean
        Try
            Return XMLR.Read()
        Catch ex As Xml.XmlException
            NotWellFormed = True
            Return False
        End Try
    End Function

    Public Function IsNotWellFormed() As Boolean
        Return NotWellFormed
    End Function

    Private Function GetElementFromPath(ByVal CheckPath As String, ByVal Path As String) As String
        Dim Temp As String
        Dim LTemp As Integer
        Temp = Mid(Path, CheckPath.Length + 1)
        If Mid(Temp, 1, 1) = "@" Then Return ("")
        LTemp = InStr(Temp, "(")
        If LTemp > 0 Then
            Temp = Mid(Temp, 1, LTemp - 1)
            Return (Temp)
        End If
        LTemp = InStr(Temp, "\")
        If LTemp = 0 Then
            Return (Temp)
        End If
        Temp = Mid(Temp, 1, LTemp - 1)
        Return (Temp)
    End Function
    Private Function GetElementIndexFromPath(ByVal CheckPathWithElement As String, ByVal Path As String) As Integer
        Dim Temp As String
        Temp = Mid(Path, CheckPathWithElement.Length + 1)
        If Mid(Temp, 1, 1) = "\" Then Return (1)
        Return CInt(Val(Mid(Temp, 2)) + 1)
    End Function
    Private Function ElementPathToString(ByRef ElementPath() As String, ByVal AttributeName As String) As String
        Dim EP As String
        Dim i As Integer

        EP = ""
        For i = 0 To ElementPath.Length - 1
            EP = EP & ElementPath(i) & "\"
        Next
        If AttributeName <> "" Then
            EP = EP & "@" & AttributeName
        Else
            EP = Mid(EP, 1, EP.Length - 1)
        End If
        Return (EP)
    End Function

    Private Function ElementNameWithoutIndex(ByVal ElementName As Object) As String
        Dim temp As Integer
        temp = InStr(CStr(ElementName), "(")
        If temp > 0 Then
            Return (Mid(CStr(ElementName), 1, temp - 1))
        Else
            Return CStr(ElementName)
        End If
    End Function

    ''' <summary>
    ''' Returns the 1-based position encoded in a name, e.g. "B(2)" gives 3 and "B" gives 1.
    ''' </summary>
    Private Function GetElementIndex(ByVal ElementName As Object) As Integer
        Dim temp As Integer
        temp = InStr(CStr(ElementName), "(")
        If temp > 0 Then
            Dim temp1 As Integer
            temp1 = InStr(CStr(ElementName), ")")
            Return CInt(Val(Mid(CStr(ElementName), temp + 1, temp1 - temp - 1)) + 1)
        Else
            Return (1)
        End If

    End Function

    ''' <summary>
    ''' "(0)" segments are removed first because the first sibling is stored without an index. Keys
    ''' that were never stored give Nothing.
    ''' </summary>
    Public Function GetValue(ByVal Path As String, ByVal ReturnAttribute As String) As String
        If ReturnAttribute <> "" Then
            Path = Path & "\@" & ReturnAttribute
        End If

        If InStr(Path, "(") = 0 Then
            Return (Col_IODD(Path))
        Else
            Path = ElementPathClear0(Path)
            Return (Col_IODD(Path))
        End If
    End Function

    Public Function GetNumberOfElements(ByVal Path As String) As Integer
        Dim MaxCount, Count As Integer
        Dim Str As String
        Dim StrA As String()
        Dim Index1, Index2 As Integer

        MaxCount = 0

        Path = ElementPathClear0(Path)

        StrA = Col_IODD.AllKeys

        For Each Str In StrA
            ' A key counts when Path is followed by the key's end, "(" or "\", so "A\B" matches
            ' "A\B(2)\@x" but not "A\BC". The highest index plus one wins: B, B(1) and B(2) give
            ' 3, and no match gives 0.
            If Mid(Str, 1, Path.Length) = Path AndAlso (Str.Length = Path.Length OrElse Mid(Str, Path.Length + 1, 1) = "(" OrElse Mid(Str, Path.Length + 1, 1) = "\") Then
                If Mid(Str, Path.Length + 1, 1) = "(" Then
                    Index1 = Path.Length + 1
                    Index2 = InStr(Mid(Str, Index1), ")") + Index1 - 1

                    Count = CInt(Val(Mid(Str, Index1 + 1, Index2 - Index1 - 1)) + 1)
                Else
                    Count = 1
                End If
                If Count > MaxCount Then
                    MaxCount = Count
                End If
            End If

        Next
        Return (MaxCount)
    End Function

    ''' <summary>
    ''' Removes each "(n)" whose number reads as 0, empty "()" included, e.g. "A(0)\B(2)\C(0)"
    ''' becomes "A\B(2)\C".
    ''' </summary>
    Private Function ElementPathClear0(ByVal Path As String) As String
        Dim Index1, Index2 As Integer
        Dim StartPosOfPath, Index As Integer

        StartPosOfPath = 1
        Do
            Index = InStr(Mid(Path, StartPosOfPath), "(")
            If Index = 0 Then Exit Do
            Index1 = Index + StartPosOfPath - 1
            Index2 = InStr(Mid(Path, StartPosOfPath), ")") + StartPosOfPath - 1
            StartPosOfPath = Index2 + 1
            If Val(Mid(Path, Index1 + 1, Index2 - Index1 - 1)) = 0 Then
                Path = Mid(Path, 1, Index1 - 1) & Mid(Path, Index2 + 1)
                ' After a removal the text has shifted left, so the scan resumes at the same
                ' position.
                StartPosOfPath = Index1
            End If
        Loop
        Return (Path)
    End Function
End Class
