''' <summary>
''' Builds the XML request strings that ClsCr sends when its category matches the fixed value it
''' tests. Each function writes the XML declaration and an FDT root carrying the schema namespaces,
''' then one request element whose attributes carry the bus address, the device key as
''' fdt:systemTag, the communication reference, slot and index, with values concatenated exactly as
''' given. Connect and disconnect requests always use api 0. XMLWriteRequest turns each byte into
''' two uppercase hex digits, so {10, 255} becomes "0AFF", the same format clsFDTCallback decodes
''' from read replies.
''' </summary>
Module modFDTSchemaProfibus

    Public Function XMLConnectRequest(ByVal busaddr As String, ByVal reference As String) As String
        Dim xmlstr As String = "<?xml version=""1.0""?>"
        xmlstr = xmlstr & "<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtparam=""x-schema:DTMParameterSchema.xml"">"
        xmlstr = xmlstr & "<ConnectRequest api=""0"" "
        xmlstr = xmlstr & "busAddress=""" & busaddr & """ "
        xmlstr = xmlstr & "fdt:systemTag=""" & reference & """>"
        xmlstr = xmlstr & "</ConnectRequest></FDT>"
        Return xmlstr
    End Function

    Public Function XMLDisconnectRequest(ByVal busaddr As String, ByVal cr As String)

        Dim xmlstr As String = "<?xml version=""1.0""?>"
        xmlstr = xmlstr & "<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtparam=""x-schema:DTMParameterSchema.xml"">"
        xmlstr = xmlstr & "<DisconnectRequest api=""0"" communicationReference=""" & cr & """ "
        xmlstr = xmlstr & "busAddress=""" & busaddr & """ >"
        xmlstr = xmlstr & "</DisconnectRequest></FDT>"
        Return xmlstr

    End Function

    Public Function XMLWriteRequest(ByVal cr As String, ByVal Slot As Integer, ByVal Index As Integer, ByVal Data() As Byte, ByVal Length As Integer) As String
        Dim byteCount As Int16
        Dim hexData As String = ""
        For byteCount = 0 To (Length - 1)
            Dim hexByte As String = ""
            hexByte = Format(Data(byteCount), "X")
            If Len(hexByte) = 1 Then hexByte = "0" + hexByte
            hexData = hexData & hexByte
        Next
        Dim xmlstr As String = "<?xml version=""1.0""?>"
        xmlstr = xmlstr & "<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtparam=""x-schema:DTMParameterSchema.xml"">"
        xmlstr = xmlstr & "<WriteRequest slot=""" & Slot & """ index=""" & Index & """ communicationReference=""" & cr & """ > "
        xmlstr = xmlstr & "<fdt:CommunicationData byteArray=""" & hexData & """/>"
        xmlstr = xmlstr & "</WriteRequest></FDT>"
        Return xmlstr
    End Function

    Public Function XMLReadRequest(ByVal cr As String, ByVal Slot As Integer, ByVal Index As Integer) As String
        Dim xmlstr As String = "<?xml version=""1.0""?>"
        xmlstr = xmlstr & "<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtparam=""x-schema:DTMParameterSchema.xml"">"
        xmlstr = xmlstr & "<ReadRequest slot=""" & Slot & """ index=""" & Index & """ communicationReference=""" & cr & """ /> </FDT>"
        Return xmlstr
    End Function
End Module
