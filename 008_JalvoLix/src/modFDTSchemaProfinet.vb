''' <summary>
''' Builds FDT PROFINET IO communication XML request strings by plain concatenation: connect,
''' disconnect, write and read. Each wraps one request element in an FDT root that declares the
''' Profinet communication schema and the fdt data-type namespace. Write and read requests address a
''' record by slot, subslot and index, with api fixed at 0, and name the connection through the cr
''' argument. Arguments go into attribute values verbatim.
''' </summary>
Module modFDTSchemaProfinet
	''' <summary>
	''' Name, vendorid, deviceid and reference become the station name, manufacturer id, device type
	''' id and system tag attributes; localIndex is always the literal text localid.
	''' </summary>
	Function XMLConnectRequest(ByVal busaddr As String, ByVal reference As String, ByVal deviceid As String, ByVal vendorid As String, ByVal name As String) As String
		Dim s As String

		s = "<?xml version=""1.0""?>"
		s = s & "<FDT xmlns=""x-schema:FDTProfinetIOCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">"
		s = s & "<ConnectRequest nameOfStation=""" & name & """ "
		s = s & "fdt:manufacturerId=""" & vendorid & """ "
		s = s & "fdt:deviceTypeId=""" & deviceid & """ "
		s = s & "localIndex=""localid"" "
		s = s & "fdt:systemTag=""" & reference & """>"
		s = s & "</ConnectRequest></FDT>"

		XMLConnectRequest = s
	End Function

	Function XMLDisconnectRequest(ByVal busaddr As String, ByVal cr As String)
		Dim s As String

		s = "<?xml version=""1.0""?>"
		s = s & "<FDT xmlns=""x-schema:FDTProfinetIOCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">"
		' Only the communication reference identifies the connection to close.
		s = s & "<DisconnectRequest communicationReference=""" & cr & """ >"
		s = s & "</DisconnectRequest></FDT>"
		XMLDisconnectRequest = s

	End Function

	Function XMLWriteRequest(ByVal cr As String, ByVal Slot As Integer, ByVal SubSlot As Integer, ByVal Index As Long, ByVal Data() As Byte, ByVal Length As Integer) As String
		Dim i, byteCount As Short
		Dim s As String
		Dim ByteString As String
		Dim DataString As String
		Dim DoneString As String

		s = ""
		DataString = ""
		' Encodes the first Length bytes of Data as hex with no separators, so bytes 10 and 255
		' give "0AFF"; Length must not exceed the array size, and zero yields an empty byteArray.
		For byteCount = 0 To Length - 1
			ByteString = ""
			ByteString = Format(Data(byteCount), "X")
			' Format with "X" drops the leading zero below 16, so padding keeps each byte two
			' characters wide.
			If Len(ByteString) = 1 Then
				ByteString = "0" & ByteString
			End If
			DataString = DataString & ByteString
		Next


		s = "<?xml version=""1.0""?>"
		s = s & "<FDT xmlns=""x-schema:FDTProfinetIOCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">"
		s = s & "<WriteRequest api=""0"" slot=""" & CStr(Slot) & """ subSlot=""" & CStr(SubSlot) & """ index=""" & CStr(Index) & """ communicationReference=""" & cr & """> "
		s = s & "<fdt:CommunicationData byteArray=""" & DataString & """/>"
		s = s & "</WriteRequest></FDT>"

		XMLWriteRequest = s
		Exit Function

	End Function

	Function XMLReadRequest(ByVal cr As String, ByVal Slot As Integer, ByVal SubSlot As Integer, ByVal Index As Integer) As String
		Dim s As String

		s = "<?xml version=""1.0""?>"
		s = s & "<FDT xmlns=""x-schema:FDTProfinetIOCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">"
		' A read carries no data, so the request element is self-closing.
		s = s & "<ReadRequest api=""0"" slot=""" & CStr(Slot) & """ subSlot=""" & CStr(SubSlot) & """ index=""" & CStr(Index) & """ communicationReference=""" & cr & """ /> </FDT>"
		XMLReadRequest = s

	End Function


End Module
