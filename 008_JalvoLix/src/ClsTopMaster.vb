''' <summary>
''' Abstract base for a master in the topology. It lays out each configured module's slice of the
''' cyclic process image, parses the stored parameter telegram, decodes a port's direct parameter
''' page and routes online/offline calls to its subnet. InitializeTopology must run first: it stores
''' the subnet, creates the lists, resets the running sums and then calls the overridable
''' FillModuleList. GetModuleInputs and GetModuleOutputs later use the resulting offsets to cut
''' per-slot bytes from a full image.
''' </summary>
Public MustInherit Class ClsTopMaster
    Inherits ClsIIolinkCommunication
    Protected myName As String
    Protected mySubNet As ClsTopSubnet
    Dim isConnected As Boolean
    Public Invokation As clsProject.s_Device
    Public myConfig As List(Of Integer)
    Public myPrm As List(Of Integer)
    Public ModuleList As Dictionary(Of String, TModule)
    Public SumInLen As Integer
    Public SumOutLen As Integer
    Public Structure TModule
        Public OffsetInputs As Integer
        Public InputLength As Integer
        Public OffsetOutputs As Integer
        Public OutputLength As Integer
        Public Name As String
        Public nr As Integer
        Public Reference As ULong
        Public ModuleReference As String
        Public SubModule() As TSubModule
    End Structure
    Public Structure TSubModule
        Public OffsetInputs As Integer
        Public InputLength As Integer
        Public OffsetOutputs As Integer
        Public OutputLength As Integer
    End Structure


    ''' <summary>
    ''' Connects only after the subnet reports online. isConnected is set only when both steps
    ''' succeed.
    ''' </summary>
    Public Overrides Function GoOnline() As Boolean
        If mySubNet.GoOnline() Then
            If mySubNet.Connect(Me) Then
                isConnected = True
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Overrides Function GoOffline() As Boolean
        Return mySubNet.GoOffline()
    End Function
    ''' <summary>
    ''' Works in two passes. The first adds every configured module under its slot. The second walks
    ''' slots in ascending order, so offsets follow slot number rather than array order. Keys are
    ''' the slot converted to String, which the Integer lookups below also match. Example: slot 3
    ''' (input 2) and slot 1 (input 4) give slot 1 offset 0 and slot 3 offset 4.
    ''' </summary>
    Public Overridable Sub FillModuleList()
        Dim minslot As Integer
        Dim maxslot As Integer
        Dim a As Integer
        ' With min starting at 100 and max at 0, an empty module array leaves the second loop
        ' empty. A duplicate slot makes Add throw ArgumentException.
        minslot = 100
        maxslot = 0
        Dim M As TModule
        With Invokation.Config
            For a = 0 To .Modules.Length - 1
                M = New TModule
                M.OutputLength = .Modules(a).GSDinfo.NbOfOutputData
                M.InputLength = .Modules(a).GSDinfo.NbOfInputData
                M.Name = .Modules(a).GSDinfo.Name
                M.Reference = .Modules(a).GSDinfo.Reference
                M.nr = a
                M.ModuleReference = .Modules(a).ModuleReference
                ModuleList.Add(.Modules(a).Slot, M)
                If minslot > .Modules(a).Slot Then minslot = .Modules(a).Slot
                If maxslot < .Modules(a).Slot Then maxslot = .Modules(a).Slot
            Next
        End With
        For i As Integer = minslot To maxslot
			If ModuleList.ContainsKey(i) Then
				Dim T As TModule = ModuleList.Item(i)
				T.OffsetInputs = SumInLen
				T.OffsetOutputs = SumOutLen
				SumInLen += T.InputLength
				SumOutLen += T.OutputLength
				If Not IsNothing(Invokation.Config.Modules(T.nr).GSDinfo.Config) Then
					For c As Integer = 0 To Invokation.Config.Modules(T.nr).GSDinfo.Config.Length - 1
						myConfig.Add(Invokation.Config.Modules(T.nr).GSDinfo.Config(c))
					Next
				End If
				' TModule is a structure, so the updated copy must be written back into the
				' dictionary.
				ModuleList.Item(i) = T
			End If
		Next
    End Sub

    Public Overridable Function InitializeTopology(ByVal Name As String, ByRef T As clsProject, ByVal subnet As ClsTopSubnet, ByRef ActualDevice As clsProject.s_Device) As Boolean


        mySubNet = subnet
        myName = Name
        ModuleList = New Dictionary(Of String, TModule)
        myConfig = New List(Of Integer)
        myPrm = New List(Of Integer)


        '1. Modullist aufbauen
        SumInLen = 0
        SumOutLen = 0
        FillModuleList()

        '2. Liste der Paramterangepasste Liste erstellen
        Dim txt As String
        Dim number As Integer
        Dim a As Integer
		txt = Invokation.Config.PrmTelegram
		' The first two hex digits give the byte count. Mid$ from position 5 then skips four
		' characters, and bytes follow two digits each. Example: count 03 and remaining text
		' 0A1B2C give myPrm 10, 27, 44.
		Dim tempString As String = "&H" & Left$(txt, 2)
		number = CInt(Val(tempString))
		txt = Mid$(txt, 5)
		For a = 1 To number
			tempString = "&H" & Left$(txt, 2)
			txt = Mid$(txt, 3)
			myPrm.Add(CInt(Val(tempString)))
		Next
		Return True
    End Function

	Public Overrides Function GetConfig(ByVal Port As Integer) As clsProject.s_Device.s_IOL_Master_Ports
		Dim tempAnsware As clsProject.s_Device.s_IOL_Master_Ports = Nothing
		' Only IO-Link ports are queried. Other modes get empty IDs written on the stored port
		' entry itself.
		If Invokation.IOL_Master_Ports(Port).Pin4.PortType = clsProject.e_iolink_modes.IOLINK Then
			tempAnsware = Invokation.IOL_Master_Ports(Port)
			' Index 0 is read as the direct parameter page. Byte 2 holds the minimum cycle time, bytes 7–8
			' the vendor, and bytes 9–11 the device. The array must hold at least 12 bytes.
			Dim IndexData() As Byte = ReadParameter(Port, 0, 0)
			If Not IsNothing(IndexData) Then
				' Big-endian: bytes 7 and 8 of 0x01, 0x2C give vendor 300.
				tempAnsware.Pin4.VendorID = CStr(256 * IndexData(7) + IndexData(8))
				tempAnsware.Pin4.DeviceID = CStr(256 * 256 * IndexData(9) + 256 * IndexData(10) + IndexData(11))
				Dim tcycl1 As Integer = 0
				' The top two bits pick the time base and the low six bits the multiplier.
				' Example: 0x45 is base 1, multiplier 5, giving 6400 + 400 * 5 = 8400.
				Select Case (CByte(IndexData(2) >> 6))
					Case 0
						tcycl1 = (100 * (IndexData(2) And &H3F))
					Case 1
						tcycl1 = (6400 + 400 * ((IndexData(2) And &H3F)))
					Case 2
						tcycl1 = (32000 + 1600 * ((IndexData(2) And &H3F)))
					Case 3
						tcycl1 = (134400 + 6400 * (IndexData(2) And &H3F))
				End Select
				tempAnsware.Pin4.MinCycleTime = tcycl1.ToString
			Else
				tempAnsware.Pin4.VendorID = ""
				tempAnsware.Pin4.DeviceID = ""
			End If
		Else
			Invokation.IOL_Master_Ports(Port).Pin4.VendorID = ""
			Invokation.IOL_Master_Ports(Port).Pin4.DeviceID = ""
			tempAnsware = Invokation.IOL_Master_Ports(Port)
		End If
		Return tempAnsware
	End Function
    ''' <summary>
    ''' Copies InputLength bytes starting at the slot's offset and pads with zero past the image
    ''' end. An unknown slot yields one zero byte. Example: offset 4, length 3 and a 6-byte image
    ''' give image(4), image(5), 0.
    ''' </summary>
    Public Function GetModuleInputs(ByVal Slot As Integer, ByVal Daten() As Byte) As Byte()
		If ModuleList.ContainsKey(Slot) Then
			Dim M As TModule = ModuleList.Item(Slot)
			Dim Offset As Integer = M.OffsetInputs
			Dim Bytes(M.InputLength - 1) As Byte
			For i As Integer = 0 To M.InputLength - 1
                If Offset > Daten.Length - 1 Then
                    Bytes(i) = 0
                Else
                    Bytes(i) = Daten(Offset)
                End If
                Offset += 1
			Next
			Return Bytes
		Else
			Dim Bytes(0) As Byte
			Return Bytes
		End If
	End Function
	''' <summary>
	''' Output counterpart of GetModuleInputs, using the output offset and length.
	''' </summary>
	Public Function GetModuleOutputs(ByVal Slot As Integer, ByVal Daten() As Byte) As Byte()
		If ModuleList.ContainsKey(Slot) Then
			Dim M As TModule = ModuleList.Item(Slot)
			Dim Offset As Integer = M.OffsetOutputs
			Dim Bytes(M.OutputLength - 1) As Byte
			For i As Integer = 0 To M.OutputLength - 1
                If Offset > Daten.Length - 1 Then
                    Bytes(i) = 0
                Else
                    Bytes(i) = Daten(Offset)
                End If
                Offset += 1
			Next
			Return Bytes
		Else
			Dim Bytes(0) As Byte
			Return Bytes
		End If
	End Function

    Public Overridable Function GetDevice(ByRef ref As clsProject.s_Device.s_TopoTreeview) As ClsTopMaster
        Return Me
    End Function
End Class
