''' <summary>
''' Builds the subnets that hang off this CPU and stores them by key, so a tree path can later be
''' routed to the right subnet and shutdown can reach each one. InitializeTopology scans the
''' project's devices and picks a USB, TCP or DP subnet for each device that matches Name. Each
''' subnet initialises itself against this CPU before it is stored. GetDevice looks a subnet up by
''' the same key, and GoOffline calls every stored subnet.
''' </summary>
Public Class ClsTopCPU
    Public Name As String
    Private Subnets As Dictionary(Of String, ClsTopSubnet)

    Public Function InitializeTopology(ByRef T As clsProject, ByRef ActualDevice As clsProject.s_Device) As Boolean
        ' Rebuilding starts from empty, so a repeat call does not collide with keys from the
        ' previous run.
        Subnets.Clear()
        For i As Integer = T.Devices.GetLowerBound(0) To T.Devices.GetUpperBound(0)

			With T.Devices(i)
				If .Path.CPU = Name Then
					' The USB and TCP branches apply only to devices with an empty IOLink path.
					' They name the subnet after the actual device's serial number.
					If Name.Contains("USBIOLM") And .Path.IOLink = "" Then
						Dim IOLbus As ClsTopSubnet = New ClsTopSubnetUSB
						IOLbus.Name = ActualDevice.Config.SerialNumber
						IOLbus.Invokation = T.Devices(i)
						IOLbus.InitializeTopology(T, Me, ActualDevice)
						' Keyed by Path.CPU, so a second matching device for the same CPU makes
						' Dictionary.Add throw ArgumentException.
						Subnets.Add(.Path.CPU, IOLbus)
                    ElseIf Name.Contains("TCPIOLM") And .Path.IOLink = "" Then
                        Dim IOLbus As ClsTopSubnet = New ClsTopSubnetTCP
                        IOLbus.Name = ActualDevice.Config.SerialNumber
                        IOLbus.Invokation = T.Devices(i)
                        IOLbus.InitializeTopology(T, Me, ActualDevice)
                        Subnets.Add(.Path.CPU, IOLbus)
                    ' A device whose SubSystem equals its own Name is a DP subnet head. It is
                    ' keyed by that name, which GetDevice later finds through ref.SubSystem.
                    ElseIf .Path.SubSystem = .Path.Name Then
						Dim Dp As ClsTopSubnet
						If .Config.BusCategory = "036D1499-387B-11D4-86E1-00E0987270B9" Then
							Dp = New ClsTopSubnetDP
						Else
							Dp = New ClsTopSubnetDP
						End If
                        Dp.Name = .Path.Name
                        Dp.Invokation = T.Devices(i)
                        Dp.InitializeTopology(T, Me, ActualDevice)
                        Subnets.Add(Dp.Name, Dp)
					End If
				End If
			End With
		Next


		Return True
	End Function

	Public Sub New()
		Subnets = New Dictionary(Of String, ClsTopSubnet)
		Subnets.Clear()
	End Sub


	Public Function GetDevice(ByVal ref As clsProject.s_Device.s_TopoTreeview) As ClsTopMaster
		Dim Dp As ClsTopSubnet
		' An empty SubSystem is looked up by CPU, the USB/TCP key. Anything else is looked up by
		' SubSystem, the DP key. Unknown paths give Nothing.
		If ref.SubSystem = "" AndAlso Subnets.ContainsKey(ref.CPU) Then
			Dp = Subnets.Item(ref.CPU)
			Return Dp.GetDevice(ref)
		ElseIf ref.SubSystem <> "" AndAlso Subnets.ContainsKey(ref.SubSystem) Then
			Dp = Subnets.Item(ref.SubSystem)
			Return Dp.GetDevice(ref)
		End If

		Return Nothing
	End Function

	Public Sub GoOffline()
		Dim Subnet As KeyValuePair(Of String, ClsTopSubnet)
		For Each Subnet In Subnets
			Subnet.Value.GoOffline()
		Next
	End Sub
End Class
