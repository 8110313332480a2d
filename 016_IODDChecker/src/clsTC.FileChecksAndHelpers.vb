' Helper routines and base-module test cases that check an IODD file, its language file and the
' images it links. The three filename and parent tests take the shared test data D by reference
' and read the file name and XML text from it. They return a clsTestCases.sResult whose myErrors
' count and myErrorsMsg text carry the outcome, and IODDisOK also writes the derived parent file
' name back into D.FileNameParent. The filename tests parse a date from the end of the name and
' compare it with the DocumentInfo releaseDate. LinkedFilesConventions walks the image attributes
' and passes each one to CheckImage, collecting all errors in one result. The private helpers
' compute data-type bit lengths, normalize boolean strings, detect ISDU use from variable indexes
' and compare numeric strings by xsi:type.
Imports System.Xml

Partial Public Class clsTC
#Region "library and variables"
#End Region

#Region "private methods, helper functions"
    ''' <summary>
    ''' Get bit length of simpleDataType
    ''' </summary>
    ''' <param name="xsitype"></param>
    ''' <param name="bitLength"></param>
    ''' <param name="fixedLength"></param>
    ''' <remarks>
    ''' </remarks>
    Private Function GetSimpleDataTypeBitlength(
                                ByVal xsitype As String, _
                                ByVal bitLength As Integer, _
                                ByVal fixedLength As Integer _
                            ) As Integer
        ' Only the integer types use bitLength and only the string types use fixedLength, so
        ' StringT with fixedLength 4 gives 32. Any type name not listed gives 0, and the match is
        ' case-sensitive.
        Select Case xsitype
            Case "BooleanT"
                GetSimpleDataTypeBitlength = 1
            Case "IntegerT", "UIntegerT"
                GetSimpleDataTypeBitlength = bitLength
            Case "Float32T"
                GetSimpleDataTypeBitlength = 32
            Case "TimeSpanT", "TimeT"
                GetSimpleDataTypeBitlength = 64
            Case "OctetStringT", "StringT"
                GetSimpleDataTypeBitlength = fixedLength * 8
            Case Else
                GetSimpleDataTypeBitlength = 0
        End Select
    End Function
    ''' <summary>
    ''' returns a normalized boolean value:
    ''' "0" or "1"
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <returns>Boolean value "0" of "1" - not ercognized: Value</returns>
    Private Function GetNormalizedBooleanValue( _
                            ByVal Value As String _
                        ) As String
        ' The function starts from the input, so any other spelling such as "True" or "yes" comes
        ' back unchanged, because Select Case compares case-sensitively.
        GetNormalizedBooleanValue = Value
        Select Case Value
            Case "true", "1"
                GetNormalizedBooleanValue = "1"
            Case "false", "0"
                GetNormalizedBooleanValue = "0"
        End Select
    End Function
    ''' <summary>
    ''' Returns true if ISDU is implemented, otherwise false
    ''' </summary>
    ''' <param name="D"></param>
    ''' <returns> True if ISDU is implemented, otherwise false</returns>
    Private Function CheckISDU(ByRef D As clsTestCases.s_GD) As Boolean
        ' The result stays False when both collections are Nothing or empty. The loops do not stop
        ' early, so a True set by any entry is kept.
        CheckISDU = False
        ' Check non-standard variables if ISDU implemented
        Dim variable As clsIODD.s_Variable
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For Each variable In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                ' An index above 1 counts as ISDU use.
                If variable.index > 1 Then CheckISDU = True
            Next
        End If
        Dim v As clsIODD.s_StdVariableRef
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
            For Each v In D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
                ' Standard variable references carry only an id, so the index is looked up in the
                ' standard definitions held in D.IODStdDef.
                If D.IODStdDef.GetStdVariable(v.id).index > 1 Then CheckISDU = True
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns Value1>=value2
    ''' </summary>
    ''' <param name="Value1">1st value</param>
    ''' <param name="value2">2nd value</param>
    ''' <param name="xsitype">xsi:type</param>
    ''' <returns></returns>
    Private Function CompGtEq(ByVal Value1 As String, ByVal value2 As String, ByVal xsitype As String) As Boolean
        ' Any xsi:type other than the three handled here falls through and returns the default
        ' False.
        Select Case xsitype
            Case "IntegerT"
                ' A dot or comma anywhere rejects the value, so "1.0" and "1,000" both give False
                ' instead of being parsed.
                If InStr(Value1, ".") > 0 Or InStr(Value1, ",") > 0 Then
                    CompGtEq = False
                    Exit Function
                End If
                If InStr(value2, ".") > 0 Or InStr(value2, ",") > 0 Then
                    CompGtEq = False
                    Exit Function
                End If
                If Not (IsNumeric(Value1) And IsNumeric(value2)) Then CompGtEq = False : Exit Function
                ' This catches strings that look integral but still hold fractions. "1e-1" passes
                ' IsNumeric and has no dot, but CDbl gives 0.1, so Mod 1 is nonzero and the result
                ' is False. "2e3" passes as 2000.
                If (CDbl(Value1) Mod 1) <> 0 Or (CDbl(value2) Mod 1) <> 0 Then
                    CompGtEq = False
                    Exit Function
                End If
                On Error Resume Next  ' out of range gives error -> result stays False
                CompGtEq = CLng(Value1) >= CLng(value2)
            ' The screening is the same as for IntegerT. A negative value such as "-5" passes
            ' these checks but overflows CULng, so the result stays False.
            Case "UIntegerT"
                If InStr(Value1, ".") > 0 Or InStr(Value1, ",") > 0 Then
                    CompGtEq = False
                    Exit Function
                End If
                If InStr(value2, ".") > 0 Or InStr(value2, ",") > 0 Then
                    CompGtEq = False
                    Exit Function
                End If
                If Not (IsNumeric(Value1) And IsNumeric(value2)) Then CompGtEq = False : Exit Function
                If (CDbl(Value1) Mod 1) <> 0 Or (CDbl(value2) Mod 1) <> 0 Then
                    CompGtEq = False
                    Exit Function
                End If
                On Error Resume Next  ' out of range gives error -> result stays False
                CompGtEq = CULng(Value1) >= CULng(value2)
            ' Special values are matched after trimming and upper-casing, so " inf " counts as
            ' INF. NaN on either side gives False and +INF on the left is at least anything. -INF
            ' on the left is at least only -INF, and -INF on the right is exceeded or matched by
            ' everything. +INF on the right is reached only with a finite or -INF left side, so it
            ' gives False.
            Case "Float32T"
                If UCase(Trim(Value1)) = "NAN" Then CompGtEq = False : Exit Function
                If UCase(Trim(value2)) = "NAN" Then CompGtEq = False : Exit Function
                If UCase(Trim(Value1)) = "INF" Then CompGtEq = True : Exit Function
                If UCase(Trim(Value1)) = "-INF" Then CompGtEq = (UCase(Trim(value2)) = "-INF") : Exit Function
                If UCase(Trim(value2)) = "-INF" Then CompGtEq = True : Exit Function
                If UCase(Trim(value2)) = "INF" Then CompGtEq = (UCase(Trim(Value1)) = "INF") : Exit Function
                If Not (IsNumeric(Value1) And IsNumeric(value2)) Then CompGtEq = False : Exit Function
                ' XmlConvert parses the XML number format, which does not depend on the current
                ' culture.
                CompGtEq = XmlConvert.ToDouble(Value1) >= XmlConvert.ToDouble(value2)
        End Select
    End Function
    ''' <summary>
    ''' Return Value1&lt;=value2
    ''' </summary>
    ''' <param name="Value1">1st value</param>
    ''' <param name="value2">2nd value</param>
    ''' <param name="xsitype">xsi:type</param>
    ''' <returns></returns>
    Private Function CompLtEq(ByVal Value1 As String, ByVal value2 As String, ByVal xsitype As String) As Boolean
        ' This mirrors CompGtEq with the comparison reversed. The screening rules and the False
        ' default for unknown types are identical.
        Select Case xsitype
            Case "IntegerT"
                If InStr(Value1, ".") > 0 Or InStr(Value1, ",") > 0 Then
                    CompLtEq = False
                    Exit Function
                End If
                If InStr(value2, ".") > 0 Or InStr(value2, ",") > 0 Then
                    CompLtEq = False
                    Exit Function
                End If
                If Not (IsNumeric(Value1) And IsNumeric(value2)) Then CompLtEq = False : Exit Function
                If (CDbl(Value1) Mod 1) <> 0 Or (CDbl(value2) Mod 1) <> 0 Then
                    CompLtEq = False
                    Exit Function
                End If
                On Error Resume Next  ' out of range gives error -> result stays False
                CompLtEq = CLng(Value1) <= CLng(value2)
            Case "UIntegerT"
                If InStr(Value1, ".") > 0 Or InStr(Value1, ",") > 0 Then
                    CompLtEq = False
                    Exit Function
                End If
                If InStr(value2, ".") > 0 Or InStr(value2, ",") > 0 Then
                    CompLtEq = False
                    Exit Function
                End If
                If Not (IsNumeric(Value1) And IsNumeric(value2)) Then CompLtEq = False : Exit Function
                If (CDbl(Value1) Mod 1) <> 0 Or (CDbl(value2) Mod 1) <> 0 Then
                    CompLtEq = False
                    Exit Function
                End If
                On Error Resume Next  ' out of range gives error -> result stays False
                CompLtEq = CULng(Value1) <= CULng(value2)
            Case "Float32T"
                ' -INF on the left is at most anything and +INF on the left is at most only +INF.
                ' +INF on the right is at least everything. -INF on the right holds only when the
                ' left side is also -INF, and that case has already returned.
                If UCase(Trim(Value1)) = "NAN" Then CompLtEq = False : Exit Function
                If UCase(Trim(value2)) = "NAN" Then CompLtEq = False : Exit Function
                If UCase(Trim(Value1)) = "INF" Then CompLtEq = (UCase(Trim(value2)) = "INF") : Exit Function
                If UCase(Trim(Value1)) = "-INF" Then CompLtEq = True : Exit Function
                If UCase(Trim(value2)) = "-INF" Then CompLtEq = (UCase(Trim(Value1)) = "-INF") : Exit Function
                If UCase(Trim(value2)) = "INF" Then CompLtEq = True : Exit Function
                If Not (IsNumeric(Value1) And IsNumeric(value2)) Then CompLtEq = False : Exit Function
                CompLtEq = XmlConvert.ToDouble(Value1) <= XmlConvert.ToDouble(value2)
        End Select
    End Function
#End Region

#Region "Base Module"
    ''' <summary>
    ''' Test regarding file name convention of IODD
    ''' </summary>
    ''' <returns></returns>
    Public Function FileNameIODD(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim res As New clsTestCases.sResult
        ' The header is always set. Each failing branch appends a newline, two spaces and a
        ' message, and a passing run appends "ok".
        res.myErrorsMsg = "test case : ""File name convention of IODD"" : "

        'test -IODD1.1
        Dim ok As Boolean = True

        Dim fileName As String = GetFile(D.FileName)

        Dim dt As String = ""
        ' The fixed tail "-YYYYMMDD-IODD1.1.xml" is 21 characters, so the name needs at least one
        ' more character for vendor and device. A name of 21 characters or fewer fails.
        If fileName.Length <= Len("-YYYYMMDD-IODD1.1.xml") Then
            ok = False
        Else
            Dim suffix As String
            suffix = Right(fileName, 12)
            ' The whole 12-character tail is compared case-insensitively, then its first five
            ' characters case-sensitively. So "-iodd1.1.xml" fails while "-IODD1.1.XML" passes.
            If UCase(suffix) <> "-IODD1.1.XML" Or Mid(suffix, 1, 5) <> "-IODD" Then
                ok = False
            Else
                '-YYYYMMDD-IODD1.1.xml
                '         1234567890
                dt = Left(Right(fileName, 20), 8)
                ' The last 20 characters are "YYYYMMDD-IODD1.1.xml", and their first 8 are the
                ' date. Each of those 8 characters must be a digit.
                For j As Integer = 0 To 7
                    If dt(j) < "0" Or dt(j) > "9" Then ok = False : Exit For
                Next
                ' Year 2008–2099, month 1–12 and day 1–31 are plain range checks, so day 31 is
                ' accepted in any month. If a non-digit turned up, the digit loop has already
                ' cleared ok.
                Dim y As Integer = Val(Mid(dt, 1, 4))
                If y < 2008 Or y > 2099 Then ok = False
                Dim m As Integer = Val(Mid(dt, 5, 2))
                If m < 1 Or m > 12 Then ok = False
                Dim t As Integer = Val(Mid(dt, 7, 2))
                If t < 1 Or t > 31 Then ok = False
                If ok Then
                    ' Character 21 from the end must be the dash before the date. Everything ahead
                    ' of it is vendor plus device, for example "V-D" in
                    ' "V-D-YYYYMMDD-IODD1.1.xml".
                    If Left(Right(fileName, 21), 1) <> "-" Then
                        ok = False
                    Else
                        Dim vendorDevice As String = Mid(fileName, 1, fileName.Length - 21)
                        ' At least one dash must separate vendor from device. The character check
                        ' below runs either way.
                        If InStr(vendorDevice, "-") = 0 Then ok = False
                        Dim allowedCharacters As String
                        allowedCharacters = "ABCDEFGHIJKLMNOPQRSTUVWXYZ" & _
                                            "abcdefghijklmnopqrstuvwxyz" & _
                                            "0123456789-_#"
                        ' Only ASCII letters, digits, '-', '_' and '#' are allowed, and the first
                        ' other character fails the test.
                        For j As Integer = 0 To vendorDevice.Length - 1
                            If InStr(allowedCharacters, vendorDevice(j)) = 0 Then
                                ok = False
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        End If


        ' A failed name returns at once with one error, so the release-date comparison runs only
        ' on a well-formed name.
        If Not ok Then
            With res
                .myErrors += 1
                .myErrorsMsg += vbNewLine
                .myErrorsMsg += StrDup(2, " ")
                .myErrorsMsg += "error : IODD filename convention: " + _
                "<VendorName>-<DeviceName>-YYYYMMDD-IODD1.1.xml / " + _
                "special characters : '-','_','#' / 'IODD' as upper case letters"
            End With
            Return res
        End If

        Dim x As String
        Dim docDate As String
        x = "IODevice\DocumentInfo"
        docDate = xlib.XmlGetValue(D.XMLstr, x, "releaseDate")
        ' Taking characters 1–4, 6–7 and 9–10 strips the separators from a YYYY-MM-DD releaseDate.
        ' That leaves 8 digits to compare with the date from the name.
        docDate = Mid(docDate, 1, 4) + Mid(docDate, 6, 2) + Mid(docDate, 9, 2)
        If docDate <> dt Then
            With res
                .myErrors += 1
                .myErrorsMsg += vbNewLine
                .myErrorsMsg += StrDup(2, " ")
                .myErrorsMsg += "error : Date in filename doesn't correspond to releaseDate in IODD"
            End With
            Return res
        End If

        With res
            .myErrorsMsg += "ok"
        End With
        Return res
    End Function

    ''' <summary>
    ''' Test regarding file name convention of IODD languate file
    ''' </summary>
    ''' <returns></returns>
    Public Function FileNameIODDLang(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim res As New clsTestCases.sResult
        res.myErrorsMsg = "test case : ""File name convention of IODD language file"" : "

        Dim x As String
        x = "ExternalTextDocument\Language"
        ' The language code from xml:lang shapes the expected tail, so it is read before any
        ' parsing of the name.
        Dim lang As String = xlib.XmlGetValue(D.XMLstr, x, "xml:lang")

        Dim ok As Boolean = True

        Dim fileName As String = GetFile(D.FileName)

        Dim dt As String = ""
        ' The fixed tail is 22 characters plus the language code, so with "de" the name must
        ' exceed 24 characters.
        If fileName.Length <= Len("-YYYYMMDD-IODD1.1-" & lang & ".xml") Then
            ok = False
        Else
            Dim suffix As String
            ' With "de" the expected tail is "-IODD1.1-DE.XML", which is 15 characters and
            ' compared case-insensitively. A mismatch gets its own message naming the language and
            ' returns at once.
            suffix = "-IODD1.1-" + UCase(lang) + ".XML"
            If UCase(Right(fileName, suffix.Length)) <> suffix Then
                With res
                    .myErrors += 1
                    .myErrorsMsg += vbNewLine
                    .myErrorsMsg += StrDup(2, " ")
                    .myErrorsMsg += "error : Language attribute xml:lang=" & lang & " does not match to filename" & vbNewLine
                    .myErrorsMsg += StrDup(10, " ")
                    .myErrorsMsg += "IODD language file name convention: " + _
                    "<VendorName>-<DeviceName>-YYYYMMDD-IODD1.1-<LANGUAGE>.xml"
                End With
                Return res
            End If
            ' The case-insensitive match above accepts "iodd". This case-sensitive search is what
            ' requires IODD in upper case.
            If InStr(Right(fileName, suffix.Length), "IODD") = 0 Then ok = False
            ' The date is the 8 characters just before the tail. With a 15-character tail they are
            ' characters 16–23 from the end, and the dash must be at 24.
            dt = Left(Right(fileName, suffix.Length + 8), 8)
            For j As Integer = 0 To 7
                If dt(j) < "0" Or dt(j) > "9" Then ok = False : Exit For
            Next
            Dim y As Integer = Val(Mid(dt, 1, 4))
            If y < 2008 Or y > 2099 Then ok = False
            Dim m As Integer = Val(Mid(dt, 5, 2))
            If m < 1 Or m > 12 Then ok = False
            Dim t As Integer = Val(Mid(dt, 7, 2))
            If t < 1 Or t > 31 Then ok = False
            If ok Then
                If Left(Right(fileName, suffix.Length + 9), 1) <> "-" Then
                    ok = False
                Else
                    ' Vendor and device are whatever remains ahead of that dash, and the same dash
                    ' and character rules apply as for the IODD file.
                    Dim vendorDevice As String = Mid(fileName, 1, fileName.Length - suffix.Length - 9)
                    If InStr(vendorDevice, "-") = 0 Then ok = False
                    Dim allowedCharacters As String
                    allowedCharacters = "ABCDEFGHIJKLMNOPQRSTUVWXYZ" & _
                                        "abcdefghijklmnopqrstuvwxyz" & _
                                        "0123456789-_#"
                    For j As Integer = 0 To vendorDevice.Length - 1
                        If InStr(allowedCharacters, vendorDevice(j)) = 0 Then
                            ok = False
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        If Not ok Then
            With res
                .myErrors += 1
                .myErrorsMsg += vbNewLine
                .myErrorsMsg += StrDup(2, " ")
                .myErrorsMsg += "error : IODD language file name convention: " + _
                "<VendorName>-<DeviceName>-YYYYMMDD-IODD1.1-<LANGUAGE>.xml / " + _
                "special characters : '-','_','#' / 'IODD' as upper case letters"
            End With
            Return res
        End If

        Dim docDate As String
        x = "ExternalTextDocument\DocumentInfo"
        docDate = xlib.XmlGetValue(D.XMLstr, x, "releaseDate")
        ' The date comparison runs only when a releaseDate value comes back. Otherwise the name
        ' test alone decides.
        If Not IsNothing(docDate) Then
            docDate = Mid(docDate, 1, 4) + Mid(docDate, 6, 2) + Mid(docDate, 9, 2)
            If docDate <> dt Then
                With res
                    .myErrors += 1
                    .myErrorsMsg += vbNewLine
                    .myErrorsMsg += StrDup(2, " ")
                    .myErrorsMsg += "error: Date in filename doesn't correspond " + _
                                    "to releaseDate in IODD language file"
                End With
                Return res
            End If
        End If

        With res
            .myErrorsMsg += "ok"
        End With
        Return res
    End Function

    ''' <summary>
    ''' Test regarding presence and correctness of IODD and parent files
    ''' </summary>
    ''' <returns></returns>
    Public Function IODDisOK(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim res As New clsTestCases.sResult
        Dim strHeader As String = "test case : ""Check regarding IODD"" : "

        ' D.FileName is a language file. Cutting at its last dash before the extension gives the
        ' parent name. "V-D-20230115-IODD1.1-de.xml" becomes "V-D-20230115-IODD1.1.xml".
        Dim requiredParentFile As String = GetFile(D.FileName)   ' <VENDOR...><DEVICE>-<DATE>-iodd1.1.xml

        ' get parent file name
        For jj As Integer = requiredParentFile.Length - 4 To 1 Step -1
            ' The scan starts just before the ".xml" extension and walks backwards, so the first
            ' dash it finds is the one before the language code. If there is no dash, the name
            ' stays unchanged and the file itself is looked up.
            If Mid(requiredParentFile, jj, 1) = "-" Then
                ' The extension is kept as the language file writes it.
                requiredParentFile = Mid(requiredParentFile, 1, jj - 1) + Mid(requiredParentFile, requiredParentFile.Length - 3)
                Exit For
            End If
        Next

        ' Dir returns an empty string when nothing matches. The parent is looked for only in the
        ' language file's own folder.
        Dim x As String = Dir(GetPathWithSlash(D.FileName) + requiredParentFile)

        ' A missing parent sets noContinue on the result along with the error and the message.
        If x = "" Then  'test if IODD is there
            res.myErrors += 1
            res.myErrorsMsg = strHeader + "error : file not found"
            res.noContinue = True
            Return res
        Else
            res.myErrorsMsg = strHeader + "ok"
        End If

        ' test reading of IODD
        If res.myErrors = 0 Then
            ' D is passed ByRef, so the parent name stored here is visible to the caller after
            ' return.
            D.FileNameParent = requiredParentFile
            Return res
        Else
            D.FileNameParent = ""
            res.noContinue = True
            Return res
        End If
    End Function

    ''' <summary>
    ''' test regarding linked files
    ''' </summary>
    ''' <returns></returns>
    Public Function LinkedFilesConventions(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim strHeader As String = "test case : ""File name convention and format of linked files"" : "

        Dim x As String = ""

        ' One result collects errors from every CheckImage call, so later images are still checked
        ' after one fails.
        Dim res As New clsTestCases.sResult

        x = "IODevice\ProfileBody\DeviceIdentity"
        ' An empty name attribute means no logo is referenced and the check is skipped. The same
        ' holds for each symbol and icon below.
        Dim name As String = xlib.XmlGetValue(D.XMLstr, x + "\VendorLogo", "name")
        If name <> "" Then
            Dim path As String = xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceIdentity/iodd:VendorLogo", _
                                ">#", "", "name")
            ' Each image kind passes its own expected name suffix: "-logo.png" here, and
            ' "-pic.png", "-icon.png" and "-con-pic.png" below. The numeric arguments differ per
            ' kind.
            CheckImage(res, D.FileName, name, "-logo.png", 90, 160, 1, path)
        End If

        x = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant"
        Dim n As Integer = xlib.XmlGetNumberOfElements(D.XMLstr, x)
        For i As Integer = 0 To n - 1
            ' XmlGetValue paths count elements from 0, while the XPath given to GLC counts from 1.
            ' That is why the same element uses i here and i + 1 below.
            x = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant(" + _
                CStr(i) + ")"
            Dim deviceSymbol As String = xlib.XmlGetValue(D.XMLstr, x, "deviceSymbol")
            If deviceSymbol <> "" Then
                Dim path As String = xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceIdentity/iodd:DeviceVariantCollection/iodd:DeviceVariant[" + CStr(i + 1) + "]", _
                                ">#", "", "deviceSymbol")
                CheckImage(res, D.FileName, deviceSymbol, "-pic.png", 160, 160, 2, path)
            End If
            Dim deviceIcon As String = xlib.XmlGetValue(D.XMLstr, x, "deviceIcon")
            If deviceIcon <> "" Then
                Dim path As String = xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceIdentity/iodd:DeviceVariantCollection/iodd:DeviceVariant[" + CStr(i + 1) + "]", _
                               ">#", "", "deviceIcon")
                CheckImage(res, D.FileName, deviceIcon, "-icon.png", 48, 48, 1, path)
            End If
        Next

        x = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer\Connection"
        n = xlib.XmlGetNumberOfElements(D.XMLstr, x)
        ' Connections are walked the same way as device variants, with one symbol attribute each.
        For i As Integer = 0 To n - 1
            x = "IODevice\CommNetworkProfile\TransportLayers\PhysicalLayer\Connection(" + _
                CStr(i) + ")"
            Dim connectionSymbol As String = xlib.XmlGetValue(D.XMLstr, x, "connectionSymbol")
            If connectionSymbol <> "" Then
                Dim path As String = xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:CommNetworkProfile/iodd:TransportLayers/iodd:PhysicalLayer/iodd:Connection[" + CStr(i + 1) + "]", _
                               ">#", "", "connectionSymbol")
                CheckImage(res, D.FileName, connectionSymbol, "-con-pic.png", 160, 160, 2, path)
            End If
        Next

        If res.myErrors > 0 Then
            ' When errors were counted, any text already in res.myErrorsMsg follows the header and
            ' summary. With no errors, that text is replaced by "ok".
            res.myErrorsMsg = strHeader + "errors occured" + res.myErrorsMsg
        Else
            res.myErrorsMsg = strHeader + "ok"
        End If
        Return res
    End Function

#End Region

End Class
