''' <summary>
''' The form of CheckCRC the catalogs call (clsCRC.vb, linked from 008_JalvoLix, holds the
''' algorithm): the file's bytes and the seed, 0 for an IODD, the catalog's offset for a master
''' file, the main file's CRC for a language file.
''' </summary>
Partial Public Class clsCRC

    Public Function CheckCRC(ByVal FileContent() As Byte, ByRef CRC As UInt32) As clsErr.Code
        If IsNothing(FileContent) OrElse FileContent.Length = 0 Then Return clsErr.Code.emptyfile
        Dim Txt As String = System.Text.Encoding.UTF8.GetString(FileContent).TrimStart(ChrW(&HFEFF))
        Dim CRC_Stamp As String = xLib.XmlGetValue(Txt, xLib.XmlGetRootElement(Txt) & "\Stamp", "crc")
        If CRC_Stamp = "" Then Return clsErr.Code.noStamp
        ' CutStamp shortens the array it is given, so it works on a copy.
        Dim b() As Byte = FileContent.Clone
        Dim ErrCode As clsErr.Code = CutStamp(b, 0, CRC, True)
        If ErrCode <> clsErr.Code.ok Then Return ErrCode
        If CRC <> Val(CRC_Stamp) Then Return clsErr.Code.crcError
        Return clsErr.Code.ok
    End Function

End Class
