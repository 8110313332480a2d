' Validates a text value entered for an IODD variable against that variable's datatype
' description. It checks the value's written form for its xsitype, then the permitted SingleValue
' entries and ValueRange intervals. When the variable declares neither, it falls back to limits
' implied by the datatype itself, such as bit length, fixed length, and date or duration formats.
' CheckValueInRange is the combined check, and CheckIsSingleValue only tests membership in the
' SingleValue list. CheckValueInDatatypeRange holds the per-type limits and recurses into an
' array's element datatype, with TestTimeT supplying exact date-format parsing.
Imports System.Math
Imports System.Xml
Imports System.Globalization

Partial Public Class clsTC

#Region "Check Value in Range"
    ''' <summary>
    ''' Returns True when buttonValue suits the variable looked up by variableId and subindex. It
    ''' first rejects values whose written form does not fit the datatype, then accepts on the first
    ''' matching SingleValue or range. Only when the datatype lists neither does it defer to
    ''' CheckValueInDatatypeRange, so a declared list or range that nothing matches means False.
    ''' </summary>
    Private Function CheckValueInRange(ByRef D As clsTestCases.s_GD, ByVal variableId As String, ByVal subindex As Byte, ByVal buttonValue As String, ByVal IsCondition As Boolean) As Boolean
        Dim VU As clsIODD.s_VariableU = GetVariableUFromRef(D, variableId, subindex)
        Dim tmpFloat As Single ' used to check if string can be converted to valid type
        Select Case VU.Datatype.xsitype
            Case "BooleanT"
                ' Only these four exact spellings pass; no Trim is applied, so ' 1' with a space
                ' fails here.
                If Not (buttonValue = "true" Or buttonValue = "false" Or buttonValue = "0" Or buttonValue = "1") Then
                    Return False
                End If
            Case "StringT", "OctetStringT", "TimeT", "TimeSpanT" ' string
                ' any string is allowed!
            Case "UIntegerT" ' digit no sign
                ' A value must read as a number, must not be negative by Val, and may contain
                ' neither '.' nor ','. For example '12' passes, '-3' fails the sign test, and
                ' '1.0' and '1,0' fail the separator tests. '-0' passes here because Val gives 0;
                ' the SingleValue and datatype-range checks reject it separately.
                If Not IsNumeric(buttonValue) Then
                    Return False
                End If
                If Val(Trim(buttonValue)) < 0 Then
                    Return False
                End If
                If InStr(buttonValue, ".") > 0 Then
                    Return False
                End If
                If InStr(buttonValue, ",") > 0 Then
                    Return False
                End If
            ' Same as UIntegerT without the sign test, so '-5' passes while the separator tests
            ' keep fractions out.
            Case "IntegerT" ' digit plus sign
                If Not IsNumeric(buttonValue) Then
                    Return False
                End If
                If InStr(buttonValue, ".") > 0 Then
                    Return False
                End If
                If InStr(buttonValue, ",") > 0 Then
                    Return False
                End If
            ' XmlConvert.ToSingle throws on anything not in XML Schema float form, so the
            ' exception is the rejection. Besides ordinary numbers it also accepts INF, -INF and
            ' NaN, which the later steps handle; the parsed value itself is not used.
            Case "Float32T"
                Try
                    tmpFloat = XmlConvert.ToSingle(buttonValue)
                Catch ex As Exception
                    Return False
                End Try
            ' Arrays are checked by the element datatype's written-form rules. An element type not
            ' listed in the inner Select falls through without being rejected.
            Case "ArrayT"
                Select Case VU.Datatype.SimpleDatatype.xsitype
                    Case "BooleanT"
                        If Not (buttonValue = "true" Or buttonValue = "false" Or buttonValue = "0" Or buttonValue = "1") Then
                            Return False
                        End If
                    Case "StringT", "OctetStringT", "TimeT", "TimeSpanT" ' string
                        ' any string is allowed!
                    Case "UIntegerT" ' digit no sign
                        If Not IsNumeric(buttonValue) Then
                            Return False
                        End If
                        If Val(Trim(buttonValue)) < 0 Then
                            Return False
                        End If
                        If InStr(buttonValue, ".") > 0 Then
                            Return False
                        End If
                        If InStr(buttonValue, ",") > 0 Then
                            Return False
                        End If
                    Case "IntegerT" ' digit plus sign
                        If Not IsNumeric(buttonValue) Then
                            Return False
                        End If
                        If InStr(buttonValue, ".") > 0 Then
                            Return False
                        End If
                        If InStr(buttonValue, ",") > 0 Then
                            Return False
                        End If
                    Case "Float32T"
                        Try
                            tmpFloat = XmlConvert.ToSingle(buttonValue)
                        Catch ex As Exception
                            Return False
                        End Try
                End Select
            ' Any other xsitype is rejected outright.
            Case Else
                Return False
        End Select
        ' content rule check OK

        ' check if SingleValue defines valid value -> value valid
        If Not IsNothing(VU.Datatype.SingleValue) Then
            ' Each SingleValue is compared according to the variable's own xsitype. For ArrayT
            ' that means the Case Else numeric comparison via Val, not the element type.
            For Each SV As clsIODD.s_SingleValue In VU.Datatype.SingleValue
                Select Case VU.Datatype.xsitype
                    Case "BooleanT"
                        If GetNormalizedBooleanValue(SV.value) = GetNormalizedBooleanValue(buttonValue) Then   ' Boolean values can be written as 0,1,true,false also TsystemBoolean
                            Return True
                        End If
                    Case "StringT", "OctetStringT", "TimeT", "TimeSpanT" ' string
                        If SV.value = Trim(buttonValue) Then
                            Return True
                        Else
                            Continue For
                        End If
                    Case "UIntegerT"
                        ' '-0' equals 0 under Val, so it is refused explicitly before the numeric
                        ' comparison could match a SingleValue of 0.
                        If Trim(buttonValue) = "-0" Then
                            Return False
                        End If
                        If Val(SV.value) = Val(Trim(buttonValue)) Then
                            Return True
                        End If
                    Case "Float32T"
                        ' INF and -INF are accepted as soon as the list has any entry, whatever
                        ' its value, and NaN never matches. Other values compare by Val, which
                        ' always reads a period as the decimal separator, so '1.50' matches '1.5'.
                        Select Case Trim(buttonValue)
                            Case "INF", "-INF"
                                Return True
                            Case "NaN"
                                Return False
                            Case Else
                                If Val(SV.value) = Val(Trim(buttonValue)) Then
                                    Return True
                                End If
                        End Select
                    ' IntegerT and ArrayT compare numerically here, so for example '007' matches a
                    ' SingleValue of '7'.
                    Case Else
                        If Val(SV.value) = Val(Trim(buttonValue)) Then
                            Return True
                        End If
                End Select
            Next
        End If

        ' The value is accepted when, for any one range, CompLtEq holds both for lowerValue
        ' against the value and for the value against upperValue, compared as the variable's
        ' xsitype.
        If Not IsNothing(VU.Datatype.ValueRange) Then
            For Each VR As clsIODD.s_ValueRange In VU.Datatype.ValueRange
                If CompLtEq(VR.lowerValue, buttonValue, VU.Datatype.xsitype) And CompLtEq(buttonValue, VR.upperValue, VU.Datatype.xsitype) Then
                    Return True
                End If
            Next
        End If

        ' The datatype's own limits apply only when neither list exists, so a SingleValue or
        ' ValueRange that fails to match is final.
        If IsNothing(VU.Datatype.SingleValue) And IsNothing(VU.Datatype.ValueRange) Then
            Return CheckValueInDatatypeRange(VU, buttonValue)
        End If

        ' A list or range was declared but nothing in it matched.
        Return False
    End Function

    ''' <summary>
    ''' Membership test only: returns True when the trimmed value equals one of the variable's
    ''' SingleValue entries under the same per-type comparison as CheckValueInRange. It does no
    ''' written-form or range checking. For ArrayT, the element datatype's list is consulted only
    ''' when the array itself has no SingleValue list.
    ''' </summary>
    Private Function CheckIsSingleValue(ByRef D As clsTestCases.s_GD, ByVal variableId As String, ByVal subindex As Byte, ByVal buttonValue As String) As Boolean
        Dim VU As clsIODD.s_VariableU = GetVariableUFromRef(D, variableId, subindex)
        If Not IsNothing(VU.Datatype.SingleValue) Then
            For Each SV As clsIODD.s_SingleValue In VU.Datatype.SingleValue
                Select Case VU.Datatype.xsitype
                    Case "BooleanT"
                        If GetNormalizedBooleanValue(SV.value) = GetNormalizedBooleanValue(Trim(buttonValue)) Then   ' C# Parser converts "false" to "0" and "true" to "1" but others does not -> normalize
                            Return True
                        End If
                    Case "StringT", "OctetStringT", "TimeT", "TimeSpanT" ' string
                        If SV.value = Trim(buttonValue) Then
                            Return True
                        Else
                            Continue For
                        End If
                    Case "UIntegerT"
                        If Trim(buttonValue) = "-0" Then
                            Return False
                        End If
                        If Val(SV.value) = Val(Trim(buttonValue)) Then
                            Return True
                        End If
                    Case "Float32T"
                        Select Case Trim(buttonValue)
                            ' As in CheckValueInRange, INF and -INF count as a single value
                            ' whenever the list is non-empty.
                            Case "INF", "-INF"
                                Return True
                            Case "NaN"
                                Return False
                            Case Else
                                If Val(SV.value) = Val(Trim(buttonValue)) Then
                                    Return True
                                End If
                        End Select
                    Case Else
                        If Val(SV.value) = Val(Trim(buttonValue)) Then
                            Return True
                        End If
                End Select
            Next
        Else
            ' Falls back to the element's SingleValue list and compares using the element xsitype.
            If VU.Datatype.xsitype = "ArrayT" Then
                If Not IsNothing(VU.Datatype.SimpleDatatype.SingleValue) Then
                    For Each SV As clsIODD.s_SingleValue In VU.Datatype.SimpleDatatype.SingleValue
                        Select Case VU.Datatype.SimpleDatatype.xsitype
                            Case "BooleanT"
                                If GetNormalizedBooleanValue(SV.value) = GetNormalizedBooleanValue(Trim(buttonValue)) Then  ' C# Parser converts "false" to "0" and "true" to "1" but others does not -> normalize
                                    Return True
                                End If
                            Case "StringT", "OctetStringT", "TimeT", "TimeSpanT" ' string
                                If SV.value = Trim(buttonValue) Then
                                    Return True
                                Else
                                    Continue For
                                End If
                            Case "UIntegerT"
                                If Trim(buttonValue) = "-0" Then
                                    Return False
                                End If
                                If Val(SV.value) = Val(Trim(buttonValue)) Then
                                    Return True
                                End If
                            Case "Float32T"
                                Select Case Trim(buttonValue)
                                    Case "INF", "-INF"
                                        Return True
                                    Case "NaN"
                                        Return False
                                    Case Else
                                        If Val(SV.value) = Val(Trim(buttonValue)) Then
                                            Return True
                                        End If
                                End Select
                            Case Else
                                If Val(SV.value) = Val(Trim(buttonValue)) Then
                                    Return True
                                End If
                        End Select
                    Next
                End If
            End If
        End If
        ' No list, an empty list or no match all give False.
        Return False
    End Function

    ''' <summary>
    ''' Checks a value against bounds implied by the datatype alone, used when the variable defines
    ''' no SingleValue or ValueRange. Each xsitype branch returns directly, and unknown types give
    ''' False.
    ''' </summary>
    Private Function CheckValueInDatatypeRange(ByVal vu As clsIODD.s_VariableU, ByVal ButtonValue As String) As Boolean
        Select Case vu.Datatype.xsitype
            Case "BooleanT"
                Select Case Trim(ButtonValue)
                    Case "0", "1", "true", "false"
                        Return True
                    Case Else
                        Return False
                End Select
            Case "IntegerT"
                If InStr(ButtonValue, ".") > 0 Or InStr(ButtonValue, ",") > 0 Then
                    Return False
                End If
                If IsNumeric(ButtonValue) Then
                    ' Mod 1 is nonzero only for a non-integral number, for example an exponent
                    ' form such as '15E-1' that has no period but equals 1.5.
                    If CType(ButtonValue, Double) Mod 1 <> 0 Then
                        Return False
                    End If
                    ' With Resume Next the Long conversions below do not throw. Whether an
                    ' overflow lands on a Return False inside an If or reaches the Err.Number
                    ' test, the result is False.
                    On Error Resume Next  ' outside the Long range gives error -> Exception
                    ' The signed range for bitLength n is -2^(n-1) to 2^(n-1)-1. With bitLength 8,
                    ' '-128' and '127' pass while '128' fails.
                    If CType(ButtonValue, Long) < (-Pow(2, vu.Datatype.bitLength - 1)) Then
                        Return False
                    End If
                    If CType(ButtonValue, Long) > Pow(2, vu.Datatype.bitLength - 1) - 1 Then
                        Return False
                    End If
                    If Err.Number <> 0 Then
                        Return False
                    End If
                    Return True
                Else
                    Return False

                End If
            Case "UIntegerT"
                ' '-0' is refused explicitly since it would otherwise convert to 0.
                If InStr(ButtonValue, ".") > 0 Or InStr(ButtonValue, ",") > 0 Or Trim(ButtonValue) = "-0" Then
                    Return False
                End If
                If IsNumeric(ButtonValue) Then
                    If CType(ButtonValue, Double) Mod 1 <> 0 Then
                        Return False
                    End If
                    ' A negative value cannot convert to ULong, and the raised error, resumed
                    ' past, ends in False either at the If body or at the Err.Number test.
                    On Error Resume Next  ' if negative give error -> Exception
                    If CType(ButtonValue, ULong) < 0 Then
                        Return False
                    End If
                    If Err.Number <> 0 Then
                        Return False
                    End If
                    ' The upper bound is 2^n-1, written as 2^(n-1) + (2^(n-1)-1) so every
                    ' intermediate stays within ULong even for bitLength 64. With bitLength 8 this
                    ' is 128 + 127 = 255.
                    If CType(ButtonValue, ULong) > CType(Pow(2, vu.Datatype.bitLength - 1), ULong) + (CType(Pow(2, vu.Datatype.bitLength - 1), ULong) - 1) Then
                        Return False
                    End If
                    Return True
                Else
                    Return False

                End If
            Case "Float32T"
                ' INF and -INF are accepted and NaN refused before parsing. Anything else must
                ' parse as Single under en-GB conventions with the listed styles, so '1.5', '-2E3'
                ' and '(4)' pass, while '1,5' fails because thousands separators are not allowed.
                Select Case Trim(ButtonValue)
                    Case "INF", "-INF"
                        Return True
                    Case "NaN"
                        Return False
                    Case Else
                        Dim MyCultureInfo As CultureInfo = CultureInfo.CreateSpecificCulture("en-GB")   ' to use period for decimals
                        Dim MyStyles As Globalization.NumberStyles = _
                        NumberStyles.AllowLeadingWhite Or _
                        NumberStyles.AllowTrailingWhite Or _
                        NumberStyles.AllowLeadingSign Or _
                        NumberStyles.AllowTrailingSign Or _
                        NumberStyles.AllowParentheses Or _
                        NumberStyles.AllowDecimalPoint Or _
                        NumberStyles.AllowExponent Or _
                        NumberStyles.AllowCurrencySymbol

                        Dim ParseResult As Single
                        ' Only the success flag matters; ParseResult is discarded.
                        Dim ParseOK As Boolean = Single.TryParse(ButtonValue, MyStyles, MyCultureInfo, ParseResult)
                        Return ParseOK
                End Select
            Case "StringT"
                ' Length is counted in characters with fixedLength as an upper limit, so shorter
                ' strings, an empty one included, pass.
                If ButtonValue.Length <= vu.Datatype.fixedLength Then
                    Return True

                Else
                    Return False
                End If
            Case "OctetStringT"
                ' Only the outer whitespace is trimmed, so a space after a comma later breaks the
                ' '0x' prefix test.
                Dim buttonvalue2 As String = Trim(ButtonValue)
                If buttonvalue2 = "" Then
                    Return False    ' empty string is not allowed as min length must be 1
                End If
                Dim OctetArray() As String = {}
                ' Splits on commas by growing OctetArray one slot per element; for example
                ' '0x01,0xFF' yields '0x01' and '0xFF'. A trailing comma leaves an empty last
                ' element that fails the prefix test.
                While InStr(buttonvalue2, ",") > 0
                    ReDim Preserve OctetArray(OctetArray.Length)
                    OctetArray(OctetArray.Length - 1) = Mid(buttonvalue2, 1, InStr(buttonvalue2, ",") - 1)
                    buttonvalue2 = Mid(buttonvalue2, InStr(buttonvalue2, ",") + 1)
                End While
                ReDim Preserve OctetArray(OctetArray.Length)
                OctetArray(OctetArray.Length - 1) = buttonvalue2

                ' The element count must equal fixedLength exactly, so '0x01' alone fails when
                ' fixedLength is 2.
                If OctetArray.Length <> vu.Datatype.fixedLength Then
                    Return False
                End If
                For Each Octet As String In OctetArray
                    ' Each octet must be written with a '0x' prefix. Rewriting it to the VB '&H'
                    ' prefix lets IsNumeric and CType read it as hexadecimal, so '0xFF' becomes
                    ' '&HFF' = 255, the largest allowed.
                    If Mid(Octet, 1, 2) = "0x" Then
                        Octet = "&H" & Mid(Octet, 3)
                    Else
                        Return False
                    End If
                    If Not IsNumeric(Octet) Then
                        Return False
                    End If
                    If CType(Octet, Double) Mod 1 <> 0 Then
                        Return False
                    End If
                    If CType(Octet, Long) < 0 Then
                        Return False
                    End If
                    If CType(Octet, Long) < 0 Or CType(Octet, Long) > 255 Then
                        Return False
                    End If
                Next
                Return True
            ' Tries nine exact patterns in turn and accepts the first that parses. 'H' takes a
            ' one- or two-digit hour, 'T' is matched literally as the separator, and each fraction
            ' pattern needs exactly that many digits.
            Case "TimeT"
                ' test timeT()-function
                ' .  validate YearMonthDay pattern (yyyy-MM-dd)}
                ' .  validate YearMonthDayTHoursMinSec pattern (yyyy-MM-ddTHH:mm:ss)
                ' .  validate YearMonthDayTHoursMinSecFrac pattern (yyyy-MM-ddTHH:mm:ss.f, ff, fff)
                ' .  validate YearMonthDayHoursMinSec pattern (yyyy-MM-dd H:mm:ss)
                ' .  validate YearMonthDayHoursMinSecFrac pattern (yyyy-MM-dd H:mm:ss.f, ff, fff)
                If TestTimeT(ButtonValue, "yyyy-MM-dd") Then
                    Return True
                End If
                If TestTimeT(ButtonValue, "yyyy-MM-dd H:mm:ss") Then
                    Return True
                End If
                If TestTimeT(ButtonValue, "yyyy-MM-dd H:mm:ss.f") Then
                    Return True
                End If
                If TestTimeT(ButtonValue, "yyyy-MM-dd H:mm:ss.ff") Then
                    Return True
                End If
                If TestTimeT(ButtonValue, "yyyy-MM-dd H:mm:ss.fff") Then
                    Return True
                End If
                If TestTimeT(ButtonValue, "yyyy-MM-ddTH:mm:ss") Then
                    Return True
                End If
                If TestTimeT(ButtonValue, "yyyy-MM-ddTH:mm:ss.f") Then
                    Return True
                End If
                If TestTimeT(ButtonValue, "yyyy-MM-ddTH:mm:ss.ff") Then
                    Return True
                End If
                If TestTimeT(ButtonValue, "yyyy-MM-ddTH:mm:ss.fff") Then
                    Return True
                End If
                Return False
            Case "TimeSpanT"
                '    (::-)PT<Value>.<Unit>
                '      -  (::-)           optional but not used in IODD
                '     -  P                required but not shown
                '     -  T                required and shown
                '     -  <Value>          positive integer number
                '     -  .                point (period)required and shown
                '     -  <Unit>           HH       - two-digit decimal number from 00 to 99
                '                              MM       - two-digit decimal number from 00 to 59
                '                              SS       - two-digit decimal number from 00to 59
                '                              fraction - one to three-digit decimal number from 0 to 999   
                Dim Value As String = ""
                ' Value is the text between the prefix and the final character. For 'PT1.5S', Mid
                ' starts at position 3 and takes 6-3 = 3 characters, giving '1.5'. The '+PT' and
                ' '-PT' forms skip one more character, and 'PTS' gives an empty Value that is
                ' refused below.
                If Mid(ButtonValue, 1, 2) = "PT" AndAlso ButtonValue.Length > 2 Then Value = Mid(ButtonValue, 3, ButtonValue.Length - 3)
                If Mid(ButtonValue, 1, 3) = "+PT" AndAlso ButtonValue.Length > 3 Then Value = Mid(ButtonValue, 4, ButtonValue.Length - 4)
                If Mid(ButtonValue, 1, 3) = "-PT" AndAlso ButtonValue.Length > 3 Then Value = Mid(ButtonValue, 4, ButtonValue.Length - 4)

                If Value = vbNullString Then
                    Return False
                End If
                ' Only a trailing seconds designator is accepted, so just the 'PT<n>S' form
                ' validates.
                If Right(ButtonValue, 1) <> "S" Then
                    Return False
                End If
                If Not IsNumeric(Value) Then
                    Return False
                End If

                ' At most three fraction digits are allowed. For '1.2345', the length 6 minus the
                ' period position 2 gives 4 and fails, while '1.5' gives 1 and passes.
                If InStr(Value, ".") > 0 Then
                    If Value.Length - InStr(Value, ".") > 3 Then
                        Return False
                    End If
                End If
                Return True
            ' Arrays are judged by their element datatype: an exact trimmed match with an element
            ' SingleValue, or an element ValueRange compared as the element xsitype. With neither
            ' defined, the element's type, bitLength and fixedLength are copied into vu.Datatype
            ' and the method recurses, so the scalar branch above applies.
            Case "ArrayT"
                '      smpldty   A <simpleDatatype> element that describes the datatype of the array.
                '      array     The values that could be referred to from the array: count. In this case, ‘*’
                '                refers to all values.
                If Not IsNothing(vu.Datatype.SimpleDatatype.SingleValue) Then
                    For Each SingleValue As clsIODD.s_SingleValue In vu.Datatype.SimpleDatatype.SingleValue
                        If SingleValue.value = Trim(ButtonValue) Then
                            Return True
                        End If
                    Next
                End If
                If Not IsNothing(vu.Datatype.SimpleDatatype.ValueRange) Then
                    For Each ValueRange As clsIODD.s_ValueRange In vu.Datatype.SimpleDatatype.ValueRange
                        If CompLtEq(ValueRange.lowerValue, ButtonValue, vu.Datatype.SimpleDatatype.xsitype) And CompLtEq(ButtonValue, ValueRange.upperValue, vu.Datatype.SimpleDatatype.xsitype) Then
                            Return True
                        End If
                    Next
                End If
                If IsNothing(vu.Datatype.SimpleDatatype.SingleValue) And IsNothing(vu.Datatype.SimpleDatatype.ValueRange) Then
                    vu.Datatype.xsitype = vu.Datatype.SimpleDatatype.xsitype
                    vu.Datatype.bitLength = vu.Datatype.SimpleDatatype.bitLength
                    vu.Datatype.fixedLength = vu.Datatype.SimpleDatatype.fixedLength
                    Return CheckValueInDatatypeRange(vu, ButtonValue)
                End If
                ' Element lists exist but nothing in them matched.
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns True when TimeT parses exactly in format using a new DateTimeFormatInfo, which is
    ''' culture-invariant. ParseExact throws on any mismatch, so any exception means False, and the
    ''' parsed value is unused.
    ''' </summary>
    Private Function TestTimeT(ByVal TimeT As String, ByVal format As String) As Boolean
        Try
            Dim dtfi As New System.Globalization.DateTimeFormatInfo()
            Dim testdte As System.DateTime = DateTime.ParseExact(TimeT, format, dtfi)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class
