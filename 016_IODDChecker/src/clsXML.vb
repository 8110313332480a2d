''' <summary>
''' Reads values and structure from XML held as a string in three ways. The first is a cached
''' clsXMLInfo used by XmlGetValue, XmlGetNumberOfElements and IsNotWellFormed. The second is a
''' forward-only XmlTextReader walk, driven by backslash paths that XmlGetPath splits and
''' XmlGotoElement follows. The third is XPath queries in GLC and GetAttributeValue, where the
''' prefix "iodd" is bound to the namespace that GetNameSpaceIODD detects. IsNotWellFormed reports
''' on the document that one of the two cached readers parsed last, so one of them must run first.
''' Small helpers write elements to an XmlTextWriter and convert dates, booleans and padded text.
''' </summary>
Public Class clsXML
    ''' <summary>
    ''' Parsed form of the last text given to XmlGetValue or XmlGetNumberOfElements; it stays
    ''' Nothing until one of them runs.
    ''' </summary>
    Private X As clsXMLInfo
    ''' <summary>
    ''' Holds the text X was built from, so the cached readers can tell whether the input changed.
    ''' </summary>
    Private sXMLcached As String = Nothing

    Public Function XmlGetValue(ByRef sXML As String, ByVal Path As String, ByVal ReturnAttribute As String) As String
        ' The parsed document is cached and rebuilt only when the text differs from the previous call.
        If sXMLcached <> sXML Then
            X = New clsXMLInfo(sXML)
            sXMLcached = sXML
        End If
        Dim s As String = X.GetValue(Path, ReturnAttribute)
        Return s
    End Function

    Public Function IsNotWellFormed() As Boolean
        ' Reports on whatever document X was last built from, not on any text passed here.
        Return X.IsNotWellFormed()
    End Function

    Public Function XmlGetNumberOfElements(ByRef sXML As String, ByVal Path As String) As Integer
        ' Shares the cache with XmlGetValue, so alternating calls on one text parse it only once.
        If sXMLcached <> sXML Then
            X = New clsXMLInfo(sXML)
            sXMLcached = sXML
        End If
        Dim i As Integer = X.GetNumberOfElements(Path)
        Return i
    End Function

    '---clsXML
    'Returns the value of the ReturnAttribute or the OuterXML of the Element that contains the WhereAttribute with the WhereValue
    Public Function XmlFindValue(ByRef sXML As String, ByRef Path As String, ByVal WhereAttribute As String, ByVal WhereValue As String, ByVal ReturnAttribute As String) As String
        ' Scans elements named like the last path segment, ignoring case, and returns
        ' ReturnAttribute of the first one whose WhereAttribute equals WhereValue. Such an element
        ' without WhereAttribute is passed over. The scan ends with "" at the end of the document,
        ' or at the end tag of the second-last segment, so the path needs at least two segments.
        Dim sReturn As String = ""
        Dim Pathes() As s_Path = XmlGetPath(Path)
        Dim txtReader As System.IO.TextReader = New System.IO.StringReader(sXML)
        Dim XMLReader As System.Xml.XmlReader = New System.Xml.XmlTextReader(txtReader)
        With XMLReader
            ' The reader now sits on the element named by the full path, including its index, and
            ' the attribute scan below starts there.
            If XmlGotoElement(XMLReader, Pathes) Then
                Do
                    Dim Found As Boolean = False
                    Dim GotValue As Boolean = False
                    Dim str As String = ""
                    If .AttributeCount > 0 Then
                        Dim i As Integer = 0
                        ' Visits every attribute; a WhereAttribute with another value leaves this
                        ' attribute loop at once, since that element cannot match.
                        Do While .MoveToNextAttribute
                            Select Case .Name
                                Case WhereAttribute
                                    Found = True
                                    If .Value = WhereValue Then
                                        GotValue = True
                                    Else
                                        Exit Do
                                    End If
                                Case ReturnAttribute
                                    str = .Value
                            End Select
                        Loop
                    End If
                    ' Found without GotValue means the element has the attribute but not the
                    ' wanted value; an element without it at all also moves on, and the end of
                    ' input stops the search.
                    If Found Then
                        If GotValue Then
                            sReturn = str
                            Exit Do
                        Else
                            GoTo NextNode
                        End If
                    ElseIf .EOF Then
                        Exit Do
                    Else
                        GoTo NextNode
                    End If
                    ' Moves forward to the next element named like the last path segment, ignoring
                    ' case; the end tag of the second-last segment ends the whole search. For A\B
                    ' with id x wanted, given A containing B id="y" v="1" then B id="x" v="2", the
                    ' first B is passed over here and ReturnAttribute v gives "2".
                    Do
                        Select Case .NodeType
                            Case System.Xml.XmlNodeType.Element
                                If UCase(.Name) <> UCase(Pathes(Pathes.Length - 1).Element) Then
                                    GoTo NextNode
                                Else
                                    Exit Do
                                End If
                            Case System.Xml.XmlNodeType.EndElement
                                If UCase(.Name) = UCase(Pathes(Pathes.Length - 2).Element) Then
                                    GoTo Done
                                Else
                                    GoTo NextNode
                                End If
                        End Select
' Every GoTo NextNode reads one more node, so the loop ends by itself at the end of the input.
NextNode:
                    Loop While .Read()
                Loop
            End If
' Both readers are closed on every path out, including when XmlGotoElement finds nothing.
Done:
            .Close()
            txtReader.Close()
        End With
        Return sReturn
    End Function

    Public Function XmlCheckNoCommentsAfterElementStart(ByRef sXML As String, ByRef Path As String) As Boolean
        Dim Pathes() As s_Path = XmlGetPath(Path)
        Dim txtReader As System.IO.TextReader = New System.IO.StringReader(sXML)
        Dim XMLReader As System.Xml.XmlReader = New System.Xml.XmlTextReader(txtReader)
        Dim Found As Boolean = False
        With XMLReader
            ' After the element start the reader runs to the end of the input, past the element's
            ' own end tag. Any comment there gives False; a path that is not found gives True.
            If XmlGotoElement(XMLReader, Pathes) Then
                Do
                    Select Case .NodeType
                        Case System.Xml.XmlNodeType.Comment
                            Found = True
                            Exit Do
                    End Select
                Loop While .Read()
            End If
            .Close()
            txtReader.Close()
        End With
        Return Not Found
    End Function

    Public Function XmlGetAttributes(ByRef sXML As String, ByRef Path As String, ByVal ReturnAttribute As String) As String()
        Dim sReturn() As String = {}
        Dim Pathes() As s_Path = XmlGetPath(Path)
        Dim txtReader As System.IO.TextReader = New System.IO.StringReader(sXML)
        Dim XMLReader As System.Xml.XmlReader = New System.Xml.XmlTextReader(txtReader)
        With XMLReader
            ' Returns attribute names, not values, whose start matches ReturnAttribute ignoring
            ' case; "xmlns" on an element with xmlns and xmlns:xsi gives both names.
            If XmlGotoElement(XMLReader, Pathes) Then
                If .AttributeCount > 0 Then
                    Do While .MoveToNextAttribute
                        If InStr(UCase(.Name), UCase(ReturnAttribute)) = 1 Then
                            ' Grows by one slot per matching name; no match or no element leaves
                            ' the empty array.
                            ReDim Preserve sReturn(sReturn.Length)
                            sReturn(sReturn.Length - 1) = .Name
                        End If
                    Loop
                End If
            End If
            .Close()
            txtReader.Close()
        End With
        Return sReturn
    End Function

    Public Function XmlGetAttribute(ByRef sXML As String, ByRef Path As String, ByVal ReturnAttribute As String) As String
        Dim sReturn As String = ""
        Dim Pathes() As s_Path = XmlGetPath(Path)
        Dim txtReader As System.IO.TextReader = New System.IO.StringReader(sXML)
        Dim XMLReader As System.Xml.XmlReader = New System.Xml.XmlTextReader(txtReader)
        With XMLReader
            If XmlGotoElement(XMLReader, Pathes) Then
                ' An empty ReturnAttribute asks for the element's text; ReadElementString throws
                ' on an element that has child elements.
                If ReturnAttribute = "" Then
                    sReturn = .ReadElementString
                Else
                    If .AttributeCount > 0 Then
                        Do While .MoveToNextAttribute
                            ' Only the first attribute whose name starts with the prefix counts,
                            ' and its name, not its value, is returned.
                            If InStr(UCase(.Name), UCase(ReturnAttribute)) = 1 Then
                                sReturn = .Name
                                Exit Do
                            End If
                        Loop
                    End If
                End If
            End If
            .Close()
            txtReader.Close()
        End With
        Return sReturn
    End Function

    Public Function XmlGetRootElement(ByRef sXML As String) As String
        Dim txtReader As System.IO.TextReader = New System.IO.StringReader(sXML)
        Dim XMLReader As System.Xml.XmlReader = New System.Xml.XmlTextReader(txtReader)
        With XMLReader
            Try
                ' The first Element node is the root; declarations, comments and whitespace before
                ' it are skipped. A parse error or a text without elements gives "".
                Do While .Read
                    Select Case .NodeType
                        Case System.Xml.XmlNodeType.Element
                            Return .Name
                    End Select
                Loop
            Catch
                Return ""
            End Try
        End With
        Return ""
    End Function

    Public Function XmlGetElementString(ByRef sXML As String, ByVal Path As String) As String
        Dim txtReader As System.IO.TextReader = New System.IO.StringReader(sXML)
        Dim XMLReader As System.Xml.XmlReader = New System.Xml.XmlTextReader(txtReader)
        Dim Pathes() As s_Path = XmlGetPath(Path)
        If XmlGotoElement(XMLReader, Pathes) = False Then Return ""
        ' ReadOuterXml returns the element with its markup and all children.
        Dim sReturn As String = XMLReader.ReadOuterXml
        Return sReturn
    End Function

    '---clsXML
    Private Function XmlGotoElement(ByRef XMLReader As System.Xml.XmlReader, ByVal Pathes() As s_Path) As Boolean
        Dim Found As Boolean = False
        With XMLReader
            If IsNothing(Pathes) = False Then
                ' Depth of the element matched for the previous segment; -1 before the first one.
                Dim Depth As Integer = -1
                For i As Integer = 0 To Pathes.Length - 1
                    Dim FoundMyElement As Boolean = False
                    Dim SkipRead As Boolean = False
                    Do
                        ' SkipRead is set after a wrong-named element, so the next step jumps
                        ' across siblings instead of into that element's children.
                        If Not SkipRead Then
                            Try
                                If .Read() = False Then Return False
                            Catch
                                Return False
                            End Try
                        Else
                            Try
                                If .ReadToNextSibling(Pathes(i).Element) = False Then
                                    Return False
                                End If
                            Catch ex As Exception
                                Return False
                            End Try
                            SkipRead = False
                        End If

                        Select Case .NodeType
                            Case System.Xml.XmlNodeType.Element
                                If .Name = Pathes(i).Element Then
                                    ' Same depth as the previous match means this element is that
                                    ' element's sibling, not its child, so the path cannot
                                    ' continue.
                                    If Depth = .Depth Then
                                        Return False
                                    Else
                                        ' Index n advances n more siblings with the same name;
                                        ' "Unit(2)" lands on the third Unit under its parent.
                                        If Pathes(i).Index > 0 Then
                                            For k As Integer = 1 To Pathes(i).Index
                                                Dim b As Boolean = .ReadToNextSibling(Pathes(i).Element)
                                                If b = False Then
                                                    Return False
                                                End If
                                            Next
                                        End If
                                    End If
                                    Depth = .Depth
                                    FoundMyElement = True
                                    Exit Do
                                Else
                                    SkipRead = True
                                End If
                            ' An end tag before a match means the current parent holds no such
                            ' element.
                            Case System.Xml.XmlNodeType.EndElement
                                Return False
                        End Select
                    Loop
                    If FoundMyElement = False Then Return False
                Next
            Else
                ' A Nothing path, which an empty path string produces, just moves to the first
                ' node and counts as found.
                .Read()
                Return True
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Splits on backslashes into segments; "A\Text(3)" gives A with index 0 and Text with index 3.
    ''' Val stops at the closing bracket, and a segment without one has index 0.
    ''' </summary>
    Private Function XmlGetPath(ByVal Path As String) As s_Path()
        Dim Pathes() As s_Path = Nothing
        Do While Path <> ""
            If IsNothing(Pathes) Then
                ReDim Pathes(0)
            Else
                ReDim Preserve Pathes(Pathes.Length)
            End If
            Dim s As String
            If InStr(Path, "\") > 0 Then
                s = Left(Path, InStr(Path, "\") - 1)
            Else
                s = Path
            End If
            If InStr(s, "(") > 0 Then
                Pathes(Pathes.Length - 1).Element = Left(s, InStr(s, "(") - 1)
                Pathes(Pathes.Length - 1).Index = Val(Mid(s, InStr(s, "(") + 1, s.Length))
            Else
                Pathes(Pathes.Length - 1).Element = s
                Pathes(Pathes.Length - 1).Index = 0
            End If
            If InStr(Path, "\") > 0 Then
                Path = Mid(Path, InStr(Path, "\") + 1, Path.Length)
            Else
                Path = ""
            End If
        Loop
        Return Pathes
    End Function
    ''' <summary>
    ''' Element name and the zero-based position among same-named siblings under one parent.
    ''' </summary>
    Private Structure s_Path
        Dim Element As String
        Dim Index As Integer
    End Structure
    '---clsXML
    Public Sub WriteElementWithValue(ByRef x As System.Xml.XmlTextWriter, ByVal Element As String, ByVal Value As Object)
        x.WriteStartElement(Element)
        x.WriteValue(Value)
        x.WriteEndElement()
    End Sub
    '---clsXML
    Public Sub WriteElementWithTextRef(ByRef x As System.Xml.XmlTextWriter, ByVal Element As String, ByVal value As clsIODD.s_TextRef)
        x.WriteStartElement(Element)
        x.WriteAttributeString("textId", value.textId)
        x.WriteEndElement()
    End Sub
    '---clsXML
    Public Sub WriteElementWithMenuId(ByRef x As System.Xml.XmlTextWriter, ByVal Element As String, ByVal value As Object)
        x.WriteStartElement(Element)
        x.WriteAttributeString("menuId", value.ToString)
        x.WriteEndElement()
    End Sub
    '---clsXML
    Public Sub WriteElementWithName(ByRef x As System.Xml.XmlTextWriter, ByVal Element As String, ByVal value As Object)
        x.WriteStartElement(Element)
        x.WriteAttributeString("name", value.ToString)
        x.WriteEndElement()
    End Sub
    '---clsXML
    Public Function DateToXMLDate(ByVal D As Date) As String
        Return D.Year & "-" & Right("0" & D.Month, 2) & "-" & Right("0" & D.Day, 2)
    End Function
    '---clsXML
    Public Function StrToBool(ByVal s As String, ByVal DefaultValue As Boolean) As Boolean
        Select Case UCase(s)
            Case "TRUE"
                Return True
            Case "FALSE"
                Return False
            Case Else
                Return DefaultValue
        End Select
    End Function

    '---XML
    Public Function GetNameSpaceIODD(ByRef XMLstr As String) As String
        'IODevice, ExternalTextDocument, IODDStandardDefinitions, IODDStandardUnitDefinitions
        Dim str, sNameSpace As String

        str = "IODevice"
        sNameSpace = GetNameSpaceIODD1(str, XMLstr)
        If sNameSpace <> "" Then Return sNameSpace

        str = "ExternalTextDocument"
        sNameSpace = GetNameSpaceIODD1(str, XMLstr)
        If sNameSpace <> "" Then Return sNameSpace

        str = "IODDStandardDefinitions"
        sNameSpace = GetNameSpaceIODD1(str, XMLstr)
        If sNameSpace <> "" Then Return sNameSpace

        str = "IODDStandardUnitDefinitions"
        sNameSpace = GetNameSpaceIODD1(str, XMLstr)
        If sNameSpace <> "" Then Return sNameSpace

        Return ""
    End Function

    '---XML
    Public Function GetNameSpaceIODD1(ByVal Path As String, ByRef XMLstr As String) As String
        Dim s As String

        s = XmlGetValue(XMLstr, Path, "xmlns")
        If s = "http://www.io-link.com/IODD/2008/03" Then Return "http://www.io-link.com/IODD/2008/03"
        If s = "http://www.io-link.com/IODD/2009/11" Then Return "http://www.io-link.com/IODD/2009/11"
        If s = "http://www.io-link.com/IODD/2010/10" Then Return "http://www.io-link.com/IODD/2010/10"

        Return ""
    End Function

    '---XML
    'returns: Line no, column and text like this "line 10 column 20: " or "" if not found
    'XMLpath: e.g. //iodd:ProcessData/@id  -> use @ before the FindAttr
    'WhereAttr: used if multiple instances for XMLpath exists and need to find a certain one -> // not allowed!
    ' WhereAttrValue: the attribute value which is searched for
    'FindAttr: is the attribute for which the position is returned.
    '          If FindAttr is not found then the returned position is the start of referred element
    Public Function GLC(ByRef XMLstr As String, ByVal XMLpath As String, Optional ByVal WhereAttr As String = "", _
                        Optional ByVal WhereAttrValue As String = "", Optional ByVal FindAttr As String = "") As String

        Dim sMsg As String
        Dim sSearch, LcText As String
        ' The namespace found here is bound to "iodd" below, so path steps written as iodd:Name
        ' match elements in that namespace.
        sSearch = GetNameSpaceIODD(XMLstr)
        Dim LineNr, ColumnNr As Integer

        Dim txtReader As System.IO.TextReader = New System.IO.StringReader(XMLstr)
        Dim XPathdoc As New System.Xml.XPath.XPathDocument(txtReader)

        'Get navigator for document.
        Dim XPathNav As System.Xml.XPath.XPathNavigator = XPathdoc.CreateNavigator
        Dim XPathNodeIterator As System.Xml.XPath.XPathNodeIterator

        'Prepare the navigator with the XML Namespace you will be using in your XPath query expression.
        Dim XMLNamespaceMngr As System.Xml.XmlNamespaceManager = New System.Xml.XmlNamespaceManager(New System.Xml.NameTable())
        XMLNamespaceMngr.AddNamespace("iodd", sSearch)

        Try
            ' An XPath expression that cannot be compiled returns the no-line message without
            ' searching.
            XPathNodeIterator = XPathNav.Select(XMLpath, XMLNamespaceMngr)
        Catch ex As Exception
            sMsg = "no line info : "
            GoTo Leave
        End Try

        LineNr = 0
        ColumnNr = 0
        Dim Found As Boolean = False

        Dim li As System.Xml.IXmlLineInfo
        ' Takes the first node that has line info and passes the WhereAttr test; nodes without
        ' line info are skipped.
        Do While XPathNodeIterator.MoveNext()
            'find XML elem in the IODD
            li = XPathNodeIterator.Current
            If li.HasLineInfo Then
                ' Set for every node with line info, even one that then fails the WhereAttr test,
                ' so without a match the message carries the last such node's position.
                LineNr = li.LineNumber
                ColumnNr = li.LinePosition

                If WhereAttr <> "" Then
                    'find also the attribute WhereAttr = WhereAttrValue
                    ' A WhereAttr that is no attribute name (e.g. ">#") matches nothing.
                    Dim WhereNode As System.Xml.XPath.XPathNavigator = Nothing
                    Try
                        WhereNode = XPathNodeIterator.Current.SelectSingleNode("@" & WhereAttr)
                    Catch ex As System.Xml.XPath.XPathException
                    End Try
                    If IsNothing(WhereNode) = False Then
                        If WhereNode.Value = WhereAttrValue Then
                            Found = True
                            Exit Do
                        End If
                    End If
                Else
                    Found = True
                    Exit Do
                End If
            End If
        Loop

        If Found Then
            If FindAttr <> "" Then
                'find the given attribute in the XML element
                ColumnNr += InStr(XPathNodeIterator.Current.OuterXml, FindAttr & "=") + FindAttr.Length + 1
            Else
                'find the first attribute in the XML element
                ColumnNr += InStr(XPathNodeIterator.Current.OuterXml, " ") + 1
            End If
        End If

        ' LineNr stays 0 only when no selected node had line info.
        If LineNr = 0 Then
            sMsg = "no line info : "
        Else
            sMsg = "line " & LineNr & " column " & ColumnNr & " : "
        End If

Leave:
        Return sMsg
    End Function


    '---XML   
    'XMLpath //iodd:Document/@id -> use @ before the FindAttr and the path must start with //
    'WhereAttr: used if multiple instances for XMLpath exists and need to find a certain one -> // not allowed!
    'WhereAttrValue: the attribute value which is searched for
    'FindAttr: is the attribute for which the value is returned.
    Public Function GetAttributeValue(ByRef XMLstr As String, ByVal XMLpath As String, ByVal WhereAttr As String, _
                                      ByVal WhereAttrValue As String, ByVal FindAttr As String) As String

        Dim sSearch As String
        sSearch = GetNameSpaceIODD(XMLstr)

        Dim txtReader As System.IO.TextReader = New System.IO.StringReader(XMLstr)
        Dim XPathdoc As New System.Xml.XPath.XPathDocument(txtReader)


        'Get navigator for document.
        Dim XPathNav As System.Xml.XPath.XPathNavigator = XPathdoc.CreateNavigator
        Dim XPathNodeIterator As System.Xml.XPath.XPathNodeIterator

        'Prepare the navigator with the XML Namespace you will be using in your XPath query expression.
        Dim XMLNamespaceMngr As System.Xml.XmlNamespaceManager = New System.Xml.XmlNamespaceManager(New System.Xml.NameTable())
        XMLNamespaceMngr.AddNamespace("iodd", sSearch)

        ' Unlike GLC there is no catch here, so an invalid XPath expression throws to the caller.
        XPathNodeIterator = XPathNav.Select(XMLpath, XMLNamespaceMngr)

        Dim Found As Boolean = False
        ' A node without WhereAttr is passed over. A matched node without FindAttr gives "".
        Do While XPathNodeIterator.MoveNext()
            'find XML elem in the IODD        
            If WhereAttr <> "" Then
                'find also the attribute WhereAttr = WhereAttrValue
                If IsNothing(XPathNodeIterator.Current.SelectSingleNode("@" & WhereAttr)) = False AndAlso XPathNodeIterator.Current.SelectSingleNode("@" & WhereAttr).Value = WhereAttrValue Then
                    Found = True
                    Exit Do
                End If
            Else
                Found = True
                Exit Do
            End If
        Loop

        ' The parts group as (Found And FindAttr is not empty) AndAlso the attribute exists, so
        ' Current is read only once a node matched.
        If Found And FindAttr = "" = False AndAlso IsNothing(XPathNodeIterator.Current.SelectSingleNode("@" & FindAttr)) = False Then
            'find the given attribute in the XML element
            Return XPathNodeIterator.Current.SelectSingleNode("@" & FindAttr).Value
        End If

        Return ""
    End Function

    '---XML
    Public Function XMLTrim(ByVal Value As String) As String
        Dim GotIt As Boolean = True
        Do While GotIt And Value <> ""
            GotIt = False
            Value = Trim(Value)
            ' Checked after every step, since indexing Value(0) on an empty string would throw.
            If Value = "" Then Exit Do
            Select Case Value(0)
                Case Chr(13), Chr(10), Chr(9), Chr(8)
                    Value = Mid(Value, 2)
                    GotIt = True
            End Select
            If Value = "" Then Exit Do
            Select Case Value(Value.Length - 1)
                Case Chr(13), Chr(10), Chr(9), Chr(8)
                    Value = Mid(Value, 1, Value.Length - 1)
                    GotIt = True
            End Select
        Loop
        Return Value
    End Function

End Class
