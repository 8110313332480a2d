''' <summary>
''' Stamps XML device-description files with a checksum and verifies that checksum later, working
''' directly on the file bytes so that nothing but the stamp changes. WriteStamp removes any
''' existing Stamp element, inserts a new one at the same byte offset, then blanks its crc value and
''' computes the checksum over the rest of the file. It writes that number back into the empty
''' crc="" and saves the result to a second path. CheckCRC repeats the blanking and checksum on a
''' stamped file and compares the result with the stored attribute. CutStamp performs the removal
''' and checksum for both, and CRC32 does the arithmetic.
''' </summary>
Public Class clsCRC

    Private CheckerOutput As String

    Public Function CheckCRC(ByVal IODD_File As String, ByRef CRC As UInt32) As clsErr.Code

        Dim IODDtxt As String
        Dim bIODD_File() As Byte
        Dim CRCStart As Integer
        Dim CRC_Stamp As String

        ' IODD file must exist
        If Dir(IODD_File) = "" Or IODD_File = "" Then
            Return clsErr.Code.fileNotFound
        End If

        ' bypass check for pre-stamped files
        If InStr(GetFile(IODD_File), "ELNERO-Generic-") = 1 Then
            Return clsErr.Code.ok
        End If

        ' Compare checksum with stamp CRC
        IODDtxt = My.Computer.FileSystem.ReadAllText(IODD_File) '--- read file as txt
        ' The stored value is read through xLib from the crc attribute of the Stamp element under
        ' the root, using the file as text. The checksum itself is computed from the raw bytes
        ' below.
        CRC_Stamp = xLib.XmlGetValue(IODDtxt, xLib.XmlGetRootElement(IODDtxt) & "\Stamp", "crc")
        If CRC_Stamp = "" Then
            Return clsErr.Code.noStamp
        End If
        bIODD_File = My.Computer.FileSystem.ReadAllBytes(IODD_File) '--- read file as bytes
        ' The incoming value of CRC matters. CutStamp hashes the file alone when it is 0, or the
        ' file followed by the decimal digits of CRC otherwise, so the caller must pass the same
        ' seed that WriteStamp received as Checksum.
        Dim ErrCode As clsErr.Code = CutStamp(bIODD_File, CRCStart, CRC, True)
        If ErrCode <> clsErr.Code.ok Then
            Return ErrCode
        End If
        ' Val turns the attribute text into a number, so the comparison is numeric. For example, a
        ' stamp of "123" matches a computed 123.
        If CRC <> Val(CRC_Stamp) Then
            Return clsErr.Code.crcError
        End If

        Return clsErr.Code.ok
    End Function

    Public Function WriteStamp(ByVal IODD_File As String, ByVal IODD_File_Checked As String, ByVal Reset As Boolean, ByRef Checksum As UInt32, ByVal Is101 As Boolean) As clsErr.Code

        Dim bIODD_File() As Byte
        Dim CRCStart As Integer

        ' IODD file must exist
        If Dir(IODD_File) = "" Or IODD_File = "" Then
            Return clsErr.Code.fileNotFound
        End If

        bIODD_File = My.Computer.FileSystem.ReadAllBytes(IODD_File) '--- read file as bytes
        Dim OldCRC As UInt32 = 0
        ' With OldCRC at 0 and OnlyValue False, the whole old Stamp element is cut out. OldCRC
        ' becomes the checksum of the unstamped file, and CRCStart is the offset where the element
        ' began, so the new stamp goes back into the same place.
        Dim ErrCode As clsErr.Code = CutStamp(bIODD_File, CRCStart, OldCRC, False) '--- calc old CRC
        If ErrCode <> clsErr.Code.ok Then Return ErrCode

        Dim Beta As String = My.Application.Info.Version.Revision

        If Beta = "0" Then
            Beta = ""
        Else
            Beta = " Beta " & My.Application.Info.Version.Revision
        End If

        ' new stamp
        Dim sStamp As String
        If Is101 Then
            sStamp = "<Stamp crc=""" & OldCRC.ToString & _
                  """><Checker name=""IODD-Checker V" & _
                  My.Application.Info.Version.Major & "." & _
                  My.Application.Info.Version.Minor & "." & _
                  My.Application.Info.Version.Build & Beta & _
                  """ version=""V" & _
                  My.Application.Info.Version.Major & "." & _
                  My.Application.Info.Version.Minor & "." & _
                  My.Application.Info.Version.Build
            If Beta = "" Then
                sStamp = sStamp & """/></Stamp>"
            Else
                sStamp = sStamp & "." & My.Application.Info.Version.Revision & """/></Stamp>"
            End If
        Else
            sStamp = "<Stamp crc=""" & OldCRC.ToString & _
                  """><Checker name=""IODD-Checker V" & _
                  My.Application.Info.Version.Major & "." & _
                  My.Application.Info.Version.Minor & "." & _
                  My.Application.Info.Version.Build & Beta & _
                  """ version=""V" & _
                  My.Application.Info.Version.Major & "." & _
                  My.Application.Info.Version.Minor & """/></Stamp>"
        End If

        ' The array grows by one byte per stamp character, since the stamp is written below as one
        ' byte per character through Asc.
        ReDim Preserve bIODD_File(bIODD_File.Length - 1 + sStamp.Length)

        ' Bytes are shifted right from the end backwards, so nothing is overwritten before it is
        ' copied. The first sStamp.Length slots from CRCStart get stale values, but the next loop
        ' overwrites them.
        For i As Integer = bIODD_File.Length - 1 To CRCStart Step -1
            bIODD_File(i) = bIODD_File(i - sStamp.Length)
        Next i

        For i As Integer = 0 To sStamp.Length - 1
            bIODD_File(i + CRCStart) = Asc(Mid(sStamp, i + 1, 1))
        Next i

        ' OnlyValue True removes only the digits between crc=" and the closing quote. The checksum
        ' therefore covers the finished file with an empty crc="" value, and CRCStart now points
        ' just after crc=" so the digits can be put back there.
        ErrCode = CutStamp(bIODD_File, CRCStart, Checksum, True)
        If ErrCode <> clsErr.Code.ok Then Return ErrCode

        ' With Reset the stamp records 0 instead of the computed checksum, and the caller also
        ' receives 0.
        If Reset Then Checksum = 0

        ' The second insertion reuses the same shift-and-copy steps, this time with the decimal
        ' checksum digits placed inside crc="".
        sStamp = Checksum.ToString

        ReDim Preserve bIODD_File(bIODD_File.Length - 1 + sStamp.Length)

        For i As Integer = bIODD_File.Length - 1 To CRCStart Step -1
            bIODD_File(i) = bIODD_File(i - sStamp.Length)
        Next i

        For i As Integer = 0 To sStamp.Length - 1
            bIODD_File(i + CRCStart) = Asc(Mid(sStamp, i + 1, 1))
        Next i

        Try
            ' The source file is never modified; only IODD_File_Checked is written, and it is
            ' overwritten because append is False.
            My.Computer.FileSystem.WriteAllBytes(IODD_File_Checked, bIODD_File, False)
        Catch
            Return clsErr.Code.accessDenied
        End Try

        Return clsErr.Code.ok

    End Function

    ''' <summary>
    ''' bIODD is shortened in place, and Position returns the offset where the removed bytes
    ''' started. CRC acts as both input (an optional seed appended as digits) and output (the
    ''' resulting checksum).
    ''' </summary>
    Private Function CutStamp(ByRef bIODD As Byte(), ByRef Position As Integer, ByRef CRC As UInt32, ByVal OnlyValue As Boolean) As clsErr.Code

        Dim b() As Byte
        Dim Pos1 As Integer

        ' search Stamp position
        ' -------------------------

        b = GetBytesFromString("<Stamp ")
        Pos1 = -1
        Dim A As Boolean ' string in array

        If IsNothing(bIODD) Then Return clsErr.Code.emptyfile

        ' The scan runs backwards, so the last "<Stamp " in the file wins. Starting at
        ' Length-1-b.Length keeps i+n inside the array.
        For i As Integer = bIODD.Length - 1 - b.Length To 0 Step -1
            A = True
            For n As Integer = 0 To b.Length - 1
                If b(n) <> bIODD(i + n) Then
                    A = False
                    Exit For
                End If
            Next n
            If A Then
                Pos1 = i
                Exit For
            End If
        Next i

        ' search end of Stamp
        Dim Pos2 As Integer = -1
        b = GetBytesFromString("/Stamp>")

        For i As Integer = bIODD.Length - 1 - b.Length To 0 Step -1
            A = True
            For n As Integer = 0 To b.Length - 1
                If b(n) <> bIODD(i + n) Then
                    A = False
                    Exit For
                End If
            Next n
            If A Then
                ' Pos2 is set one past the final ">", so the range from Pos1 up to Pos2 covers the
                ' whole element, including its closing tag.
                Pos2 = i + b.Length
                Exit For
            End If
        Next i

        If Pos1 = -1 Or Pos2 = -1 Then Return clsErr.Code.noStamp

        ' In value-only mode the range narrows to the text of the crc attribute. For a stamp
        ' starting crc="123", Pos1 moves past crc=" and Pos2 stops on the closing quote, so
        ' exactly "123" is removed and crc="" remains.
        If OnlyValue Then
            ' check crc="*"
            b = GetBytesFromString("crc=""")
            For i As Integer = Pos1 To Pos2
                A = True
                For n As Integer = 0 To b.Length - 1
                    If b(n) <> bIODD(i + n) Then
                        A = False
                        Exit For
                    End If
                Next n
                If A Then
                    Pos1 = i + b.Length
                    Exit For
                End If
            Next i

            Dim quoteFound As Boolean = False
            Dim QuotePos As Integer
            For QuotePos = Pos1 To Pos2
                If 34 = bIODD(QuotePos) Then
                    quoteFound = True
                    Exit For
                End If
            Next QuotePos
            ' If no closing quote is found, Pos2 keeps its earlier value, the end of the element.
            If quoteFound Then
                Pos2 = QuotePos
            End If
        End If

        ' remove the stamp from the data
        For i As Integer = 0 To bIODD.Length - Pos2 - 1
            bIODD(Pos1 + i) = bIODD(Pos2 + i)
        Next i

        ReDim Preserve bIODD(bIODD.Length - (Pos2 - Pos1) - 1)

        ' A seed of 0 hashes the stripped bytes alone. Any other seed, such as 42, is appended as
        ' the characters "4" and "2" before hashing.
        If CRC = 0 Then
            CRC = CUInt(CRC32(bIODD))
        Else
            ' ReDim Preserve gives T a new, longer array, so bIODD itself keeps the stripped
            ' length and only T carries the appended digits.
            Dim T As Byte() = bIODD
            Dim L = bIODD.Length
            ReDim Preserve T(bIODD.Length + CRC.ToString.Length - 1)
            For i As Integer = 0 To CRC.ToString.Length - 1
                T(i + L) = Asc(Mid(CRC.ToString, i + 1, 1))
            Next i
            CRC = CUInt(CRC32(T))
        End If

        Position = Pos1

        Return clsErr.Code.ok

    End Function

    ''' <summary>
    ''' Each character becomes one byte from its Asc code. This is used to build the ASCII search
    ''' patterns matched against the file bytes.
    ''' </summary>
    Private Function GetBytesFromString(ByVal Text As String) As Byte()

        Dim bytes(Text.Length - 1) As Byte

        For i As Integer = 0 To Text.Length - 1
            bytes(i) = CByte(Asc(Mid(Text, i + 1, 1)))
        Next i

        Return bytes

    End Function

    ''' <summary>
    ''' This reverses GetBytesFromString, turning each byte into one character through Chr and
    ''' concatenating them.
    ''' </summary>
    Private Function GetStringFromBytes(ByVal bytes As Byte()) As String

        Dim Text As String = ""

        For i As Integer = 0 To bytes.Length - 1
            Text = Text & Chr(bytes(i))
        Next i

        Return Text

    End Function

    ''' <summary>
    ''' The result is returned as the decimal text of the unsigned value, which callers convert back
    ''' with CUInt.
    ''' </summary>
    Private Function CRC32(ByRef Bytes As Byte()) As String

        Dim ii As Integer, final_result As UInt32

        Dim table(255) As UInt32
        table(0) = &H0UI
        table(1) = &H77073096UI
        table(2) = &HEE0E612CUI
        table(3) = &H990951BAUI
        table(4) = &H76DC419UI
        table(5) = &H706AF48FUI
        table(6) = &HE963A535UI
        table(7) = &H9E6495A3UI
        table(8) = &HEDB8832UI
        table(9) = &H79DCB8A4UI
        table(10) = &HE0D5E91EUI
        table(11) = &H97D2D988UI
        table(12) = &H9B64C2BUI
        table(13) = &H7EB17CBDUI
        table(14) = &HE7B82D07UI
        table(15) = &H90BF1D91UI
        table(16) = &H1DB71064UI
        table(17) = &H6AB020F2UI
        table(18) = &HF3B97148UI
        table(19) = &H84BE41DEUI
        table(20) = &H1ADAD47DUI
        table(21) = &H6DDDE4EBUI
        table(22) = &HF4D4B551UI
        table(23) = &H83D385C7UI
        table(24) = &H136C9856UI
        table(25) = &H646BA8C0UI
        table(26) = &HFD62F97AUI
        table(27) = &H8A65C9ECUI
        table(28) = &H14015C4FUI
        table(29) = &H63066CD9UI
        table(30) = &HFA0F3D63UI
        table(31) = &H8D080DF5UI
        table(32) = &H3B6E20C8UI
        table(33) = &H4C69105EUI
        table(34) = &HD56041E4UI
        table(35) = &HA2677172UI
        table(36) = &H3C03E4D1UI
        table(37) = &H4B04D447UI
        table(38) = &HD20D85FDUI
        table(39) = &HA50AB56BUI
        table(40) = &H35B5A8FAUI
        table(41) = &H42B2986CUI
        table(42) = &HDBBBC9D6UI
        table(43) = &HACBCF940UI
        table(44) = &H32D86CE3UI
        table(45) = &H45DF5C75UI
        table(46) = &HDCD60DCFUI
        table(47) = &HABD13D59UI
        table(48) = &H26D930ACUI
        table(49) = &H51DE003AUI
        table(50) = &HC8D75180UI
        table(51) = &HBFD06116UI
        table(52) = &H21B4F4B5UI
        table(53) = &H56B3C423UI
        table(54) = &HCFBA9599UI
        table(55) = &HB8BDA50FUI
        table(56) = &H2802B89EUI
        table(57) = &H5F058808UI
        table(58) = &HC60CD9B2UI
        table(59) = &HB10BE924UI
        table(60) = &H2F6F7C87UI
        table(61) = &H58684C11UI
        table(62) = &HC1611DABUI
        table(63) = &HB6662D3DUI
        table(64) = &H76DC4190UI
        table(65) = &H1DB7106UI
        table(66) = &H98D220BCUI
        table(67) = &HEFD5102AUI
        table(68) = &H71B18589UI
        table(69) = &H6B6B51FUI
        table(70) = &H9FBFE4A5UI
        table(71) = &HE8B8D433UI
        table(72) = &H7807C9A2UI
        table(73) = &HF00F934UI
        table(74) = &H9609A88EUI
        table(75) = &HE10E9818UI
        table(76) = &H7F6A0DBBUI
        table(77) = &H86D3D2DUI
        table(78) = &H91646C97UI
        table(79) = &HE6635C01UI
        table(80) = &H6B6B51F4UI
        table(81) = &H1C6C6162UI
        table(82) = &H856530D8UI
        table(83) = &HF262004EUI
        table(84) = &H6C0695EDUI
        table(85) = &H1B01A57BUI
        table(86) = &H8208F4C1UI
        table(87) = &HF50FC457UI
        table(88) = &H65B0D9C6UI
        table(89) = &H12B7E950UI
        table(90) = &H8BBEB8EAUI
        table(91) = &HFCB9887CUI
        table(92) = &H62DD1DDFUI
        table(93) = &H15DA2D49UI
        table(94) = &H8CD37CF3UI
        table(95) = &HFBD44C65UI
        table(96) = &H4DB26158UI
        table(97) = &H3AB551CEUI
        table(98) = &HA3BC0074UI
        table(99) = &HD4BB30E2UI
        table(100) = &H4ADFA541UI
        table(101) = &H3DD895D7UI
        table(102) = &HA4D1C46DUI
        table(103) = &HD3D6F4FBUI
        table(104) = &H4369E96AUI
        table(105) = &H346ED9FCUI
        table(106) = &HAD678846UI
        table(107) = &HDA60B8D0UI
        table(108) = &H44042D73UI
        table(109) = &H33031DE5UI
        table(110) = &HAA0A4C5FUI
        table(111) = &HDD0D7CC9UI
        table(112) = &H5005713CUI
        table(113) = &H270241AAUI
        table(114) = &HBE0B1010UI
        table(115) = &HC90C2086UI
        table(116) = &H5768B525UI
        table(117) = &H206F85B3UI
        table(118) = &HB966D409UI
        table(119) = &HCE61E49FUI
        table(120) = &H5EDEF90EUI
        table(121) = &H29D9C998UI
        table(122) = &HB0D09822UI
        table(123) = &HC7D7A8B4UI
        table(124) = &H59B33D17UI
        table(125) = &H2EB40D81UI
        table(126) = &HB7BD5C3BUI
        table(127) = &HC0BA6CADUI
        table(128) = &HEDB88320UI
        table(129) = &H9ABFB3B6UI
        table(130) = &H3B6E20CUI
        table(131) = &H74B1D29AUI
        table(132) = &HEAD54739UI
        table(133) = &H9DD277AFUI
        table(134) = &H4DB2615UI
        table(135) = &H73DC1683UI
        table(136) = &HE3630B12UI
        table(137) = &H94643B84UI
        table(138) = &HD6D6A3EUI
        table(139) = &H7A6A5AA8UI
        table(140) = &HE40ECF0BUI
        table(141) = &H9309FF9DUI
        table(142) = &HA00AE27UI
        table(143) = &H7D079EB1UI
        table(144) = &HF00F9344UI
        table(145) = &H8708A3D2UI
        table(146) = &H1E01F268UI
        table(147) = &H6906C2FEUI
        table(148) = &HF762575DUI
        table(149) = &H806567CBUI
        table(150) = &H196C3671UI
        table(151) = &H6E6B06E7UI
        table(152) = &HFED41B76UI
        table(153) = &H89D32BE0UI
        table(154) = &H10DA7A5AUI
        table(155) = &H67DD4ACCUI
        table(156) = &HF9B9DF6FUI
        table(157) = &H8EBEEFF9UI
        table(158) = &H17B7BE43UI
        table(159) = &H60B08ED5UI
        table(160) = &HD6D6A3E8UI
        table(161) = &HA1D1937EUI
        table(162) = &H38D8C2C4UI
        table(163) = &H4FDFF252UI
        table(164) = &HD1BB67F1UI
        table(165) = &HA6BC5767UI
        table(166) = &H3FB506DDUI
        table(167) = &H48B2364BUI
        table(168) = &HD80D2BDAUI
        table(169) = &HAF0A1B4CUI
        table(170) = &H36034AF6UI
        table(171) = &H41047A60UI
        table(172) = &HDF60EFC3UI
        table(173) = &HA867DF55UI
        table(174) = &H316E8EEFUI
        table(175) = &H4669BE79UI
        table(176) = &HCB61B38CUI
        table(177) = &HBC66831AUI
        table(178) = &H256FD2A0UI
        table(179) = &H5268E236UI
        table(180) = &HCC0C7795UI
        table(181) = &HBB0B4703UI
        table(182) = &H220216B9UI
        table(183) = &H5505262FUI
        table(184) = &HC5BA3BBEUI
        table(185) = &HB2BD0B28UI
        table(186) = &H2BB45A92UI
        table(187) = &H5CB36A04UI
        table(188) = &HC2D7FFA7UI
        table(189) = &HB5D0CF31UI
        table(190) = &H2CD99E8BUI
        table(191) = &H5BDEAE1DUI
        table(192) = &H9B64C2B0UI
        table(193) = &HEC63F226UI
        table(194) = &H756AA39CUI
        table(195) = &H26D930AUI
        table(196) = &H9C0906A9UI
        table(197) = &HEB0E363FUI
        table(198) = &H72076785UI
        table(199) = &H5005713UI
        table(200) = &H95BF4A82UI
        table(201) = &HE2B87A14UI
        table(202) = &H7BB12BAEUI
        table(203) = &HCB61B38UI
        table(204) = &H92D28E9BUI
        table(205) = &HE5D5BE0DUI
        table(206) = &H7CDCEFB7UI
        table(207) = &HBDBDF21UI
        table(208) = &H86D3D2D4UI
        table(209) = &HF1D4E242UI
        table(210) = &H68DDB3F8UI
        table(211) = &H1FDA836EUI
        table(212) = &H81BE16CDUI
        table(213) = &HF6B9265BUI
        table(214) = &H6FB077E1UI
        table(215) = &H18B74777UI
        table(216) = &H88085AE6UI
        table(217) = &HFF0F6A70UI
        table(218) = &H66063BCAUI
        table(219) = &H11010B5CUI
        table(220) = &H8F659EFFUI
        table(221) = &HF862AE69UI
        table(222) = &H616BFFD3UI
        table(223) = &H166CCF45UI
        table(224) = &HA00AE278UI
        table(225) = &HD70DD2EEUI
        table(226) = &H4E048354UI
        table(227) = &H3903B3C2UI
        table(228) = &HA7672661UI
        table(229) = &HD06016F7UI
        table(230) = &H4969474DUI
        table(231) = &H3E6E77DBUI
        table(232) = &HAED16A4AUI
        table(233) = &HD9D65ADCUI
        table(234) = &H40DF0B66UI
        table(235) = &H37D83BF0UI
        table(236) = &HA9BCAE53UI
        table(237) = &HDEBB9EC5UI
        table(238) = &H47B2CF7FUI
        table(239) = &H30B5FFE9UI
        table(240) = &HBDBDF21CUI
        table(241) = &HCABAC28AUI
        table(242) = &H53B39330UI
        table(243) = &H24B4A3A6UI
        table(244) = &HBAD03605UI
        table(245) = &HCDD70693UI
        table(246) = &H54DE5729UI
        table(247) = &H23D967BFUI
        table(248) = &HB3667A2EUI
        table(249) = &HC4614AB8UI
        table(250) = &H5D681B02UI
        table(251) = &H2A6F2B94UI
        table(252) = &HB40BBE37UI
        table(253) = &HC30C8EA1UI
        table(254) = &H5A05DF1BUI
        table(255) = &H2D02EF8DUI

        ' The running value starts with all bits set. For each byte, the byte XORed with the low 8
        ' bits of the value selects a table entry, which is XORed with the value shifted right by
        ' 8. The final value is inverted.
        final_result = &HFFFFFFFFUI

        For ii = 0 To Bytes.Length - 1
            final_result = (table(CInt((Bytes(ii) Xor final_result) And &HFF)) Xor (final_result >> 8))
        Next ii

        final_result = final_result Xor &HFFFFFFFFUL

        Return CStr(final_result)

    End Function

End Class
