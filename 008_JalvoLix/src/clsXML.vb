''' <summary>
''' Reads values out of XML text held in strings, in three ways: cached path lookups through
''' clsXMLInfo, forward-only XmlTextReader scans steered by a backslash path, and XPath queries.
''' XmlFindValue, XmlGetAttribute and XmlGetElementString share XmlGetPath, which turns "A\B(2)"
''' into segments, and XmlGotoElement, which walks a new reader down those segments. These three
''' parse sXML again on every call. GLC and GetAttributeValue bind the prefix iodd to one of two
''' namespace URIs and return a position prefix or an attribute value. A few helpers write small
''' elements to an XmlTextWriter and convert dates and booleans to and from text.
''' </summary>
Public Class clsXML
    ''' <summary>
    ''' Index of the text last parsed. XmlGetValue and XmlGetNumberOfElements both reuse it and
    ''' rebuild it through the same check.
    ''' </summary>
    Dim XmlInfo As clsXMLInfo
    Dim sXMLlast As String = Nothing

    Public Function XmlGetValue(ByRef sXML As String, ByVal Path As String, ByVal ReturnAttribute As String) As String
        Dim Element As String
        ' The parsed index is reused between calls and rebuilt only when sXML differs from the text
        ' last parsed.
        If Not (Object.ReferenceEquals(sXMLlast, sXML) OrElse String.Equals(sXMLlast, sXML)) Then
            XmlInfo = New clsXMLInfo(sXML)
            sXMLlast = sXML
        End If
        ' Path uses the stored key form, e.g. "A\B(1)" with ReturnAttribute "x" looks up
        ' "A\B(1)\@x"; a key that was never stored gives Nothing.
        Element = XmlInfo.GetValue(Path, ReturnAttribute)
        Return Element
    End Function

    Public Function XmlGetNumberOfElements(ByRef sXML As String, ByVal Path As String) As Integer
        Dim Element As String
        If Not (Object.ReferenceEquals(sXMLlast, sXML) OrElse String.Equals(sXMLlast, sXML)) Then
            XmlInfo = New clsXMLInfo(sXML)
            sXMLlast = sXML
        End If
        ' The number of same-named siblings stored at Path, 0 when nothing is stored there.
        Element = CStr(XmlInfo.GetNumberOfElements(Path))
        XmlGetNumberOfElements = CInt(Element)
    End Function

    ''' <summary>
    ''' Returns ReturnAttribute of the first element at Path whose WhereAttribute equals WhereValue,
    ''' scanning forward until the closing tag of the path's parent. For example, Path "A\B",
    ''' WhereAttribute "id", WhereValue "2" and ReturnAttribute "name" on &lt;A&gt;&lt;B id="1"
    ''' name="x"/&gt;&lt;B id="2" name="y"/&gt;&lt;/A&gt; first lands on B with id 1 and rejects it.
    ''' It reads on to the second B and returns "y". It returns "" when &lt;/A&gt; is reached first.
    ''' </summary>
    Public Function XmlFindValue(ByRef sXML As String, ByRef Path As String, _
                             ByVal WhereAttribute As String, _
                             ByVal WhereValue As String, _
                             ByVal ReturnAttribute As String _
                             ) As String
        Dim Sr As System.IO.TextReader
        Dim Xtr As Xml.XmlReader
        Dim XP As s_Path()
        Dim AttributeValueFound As Boolean
        Dim AttributeName, AttributeValue As String

        XmlFindValue = ""
        XP = XmlGetPath(Path)
        Sr = New IO.StringReader(sXML)
        ' With XmlResolver set to Nothing, the reader loads no external resources such as a DTD.
        Xtr = New Xml.XmlTextReader(Sr) With {.XmlResolver = Nothing}
        If XmlGotoElement(Xtr, XP) = True Then
            Do
                AttributeValueFound = False
                ' Reset for each element, so a value from an earlier element is never returned.
                AttributeValue = ""
                If Xtr.AttributeCount > 0 Then
                    Do While Xtr.MoveToNextAttribute
                        AttributeName = Xtr.Name
                        If AttributeName = WhereAttribute Then
                            ' Exit Do leaves only the attribute loop, so a WhereAttribute with
                            ' another value stops the scan with AttributeValueFound still False.
                            ' ReturnAttribute is collected whether it comes before or after
                            ' WhereAttribute.
                            If Xtr.Value <> WhereValue Then Exit Do
                            AttributeValueFound = True
                        ElseIf AttributeName = ReturnAttribute Then
                            AttributeValue = Xtr.Value
                        End If
                    Loop
                End If
                ' An element without WhereAttribute is passed over at ReadNext; the end of input ends
                ' the search.
                If Xtr.EOF Then Exit Do
                If AttributeValueFound = False Then GoTo ReadNext
                'Attribute found 
                XmlFindValue = AttributeValue
                ' A matching element that lacks ReturnAttribute ends the search with "" as the
                ' result.
                Exit Do

ContinueLoop:
                ' Reached only from ReadNext; it decides whether the node just read is a
                ' candidate.
                Select Case Xtr.NodeType
                    Case Xml.XmlNodeType.Element
                        ' Names are compared ignoring case here, while XmlGotoElement compares
                        ' them exactly. A same-named element goes back to the loop top to have its
                        ' attributes checked, and any other node is read past.
                        If UCase(Xtr.Name) <> UCase(XP(XP.Length - 1).Element) Then GoTo ReadNext
                        GoTo NextElement

                    Case Xml.XmlNodeType.EndElement
                        ' The closing tag of the segment before the last, i.e. the path's parent,
                        ' ends the search.
                        If UCase(Xtr.Name) = UCase(XP(XP.Length - 2).Element) Then Exit Do

                End Select
ReadNext:
                ' At end of input Read returns False, so control falls to the loop top, where the
                ' search ends.
                If Xtr.Read() Then GoTo ContinueLoop
NextElement:
            Loop
        End If
        Xtr.Close() : Sr.Close()
        Xtr = Nothing
    End Function

    ''' <summary>
    ''' With ReturnAttribute empty, returns the text of the element at Path. Otherwise it returns
    ''' the name, not the value, of the element's first attribute whose name starts with
    ''' ReturnAttribute, ignoring case. For example, "xmlns" matches and returns "xmlns:xsi".
    ''' </summary>
    Public Function XmlGetAttribute(ByRef sXML As String, ByRef Path As String, ByVal ReturnAttribute As String) As String
        Dim Sr As System.IO.TextReader
        Dim Xtr As Xml.XmlReader
        Dim XP As s_Path()

        XmlGetAttribute = ""
        XP = XmlGetPath(Path)
        Sr = New IO.StringReader(sXML)
        Xtr = New Xml.XmlTextReader(Sr) With {.XmlResolver = Nothing}
        If XmlGotoElement(Xtr, XP) = True Then
            If ReturnAttribute = "" Then 'Return ElementString
                XmlGetAttribute = Xtr.ReadElementString
            ElseIf Xtr.AttributeCount > 0 Then
                Do While Xtr.MoveToNextAttribute
                    If InStr(UCase(Xtr.Name), UCase(ReturnAttribute)) = 1 Then
                        XmlGetAttribute = Xtr.Name
                        Exit Do
                    End If
                Loop
            End If
        End If
        Xtr.Close() : Sr.Close()
        Xtr = Nothing
    End Function

    ''' <summary>
    ''' Returns the name of the first element node, i.e. the root, including any prefix. Returns ""
    ''' when there is no element or the text fails to parse before one is reached.
    ''' </summary>
    Public Function XmlGetRootElement(ByRef sXML As String) As String
        Dim Sr As System.IO.TextReader
        Dim Xtr As Xml.XmlReader

        'Open Sr
        Sr = New IO.StringReader(sXML)

        'Open xml-reader
        Xtr = New Xml.XmlTextReader(Sr) With {.XmlResolver = Nothing}

        Try
            Do While Xtr.Read()
                'Get element
                Select Case Xtr.NodeType
                    Case Xml.XmlNodeType.Element
                        Return Xtr.Name
                End Select
            Loop
        Catch
            Return ""
        End Try

        'Close XML 
        Xtr = Nothing
        Return ""
    End Function

    ''' <summary>
    ''' Returns the markup of the element at Path, including its own tags and all content, or ""
    ''' when the path is not found.
    ''' </summary>
    Public Function XmlGetElementString(ByRef sXML As String, ByVal Path As String) As String
        Dim Sr As System.IO.TextReader
        Dim Xtr As Xml.XmlReader
        Dim Xp As s_Path()
        Dim sS As String

        'Open Sr
        Sr = New IO.StringReader(sXML)

        'Open xml-reader
        Xtr = New Xml.XmlTextReader(Sr) With {.XmlResolver = Nothing}

        Xp = XmlGetPath(Path)

        If XmlGotoElement(Xtr, Xp) = False Then
            Return ""
        Else
            sS = Xtr.ReadOuterXml()
            Return (sS)
        End If
    End Function

    ''' <summary>
    ''' Moves the reader onto the element named by the last segment, one segment at a time. A start
    ''' tag with the wanted name completes a segment. Any other start tag makes the next step jump
    ''' to that tag's next sibling of the wanted name without entering it. An end tag means the
    ''' parent closed without a match. When Pathes is Nothing, returns True with the reader unmoved.
    ''' </summary>
    Private Function XmlGotoElement(ByRef XMLReader As Xml.XmlReader, ByVal Pathes As s_Path()) As Boolean
        With XMLReader
            If IsNothing(Pathes) = False Then
                Dim XdepthOld As Integer = -1
                Dim i, j As Integer
                Dim Result, GoDeeper As Boolean

                For i = 0 To Pathes.Length - 1
                    Result = False
                    GoDeeper = False
                    Do
                        If GoDeeper = False Then
                            Try
                                ' Non-element nodes such as the declaration, whitespace and
                                ' comments loop back to here. Text that fails to parse ends the
                                ' walk with False.
                                If .Read() = False Then Return False
                            Catch
                                Return False
                            End Try
                        Else

                            Try
                                ' Skips the subtree of the non-matching element just read and
                                ' lands on its next sibling with the wanted name; if none is left,
                                ' the walk fails.
                                If .ReadToNextSibling(Pathes(i).Element) = False Then
                                    Return False
                                End If
                            Catch Ex As Exception
                                'End of Xtr
                                Return False
                            End Try
                            GoDeeper = False
                        End If
                        Select Case .NodeType
                            Case Xml.XmlNodeType.Element
                                If .Name = Pathes(i).Element Then
                                    ' The match must lie deeper than the previous segment's. A
                                    ' match at the same depth is a sibling, which happens when the
                                    ' parent was empty, e.g. <A/><B/> for path "A\B".
                                    If XdepthOld = .Depth Then Return False
                                    If Pathes(i).Index > 0 Then
                                        ' Index n skips n further same-named siblings, so "B(2)"
                                        ' lands on the third B.
                                        For j = 1 To Pathes(i).Index
                                            If .ReadToNextSibling(Pathes(i).Element) = False Then Return False
                                        Next
                                    End If
                                    XdepthOld = .Depth
                                    Result = True
                                    Exit Do
                                End If
                                GoDeeper = True 'Look deeper

                            Case Xml.XmlNodeType.EndElement
                                'End of Xtr
                                Return False

                        End Select
                    Loop
                    If Result = False Then Return False
                Next
            End If
        End With

        Return (True)
    End Function

    ''' <summary>
    ''' Splits "A\B(2)\C" into {A,0}, {B,2}, {C,0}. Val reads the digits after "(" and stops at ")".
    ''' An empty Path gives Nothing.
    ''' </summary>
    Private Function XmlGetPath(ByVal Path As String) As s_Path()
        Dim XP As s_Path()

        XP = Nothing
        Do Until Path = ""
            If IsNothing(XP) Then
                ReDim XP(0)
            Else
                ' Grows the array by one slot per segment; the new slot is always the last one.
                ReDim Preserve XP(XP.Length)
            End If
            Dim ElementPathElement As String
            If InStr(Path, "\") > 0 Then
                ElementPathElement = Left(Path, InStr(Path, "\") - 1)
            Else
                ElementPathElement = Path
            End If
            If InStr(ElementPathElement, "(") > 0 Then
                XP(XP.Length - 1).Element = Left(ElementPathElement, InStr(ElementPathElement, "(") - 1)
                XP(XP.Length - 1).Index = CInt(Val(Mid(ElementPathElement, InStr(ElementPathElement, "(") + 1, ElementPathElement.Length)))
            Else
                XP(XP.Length - 1).Element = ElementPathElement
                XP(XP.Length - 1).Index = 0
            End If
            If InStr(Path, "\") > 0 Then
                ' A trailing "\" leaves Path empty, so no empty segment is added.
                Path = Mid(Path, InStr(Path, "\") + 1, Path.Length)
            Else
                Path = ""
            End If
        Loop
        Return (XP)
    End Function

    ''' <summary>
    ''' Writes Value as the element's text, formatted by the writer according to its type.
    ''' </summary>
    Public Sub WriteElementWithValue(ByRef x As Xml.XmlTextWriter, ByVal Element As String, ByVal Value As Object)
        x.WriteStartElement(Element)
        x.WriteValue(Value)
        x.WriteEndElement()
    End Sub

    Public Sub WriteElementWithTextRef(ByRef x As Xml.XmlTextWriter, ByVal Element As String, ByVal value As Object)
        x.WriteStartElement(Element)
        ' value is accessed late-bound, so any object with a textId member works; otherwise the
        ' call fails at run time.
        x.WriteAttributeString("textId", CStr(value.textId))
        ' With no content written, the element closes in its short form, e.g. <Label textId="7"
        ' />.
        x.WriteEndElement()
    End Sub

    Public Sub WriteElementWithMenuId(ByRef x As Xml.XmlTextWriter, ByVal Element As String, ByVal value As Object)
        x.WriteStartElement(Element)
        x.WriteAttributeString("menuId", CStr(value))
        x.WriteEndElement()
    End Sub

    Public Sub WriteElementWithName(ByRef x As Xml.XmlTextWriter, ByVal Element As String, ByVal value As Object)
        x.WriteStartElement(Element)
        x.WriteAttributeString("name", CStr(value))
        x.WriteEndElement()
    End Sub

    Public Function DateToXMLDate(ByVal D As Date) As String
        ' Month and day are zero-padded to two digits, giving year-month-day order; the year is
        ' not padded.
        Return (D.Year & "-" & Right("0" & D.Month, 2) & "-" & Right("0" & D.Day, 2))
    End Function


    Public Function StrToBool(ByVal s As String, ByVal DefaultValue As Boolean) As Boolean
        ' Matching ignores case but not surrounding spaces, so " true", "1" or "" all give
        ' DefaultValue.
        Select Case UCase(s)
            Case "TRUE" : Return (True)
            Case "FALSE" : Return (False)
        End Select
        Return (DefaultValue)
    End Function

    ''' <summary>
    ''' Builds a "line L column C : " prefix that locates the first node selected by XMLpath, or the
    ''' first whose WhereAttr equals WhereAttrValue. When FindAttr is given, the column is shifted
    ''' toward that attribute.
    ''' </summary>
    Public Function GLC(ByRef XMLstr As String, ByVal XMLpath As String, _
                        ByVal WhereAttr As String, _
                        ByVal WhereAttrValue As String, _
                        ByVal FindAttr As String _
                        ) As String

        Dim xp As System.Xml.XPath.XPathNodeIterator
        Dim Line, Column As Integer
        Dim r As Boolean
        Dim Namespace_2008 As String

        ' XMLpath expressions use the prefix iodd. It is bound to the first URI only when that URI
        ' appears anywhere in the text; otherwise it is bound to the second.
        If InStr(XMLstr, "http://www.io-link.com/IODD/2008/03") > 0 Then
            Namespace_2008 = "http://www.io-link.com/IODD/2008/03"
        Else
            Namespace_2008 = "http://www.io-link.com/IODD/2009/11"
        End If
        With New System.Xml.XPath.XPathDocument(New Xml.XmlTextReader(New IO.StringReader(XMLstr)) With {.XmlResolver = Nothing})
            With .CreateNavigator()

                Dim pre As Xml.XmlNamespaceManager = New Xml.XmlNamespaceManager(New Xml.NameTable())
                pre.AddNamespace("iodd", Namespace_2008)


                Try
                    xp = .Select(XMLpath, pre)
                Catch ex As Exception
                    ' An invalid XPath expression gives the same text as finding no position.
                    GLC = "no line info : "
                    Exit Function
                End Try

                Line = 0
                Column = 0
                r = False
                ' Nodes without line info are passed over, and each node that has it overwrites
                ' Line and Column. If no node passes the WhereAttr test, the last such node's
                ' position is reported without adjustment.
                Do While xp.MoveNext()
                    With CType(xp.Current, System.Xml.IXmlLineInfo)
                        ' Check if object has line and column info.
                        If .HasLineInfo() Then
                            Line = .LineNumber
                            Column = .LinePosition
                            If WhereAttr <> "" Then
                                If IsNothing(xp.Current.SelectSingleNode("@" & WhereAttr)) = False Then
                                    If xp.Current.SelectSingleNode("@" & WhereAttr).Value = WhereAttrValue Then
                                        r = True
                                        Exit Do
                                    End If
                                End If
                            Else
                                r = True
                                Exit Do
                            End If

                        End If
                    End With
                Loop

                If r Then
                    If FindAttr <> "" Then
                        ' The column is shifted by where "FindAttr=" starts in the node's markup,
                        ' plus the name length and one. For example, LinePosition 2, "id=" found
                        ' at position 7 and FindAttr "id" give 2 + 7 + 2 + 1 = 12.
                        Column = Column + InStr(xp.Current.OuterXml, FindAttr & "=") + FindAttr.Length + 1
                    Else
                        Column = Column + InStr(xp.Current.OuterXml, " ") + 1
                    End If
                End If

                ' Line stays 0 when no selected node carried line info, including when XMLpath
                ' selects nothing.
                If Line = 0 Then
                    GLC = "no line info : "
                Else
                    GLC = "line " & Line & " column " & Column & " : "
                End If

            End With
        End With

    End Function
    ''' <summary>
    ''' Returns FindAttr of the first node selected by XMLpath, or of the first whose WhereAttr
    ''' equals WhereAttrValue when WhereAttr is given. Returns "" when no node matches, FindAttr
    ''' is empty or the node lacks it.
    ''' </summary>
    Public Function GetAttributeValue(ByRef XMLstr As String, ByVal XMLpath As String, _
                        ByVal WhereAttr As String, _
                        ByVal WhereAttrValue As String, _
                        ByVal FindAttr As String _
                        ) As String

        Dim xp As System.Xml.XPath.XPathNodeIterator
        Dim Namespace_2008 As String

        ' Same namespace choice as in GLC.
        If InStr(XMLstr, "http://www.io-link.com/IODD/2008/03") > 0 Then
            Namespace_2008 = "http://www.io-link.com/IODD/2008/03"
        Else
            Namespace_2008 = "http://www.io-link.com/IODD/2009/11"
        End If
        With New System.Xml.XPath.XPathDocument(New Xml.XmlTextReader(New IO.StringReader(XMLstr)) With {.XmlResolver = Nothing})
            With .CreateNavigator()

                Dim pre As Xml.XmlNamespaceManager = New Xml.XmlNamespaceManager(New Xml.NameTable())
                pre.AddNamespace("iodd", Namespace_2008)


                ' Unlike in GLC, an invalid XMLpath is not caught here, so the exception reaches
                ' the caller.
                xp = .Select(XMLpath, pre)
                Dim r As Boolean = False
                Do While xp.MoveNext()

                    If WhereAttr <> "" Then
                        If IsNothing(xp.Current.SelectSingleNode("@" & WhereAttr)) = False Then
                            If xp.Current.SelectSingleNode("@" & WhereAttr).Value = WhereAttrValue Then
                                r = True
                                Exit Do
                            End If
                        End If
                    Else
                        r = True
                        Exit Do
                    End If

                Loop

                If r = True Then
                    If FindAttr <> "" AndAlso IsNothing(xp.Current.SelectSingleNode("@" & FindAttr)) = False Then
                        GetAttributeValue = xp.Current.SelectSingleNode("@" & FindAttr).Value
                        Exit Function
                    End If
                End If

                GetAttributeValue = ""

            End With
        End With


    End Function


    ''' <summary>
    ''' One path segment: the element name and how many same-named siblings to skip, 0 for the
    ''' first.
    ''' </summary>
    Private Structure s_Path
        Dim Element As String
        Dim Index As Integer
    End Structure

End Class
