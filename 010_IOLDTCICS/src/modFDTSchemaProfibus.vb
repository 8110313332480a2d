Imports IOLDT_C
Imports IOLDT_CI
''' <summary>
''' Request builders for the DP network. Each returns a complete XML document as a string and sends
''' nothing itself.
''' </summary>
Friend Module modFDTSchemaProfibus

#Region "Profibus-specific strings"

    ''' <summary>
    ''' Bus category identifier for this network, kept as a fixed string constant.
    ''' </summary>
    Public Const c_Buscategory_DP As String = "036D1499-387B-11D4-86E1-00E0987270B9" ' "Fieldbus.DP"

#End Region

#Region "Connect/Disconnect"

    ''' <summary>
    ''' Arguments go into attribute text exactly as given, so busaddr and reference must not contain
    ''' quotes, angle brackets or ampersands.
    ''' </summary>
    Public Function XMLConnectRequest(ByVal busaddr As String, ByVal reference As String) As String

        'All Connect, Read, Write, Disconnect requests to the server should have a root element FDT on top. The root element FDT points to the schema FDTProfibusDPV1CommunicationSchema.xml
        'and the second attribute xmlns:fdt=“x-schema:FDTDataTypesSchema.xml” that is necessary to define simple data types as fdt:FbSystemNameType.
        'The connect request includes a request index (api = "i") that is necessary, if the client has a queue for the received answers. The client can 
        'identify the received answers with this index to the originally sent requests. > Anyway our client just uses one static queue, so the api has to be unique with i=0.
        'All communication requests require the information of the physical bus address of the targeted bus participant that should be considered. 
        'The element ConnectRequest has the attribute “busAddress".This also defines the selected master communication interface.
        'All communication requests require a systemTag which is an established connection key and a unique name to each single device. 
        'It is important that this name is unique within the project.

        Dim str As String

        str = "<?xml version=""1.0""?>"

        str = str & "<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtparam=""x-schema:DTMParameterSchema.xml"">"
        ' The connect request has no communicationReference yet, because the connection it would
        ' name does not exist at this point.
        str = str & "<ConnectRequest api=""0"" "
        str = str & "busAddress=""" & busaddr & """ "
        str = str & "fdt:systemTag=""" & reference & """>"
        str = str & "</ConnectRequest></FDT>"

        XMLConnectRequest = str

    End Function

    ''' <summary>
    ''' cr is the communication reference of the open connection being closed. busaddr should name
    ''' the same device as at connect.
    ''' </summary>
    Public Function XMLDisconnectRequest(ByVal busaddr As String, ByVal cr As String) As String

        'A DisconnectRequest requires the "communicationReference" and the physical bus address defined with the attribute busAddress.
        'Since “fdt:SystemNameType” should relate to a device the server is configured with, the DisconnectRequest for a specific device has the same systemTag like the ConnectRequest.

        Dim str As String

        str = "<?xml version=""1.0""?>"
        str = str & "<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtparam=""x-schema:DTMParameterSchema.xml"">"
        str = str & "<DisconnectRequest api=""0"" communicationReference=""" & cr & """ "
        str = str & "busAddress=""" & busaddr & """ >"
        str = str & "</DisconnectRequest></FDT>"

        XMLDisconnectRequest = str

    End Function

#End Region

    ''' <summary>
    ''' Only the first Length bytes of Data are encoded. A Length of 0 gives an empty byteArray, and
    ''' a Length past the array end throws IndexOutOfRangeException.
    ''' </summary>
    Public Function XMLWriteRequest(ByVal cr As String, ByVal Slot As Integer, ByVal Index As Integer, ByVal Data() As Byte, ByVal Length As Integer) As String
        ' Use .Primitive Data Types
        'Data storage as byte array
        '<fdt:CommunicationData byteArray="DD060001180001C0A87A7E6FD00008"/>
        'Data storage as primitive elements
        '<fdt:Char8>a</fdt:Char8>
        '<fdt:UInteger32>3694594889</fdt:UInteger32> 
        'DTMs do not write data in their proper data type but as byte array. So in practice CommunicationData in the form of fdt:CommunicationData is used. 
        'Data type used as fdt:CommunicationData, fdt:CommunicationDataType. 
        Dim cmdnode As String, i As Integer, h As String, n As Integer, value As String
        value = ""
        n = 0

        For i = 0 To Length - 1
            ' if performance is problem then do appending only in last step as before
            h = ""
            ' Format with "X" gives uppercase hex without padding, so bytes below 16 come out as a
            ' single digit.
            h = Format(Data(i), "X")
            ' Padding keeps two digits per byte so the string splits back evenly. For example,
            ' bytes 0x0A, 0xFF, 0x00 give "0AFF00".
            If Len(h) = 1 Then h = "0" & h
            value = value & h
        Next
        '<fdt:CommunicationData byteArray="DD060001180001C0A87A7E6FD00008"/>
        cmdnode = "<?xml version=""1.0""?>"
        cmdnode = cmdnode & "<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtparam=""x-schema:DTMParameterSchema.xml"">"
        ' Slot and index are written as decimal text, and this network's request has no subSlot.
        cmdnode = cmdnode & "<WriteRequest slot=""" & Slot & """ index=""" & Index & """ communicationReference=""" & cr & """ > " 'had fdt:manufacturerId
        cmdnode = cmdnode & "<fdt:CommunicationData byteArray=""" & value & """/>"
        cmdnode = cmdnode & "</WriteRequest></FDT>"
        Return cmdnode
    End Function

    ''' <summary>
    ''' Uses the same addressing as the write request but carries no payload, so the element closes
    ''' itself.
    ''' </summary>
    Public Function XMLReadRequest(ByVal cr As String, ByVal Slot As Integer, ByVal Index As Integer) As String

        Dim cmdnode As String
        cmdnode = "<?xml version=""1.0""?>"
        cmdnode = cmdnode & "<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtparam=""x-schema:DTMParameterSchema.xml"">"
        cmdnode = cmdnode & "<ReadRequest slot=""" & Slot & """ index=""" & Index & """ communicationReference=""" & cr & """ /> </FDT>"
        Return cmdnode
    End Function


End Module
