' Implements two IODD test cases and two message helpers for the partial class clsTC, all working
' on the document text in D.XMLstr and filling a clsTestCases.sResult. ProfileHeader reads fixed
' ProfileHeader values and compares each with a required literal. ProductId walks every
' DeviceVariant and measures the UTF-8 byte length of its productId through a temporary file. Each
' failed check adds one to a counter and appends a new indented line, made of the xlib.GLC text
' for the element's XPath followed by a message. A summary prefix is added at the end. ToLongMsg
' and warningVendorURL append such lines for text elements, picking the XPath by language source.
Option Strict Off
Option Explicit On

Partial Public Class clsTC

    ''' <summary>
    ''' Records one length error for a text element. The XPath has three forms: a separate language
    ''' file, the primary language (LangIndex 0), or another language of the IODevice's
    ''' ExternalTextCollection.
    ''' </summary>
    Private Sub ToLongMsg(ByRef D As clsTestCases.s_GD,
                        ByRef r As clsTestCases.sResult,
                        ByVal isLangFile As Boolean,
                        ByVal id As String,
                        ByVal LangIndex As Integer,
                        ByVal TextElementName As String,
                        ByVal ElementName As String,
                        ByVal maxNbCharacters As Integer
                        )
        If isLangFile Then
            r.myErrors += 1
            r.myErrorsMsg &= vbCrLf & "  "
            ' A language file is rooted at ExternalTextDocument with one Language element, so the
            ' path carries no xml:lang predicate.
            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:ExternalTextDocument/iodd:Language/iodd:" & TextElementName & "[@id=""" & id & """]", "", "", "")
            r.myErrorsMsg &= "error : length of " & ElementName & " shall not exceed " & maxNbCharacters.ToString + " characters"
        Else
            If LangIndex = 0 Then
                ' primary language
                r.myErrors += 1
                r.myErrorsMsg &= vbCrLf & "  "
                r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:PrimaryLanguage/iodd:" & TextElementName & "[@id=""" & id & """]", "", "", "")
                r.myErrorsMsg &= "error : length of " & ElementName & " shall not exceed " & maxNbCharacters.ToString() + " characters"
            Else
                r.myErrors += 1
                r.myErrorsMsg &= vbCrLf & "  "
                ' The Language element is selected by the xmllang of D.IOD's Language entry at
                ' LangIndex, so that entry must exist. If it holds "de", the predicate is
                ' [@xml:lang="de"].
                r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:Language[@xml:lang=""" & D.IOD.ExternalTextCollection.Language(LangIndex).xmllang & """]/iodd:" & TextElementName & "[@id=""" & id & """]", "", "", "")
                r.myErrorsMsg &= "error : length of " & ElementName & " shall not exceed " & maxNbCharacters.ToString() & " characters"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same three-way XPath choice as ToLongMsg, but counts a warning instead of an error
    ''' and always cites a fixed 255-character limit, so it takes no limit argument.
    ''' </summary>
    Private Sub warningVendorURL(ByRef D As clsTestCases.s_GD,
                        ByRef r As clsTestCases.sResult,
                        ByVal isLangFile As Boolean,
                        ByVal id As String,
                        ByVal LangIndex As Integer,
                        ByVal TextElementName As String,
                        ByVal ElementName As String
                        )
        If isLangFile Then
            r.myWarnings += 1
            r.myWarningsMsg &= vbCrLf & "  "
            r.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:ExternalTextDocument/iodd:Language/iodd:" & TextElementName & "[@id=""" & id & """]", "", "", "")
            r.myWarningsMsg &= "warning : maximum length of " & ElementName & " will be reduced to 255 characters in the next version of the standard"
        Else
            If LangIndex = 0 Then
                ' primary language
                r.myWarnings += 1
                r.myWarningsMsg &= vbCrLf & "  "
                r.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:PrimaryLanguage/iodd:" & TextElementName & "[@id=""" & id & """]", "", "", "")
                r.myWarningsMsg &= "warning : maximum length of " & ElementName & " will be reduced to 255 characters in the next version of the standard"
            Else
                r.myWarnings += 1
                r.myWarningsMsg &= vbCrLf & "  "
                r.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:Language[@xml:lang=""" & D.IOD.ExternalTextCollection.Language(LangIndex).xmllang & """]/iodd:" & TextElementName & "[@id=""" & id & """]", "", "", "")
                r.myWarningsMsg &= "warning : maximum length of " & ElementName & " will be reduced to 255 characters in the next version of the standard"
            End If
        End If
    End Sub

    Public Function ProfileHeader(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Dim err As String = "test case : ""Profile header"" : "
        Dim optP As String
        Dim xval As String

        optP = "IODevice\ProfileHeader"
        ' An empty third argument reads the element's text rather than an attribute. The
        ' comparison is an exact string match, so a value such as "1.10" is reported.
        xval = xlib.XmlGetValue(D.XMLstr, optP & "\ProfileRevision", "") : If xval <> "1.1" Then
            r.myErrors += 1
            r.myErrorsMsg &= vbCrLf & "  "
            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileHeader/iodd:ProfileRevision", "", "", "")
            r.myErrorsMsg &= "error : IODevice\ProfileHeader\ProfileRevision = '" & xval & "' : required is '1.1'"
        End If

        ' optP now serves as the base path for the three ISO15745Reference checks below.
        optP = "IODevice\ProfileHeader\ISO15745Reference"
        xval = xlib.XmlGetValue(D.XMLstr, optP & "\ISO15745Part", "") : If xval <> "1" Then
            r.myErrors += 1
            r.myErrorsMsg &= vbCrLf & "  "
            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileHeader/iodd:ISO15745Reference/iodd:ISO15745Part", "", "", "")
            r.myErrorsMsg &= "error : /IODevice/ProfileHeader/ISO15745Reference/ISO15745Part = '" & xval & "' : required is '1'"
        End If

        xval = xlib.XmlGetValue(D.XMLstr, optP & "\ISO15745Edition", "") : If xval <> "1" Then
            r.myErrors += 1
            r.myErrorsMsg &= vbCrLf & "  "
            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileHeader/iodd:ISO15745Reference/iodd:ISO15745Edition", "", "", "")
            r.myErrorsMsg &= "error : /IODevice/ProfileHeader/ISO15745Reference/ISO15745Edition = '" & xval & "' : required is '1'"
        End If

        xval = xlib.XmlGetValue(D.XMLstr, optP & "\ProfileTechnology", "") : If xval <> "IODD" Then
            r.myErrors += 1
            r.myErrorsMsg &= vbCrLf & "  "
            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileHeader/iodd:ISO15745Reference/iodd:ProfileTechnology", "", "", "")
            r.myErrorsMsg &= "error : /IODevice/ProfileHeader/ISO15745Reference/ProfileTechnology = '" & xval & "' : required is 'IODD'"
        End If

        ' With no findings, myErrorsMsg is replaced by the "ok" line. Otherwise the header is put
        ' in front of the lines already collected.
        If r.myErrors = 0 And r.myWarnings = 0 Then
            r.myErrorsMsg = err & "ok"
        ElseIf r.myErrors = 0 Then
            ' only warnings            
            r.myWarningsMsg = err & "warnings occured" & r.myWarningsMsg
        Else
            ' errors
            r.myErrorsMsg = err & "errors occured" & r.myErrorsMsg
        End If
        Return r
    End Function

    Public Function ProductId(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Dim err As String = "test case : ""productId"" : "
        Dim optP As String
        Dim aV As String

        Dim NrOfDeviceVariants As Integer
        Dim iDeviceVariant As Integer

        optP = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant"
        ' Variants are addressed by index from 0 to the count minus 1. With zero variants the loop
        ' is skipped and the result is "ok".
        NrOfDeviceVariants = xlib.XmlGetNumberOfElements(D.XMLstr, optP)
        For iDeviceVariant = 0 To NrOfDeviceVariants - 1
            optP = "IODevice\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant(" & iDeviceVariant & ")"
            ' Here the third argument names the attribute, so this reads productId from the
            ' indexed DeviceVariant.
            aV = xlib.XmlGetValue(D.XMLstr, optP, "productId")
            ' Text.Encoding.UTF8 writes a 3-byte byte-order mark before the text. The limit of 67
            ' bytes is therefore 64 bytes of content plus the mark. For example, 64 ASCII
            ' characters give 67 bytes and pass, while 33 two-byte characters such as "é" give 66
            ' + 3 = 69 bytes and fail.
            My.Computer.FileSystem.WriteAllText(TempPath & "\testencoding.txt", aV, False, Text.Encoding.UTF8)
            Dim bfr As Byte()
            bfr = My.Computer.FileSystem.ReadAllBytes(TempPath & "\testencoding.txt")
            ' The same fixed file name is reused for each variant, so it is deleted before the
            ' next one is written.
            My.Computer.FileSystem.DeleteFile(TempPath & "\testencoding.txt")
            If bfr.Length > 67 Then
                r.myErrors += 1
                r.myErrorsMsg &= vbCrLf & "  "
                ' The attribute name and value are passed to xlib.GLC to point at the variant
                ' whose productId is too long.
                r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceIdentity/iodd:DeviceVariantCollection/iodd:DeviceVariant", "productId", aV, "")
                r.myErrorsMsg &= "error : @productId shall consists of max 64 Bytes UTF-8 coded"
            End If
        Next iDeviceVariant

        ' Uses the same summary rule as ProfileHeader: "ok" when nothing was found, otherwise the
        ' header followed by the collected lines.
        If r.myErrors = 0 And r.myWarnings = 0 Then
            r.myErrorsMsg = err & "ok"
        ElseIf r.myErrors = 0 Then
            ' only warnings            
            r.myWarningsMsg = err & "warnings occured" & r.myWarningsMsg
        Else
            ' errors
            r.myErrorsMsg = err & "errors occured" & r.myErrorsMsg
        End If
        Return r
    End Function

End Class
