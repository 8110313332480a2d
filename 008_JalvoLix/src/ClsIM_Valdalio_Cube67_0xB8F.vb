''' <summary>
''' Builds, keeps and serves submodules for one device. After the base set-up, InitializeTopology
''' creates a ClsValdalio_SubModule for each project device whose Path.Device equals Name and that
''' has a non-empty LBSModule and at least one IOL port. It links the submodule back here, runs its
''' CorrectProcessDataOffsets, keys it by LBSModule and sets it as that device's Config.Master. A
''' repeated key makes Dictionary.Add throw. GetDevice looks submodules up by the same key. The Sub
''' parameter methods store Slot in actualSlot, which mySlot returns, before running the inherited
''' request. The Sub process methods read index 200 at subslot Port + 1.
''' </summary>
Public Class ClsIM_Valdalio_Cube67_0xB8F
    Inherits ClsIMGeneric

    Public SubMaster As New Dictionary(Of String, ClsValdalio_SubModule)

    Private myDPNet As ClsTopSubnetDP

    ''' <summary>
    ''' Return true if communication is performed by piggy back
    ''' </summary>
    ''' <returns> By Default true</returns>
    Public Overridable Function isPB() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Initialize all subtopologies
    ''' </summary>
    Public Overrides Function InitializeTopology(Name As String, ByRef T As clsProject, subnet As ClsTopSubnet, ByRef ActualDevice As clsProject.s_Device) As Boolean
        Dim res As Boolean = MyBase.InitializeTopology(Name, T, subnet, ActualDevice)
        If res Then
            myDPNet = subnet
        End If
        ' collect all SubStations
        For i As Integer = T.Devices.GetLowerBound(0) To T.Devices.GetUpperBound(0)
            With T.Devices(i)
                Dim remove As Boolean = False

                If IsNothing(.IOL_Master_Ports) Then
                    remove = True

                ElseIf .IOL_Master_Ports.Length = 0 Then
                    remove = True
                End If

                If (.Path.Device = Name And .Path.LBSModule <> "") And (Not remove) Then
                    Dim newSubMaster As New ClsValdalio_SubModule
                    newSubMaster.PB_Net = isPB()
                    newSubMaster.Kopfmodul = Me
                    newSubMaster.Invokation = T.Devices(i)
                    newSubMaster.InitializeTopology(.Path.LBSModule, T, myDPNet, ActualDevice)
                    newSubMaster.CorrectProcessDataOffsets()
                    SubMaster.Add(.Path.LBSModule, newSubMaster)
                    .Config.Master = newSubMaster
                End If
            End With
        Next
        Return res
    End Function


    ''' <summary>
    ''' Clear the list of stations
    ''' </summary>
    Public Sub New()
        SubMaster.Clear()
    End Sub

    Public Overrides Function GetDevice(ByRef ref As clsProject.s_Device.s_TopoTreeview) As ClsTopMaster
        If SubMaster.ContainsKey(ref.LBSModule) Then
            Return SubMaster(ref.LBSModule)
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Cube 20 is used for the Komstack -> Subslot offset
    ''' </summary>
    Private actualSlot As Integer
    Public Overrides Function mySlot(Port As Integer) As Integer
        Return actualSlot
    End Function


    Public Function ReadParameterSub(Slot As Integer, Port As Integer, Index As Integer, Subindex As Integer) As Byte()
        actualSlot = Slot
        ReadParameterSub = MyBase.ReadParameter(Port, Index, Subindex)
    End Function

    Public Function WriteParameterSub(Slot As Integer, Port As Integer, Index As Integer, Subindex As Integer, Bytes() As Byte) As Boolean
        actualSlot = Slot
        WriteParameterSub = MyBase.WriteParameter(Port, Index, Subindex, Bytes)
    End Function

    ''' <summary>
    ''' All Cube have a Slot capacity of 255 Bytes
    ''' </summary>
    Public Overrides Function mycap() As Integer
        Return &HFF
    End Function

    Public Function ReadProcessInputsSub(ByRef master As ClsValdalio_SubModule, Slot As Integer, Port As Integer, Pin As Integer) As Byte()

        Dim PDIN As Byte()

        Dim result As Byte() = New Byte(31) {}

        Dim ErrResult As Integer
        For i As Integer = 0 To 31
            result(i) = &H0
        Next
        PDIN = DP_Read(Slot, Port + 1, &HC8, ErrResult)

        If Not IsNothing(PDIN) Then
            If (PDIN.Length > PDIN(0)) Then
                Dim Bytes(PDIN(0) - 1) As Byte
                For i As Integer = 1 To PDIN(0)
                    Bytes(i - 1) = PDIN(i)
                Next
                result = master.GetModuleInputsPN(Slot, Port, Bytes)
            Else
                Return result
            End If
        Else
            Return result
        End If
        Return result
    End Function

    Public Function ReadProcessOutputsSub(ByRef master As ClsValdalio_SubModule, Slot As Integer, Port As Integer, Pin As Integer) As Byte()

        Dim PDIN As Byte()
        Dim result As Byte() = New Byte(31) {}
        Dim ErrResult As Integer
        For i As Integer = 0 To 31
            result(i) = &H0
        Next
        PDIN = DP_Read(Slot, Port + 1, 200, ErrResult)

        If Not IsNothing(PDIN) Then

            If (PDIN.Length > PDIN(0) + 1) Then

                If (PDIN.Length > PDIN(0) + 1 + PDIN(PDIN(0) + 1)) Then

                    Dim Bytes(PDIN(PDIN(0) + 1) - 1) As Byte
                    For i As Integer = 1 To PDIN(PDIN(0) + 1)
                        Bytes(i - 1) = PDIN(i + PDIN(0) + 1)
                    Next
                    result = master.GetModuleOutputsPN(Slot, Port, Bytes)
                Else
                    Return result
                End If


            Else
                Return result
            End If
        Else
            Return result
        End If
        Return result
    End Function

End Class
