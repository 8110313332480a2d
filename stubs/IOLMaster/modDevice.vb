''' <summary>
''' Part of the IO-Link master stand-in, also built into the FDT communication-server stand-in
''' (stubs/FdtCommServer): the ISDU store a simulated IO-Link device starts with, and its
''' process-data inputs.
''' </summary>
Public Module modDevice

    ''' <summary>
    ''' A device's ISDU store (key index * 256 + subindex): direct parameter page (index 0),
    ''' vendor name (16), product ID (19) and serial number (21).
    ''' </summary>
    Public Function DeviceIsdu(ByVal Port As Integer, ByVal VendorId As Integer, ByVal DeviceId As Integer, ByVal InLength As Integer, ByVal OutLength As Integer) As Dictionary(Of Integer, Byte())
        Dim page(15) As Byte
        page(2) = &H14                                  ' min cycle time 2 ms
        page(4) = &H11                                  ' revision 1.1
        page(5) = CByte(InLength * 8 And &H1F) : If InLength > 2 Then page(5) = CByte(&H80 Or (InLength - 1))
        page(6) = CByte(OutLength * 8 And &H1F) : If OutLength > 2 Then page(6) = CByte(&H80 Or (OutLength - 1))
        page(7) = CByte(VendorId >> 8) : page(8) = CByte(VendorId And 255)
        page(9) = CByte(DeviceId >> 16 And 255) : page(10) = CByte(DeviceId >> 8 And 255) : page(11) = CByte(DeviceId And 255)
        Dim Isdu As New Dictionary(Of Integer, Byte())
        Isdu(0) = page
        Isdu(16 * 256) = Text.Encoding.ASCII.GetBytes("Vendor 0x" & Hex(VendorId).PadLeft(4, "0"c))
        Isdu(19 * 256) = Text.Encoding.ASCII.GetBytes("0x" & Hex(DeviceId).PadLeft(6, "0"c))
        Isdu(21 * 256) = Text.Encoding.ASCII.GetBytes("SN" & Hex(DeviceId).PadLeft(6, "0"c) & "P" & Port)
        Return Isdu
    End Function

    ''' <summary>Process-data inputs (InLength bytes): a counter of 100 ms steps since Since.</summary>
    Public Function InputCounter(ByVal Since As DateTime, ByVal InLength As Integer) As Byte()
        Dim ticks As Long = CLng((Now - Since).TotalMilliseconds) \ 100
        Dim b(InLength - 1) As Byte
        For i As Integer = InLength - 1 To 0 Step -1
            b(i) = CByte(ticks And 255) : ticks >>= 8
        Next
        Return b
    End Function
End Module
