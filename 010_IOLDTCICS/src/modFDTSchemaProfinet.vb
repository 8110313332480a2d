Imports IOLDT_C
Imports IOLDT_CI
''' <summary>
''' Request builders for the Profinet network. Each returns a complete XML document as a string, and
''' this root declares no fdtparam namespace.
''' </summary>
Friend Module modFDTSchemaProfinet

#Region "Profinet-specific strings"

    ''' <summary>
    ''' Bus category identifier for this network, kept as a fixed string constant.
    ''' </summary>
    Public Const c_Buscategory_PN As String = "DFC98364-DAB8-493B-BB92-23B3F92FEBCD" 'For the Profinet DTM

#End Region

#Region "Connect/Disconnect"

    ''' <summary>
    ''' Arguments go into attribute text exactly as given, so they must not contain quotes, angle
    ''' brackets or ampersands.
    ''' </summary>
    Public Function XMLConnectRequest(ByVal busaddr As String, ByVal reference As String, _
                                      ByVal deviceid As String, ByVal vendorid As String, ByVal name As String) As String

        'All Connect, Read, Write, Disconnect requests to the server should have a root element FDT on top. The root element FDT points to the schema FDTProfinetIOCommunicationSchema.xml
        'and the second attribute xmlns:fdt=“x-schema:FDTDataTypesSchema.xml” that is necessary to define simple data types as fdt:FbSystemNameType.
        'The connect request includes a request index (api = "i") that is necessary, if the client has a queue for the received answers. The client can 
        'identify the received answers with this index to the originally sent requests. > Anyway our client just uses one static queue, so the api has to be unique with i=0.
        'All communication requests require the information of the physical bus address of the targeted bus participant that should be considered. 
        'The element ConnectRequest has the attribute “busAddress".This also defines the selected master communication interface.
        'All communication requests require a systemTag which is an established connection key and a unique name to each single device. 
        'It is important that this name is unique within the project.

        Dim str As String

        str = "<?xml version=""1.0""?>"
        str = str & "<FDT xmlns=""x-schema:FDTProfinetIOCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">"
        ' The device is identified by station name, vendor ID and device type ID, and no
        ' busAddress attribute is written.
        str = str & "<ConnectRequest nameOfStation=""" & name & """ "
        str = str & "fdt:manufacturerId=""" & vendorid & """ "
        str = str & "fdt:deviceTypeId=""" & deviceid & """ "
        ' localIndex is always the literal "localid", never a caller value.
        str = str & "localIndex=""localid"" "
        str = str & "fdt:systemTag=""" & reference & """>"
        str = str & "</ConnectRequest></FDT>"

        XMLConnectRequest = str

    End Function

    ''' <summary>
    ''' Unlike the DP form, only communicationReference is sent, with no busAddress and no api
    ''' attribute.
    ''' </summary>
    Public Function XMLDisconnectRequest(ByVal busaddr As String, ByVal cr As String) As String

        'A DisconnectRequest requires the "communicationReference" and the physical bus address defined with the attribute busAddress.
        'Since “fdt:SystemNameType” should relate to a device the server is configured with, the DisconnectRequest for a specific device has the same systemTag like the ConnectRequest.

        Dim str As String

        str = "<?xml version=""1.0""?>"
        str = str & "<FDT xmlns=""x-schema:FDTProfinetIOCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">"
        str = str & "<DisconnectRequest communicationReference=""" & cr & """ >"
        str = str & "</DisconnectRequest></FDT>"

        XMLDisconnectRequest = str

    End Function

#End Region

    ''' <summary>
    ''' Only the first Length bytes of Data are encoded. A Length of 0 gives an empty byteArray, and
    ''' a Length past the array end throws IndexOutOfRangeException.
    ''' </summary>
    Public Function XMLWriteRequest(ByVal cr As String, ByVal Slot As Integer, ByVal SubSlot As Integer, _
    ByVal Index As Long, _
    ByVal Data() As Byte, ByVal Length As Integer) As String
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
            ' Padding keeps two digits per byte. For example, bytes 0x07, 0x1F give "071F".
            If Len(h) = 1 Then h = "0" & h
            value = value & h
        Next
        '<fdt:CommunicationData byteArray="DD060001180001C0A87A7E6FD00008"/>
        cmdnode = "<?xml version=""1.0""?>"
        cmdnode = cmdnode & "<FDT xmlns=""x-schema:FDTProfinetIOCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">"
        ' api stays 0 to match the single response queue. subSlot sits between slot and index, all
        ' as decimal text.
        cmdnode = cmdnode & "<WriteRequest api=""0"" slot=""" & Slot & """ subSlot=""" & SubSlot & """ index=""" & Index & """ communicationReference=""" & cr & """> " 'had fdt:manufacturerId
        cmdnode = cmdnode & "<fdt:CommunicationData byteArray=""" & value & """/>"
        cmdnode = cmdnode & "</WriteRequest></FDT>"
        Return cmdnode
    End Function

    Public Function XMLReadRequest(ByVal cr As String, ByVal Slot As Integer, ByVal SubSlot As Integer, ByVal Index As Integer) As String

        Dim cmdnode As String
        cmdnode = "<?xml version=""1.0""?>"
        cmdnode = cmdnode & "<FDT xmlns=""x-schema:FDTProfinetIOCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">"
        ' Uses the same addressing as the write request but carries no payload, so the element
        ' closes itself.
        cmdnode = cmdnode & "<ReadRequest api=""0"" slot=""" & Slot & """ subSlot=""" & SubSlot & """ index=""" & Index & """ communicationReference=""" & cr & """ /> </FDT>"
        Return cmdnode
    End Function

End Module
