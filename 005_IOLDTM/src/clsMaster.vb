' Holds one master and its array of port objects. The constructor builds the ports from the first
' IO module of the master type and registers EventIndication with vMCI, so reported events land in
' the event queues of the ports' devices. Ports are found by id through IOL_Master_Port or by
' array position through IOL_Master_Port_byRow, and SetNbOfPorts grows or shrinks the array
' afterwards. Setting MasterConfigState also copies the value to the device of each port that has
' one.
Imports IOLDT_MC
Imports IOLDT_IODI
Imports IOLDT_CI
Imports IOLDT_D
Imports IOLDT_DC
Imports IOLDT_C

Public Class clsMaster
    Implements Master_Interface

    Private vMasterType As clsMasterType
    Private vMCI As CI
    Private vLLI As CI_LLI
    Private vMasterInstanceData As Master_Interface.clsMasterInstanceData = New Master_Interface.clsMasterInstanceData
    ''' <summary>
    ''' Starts empty (length 0), and stays empty when the master type declares configurable IO
    ''' modules.
    ''' </summary>
    Private vIOL_Master_Ports(-1) As Master_Interface.clsIOL_Master_Port
    Private vSelected As Boolean = False
    Private vMasterConfigState As Byte = 0

    Sub New(ByRef Mastertype As clsMasterType, _
                ByRef MCI As CI, _
                ByRef LLI As CI_LLI, _
                ByRef pDCtg_BL As DeviceCatalogBLInterface, _
                ByVal ProjectId As String)

        DCtg_BL = pDCtg_BL

        vMasterType = Mastertype
        vMCI = MCI
        vLLI = LLI
        vMasterInstanceData.ProjectId = ProjectId
        ' Ports are built before EventIndication is registered, so an event arriving right after
        ' registration already finds its port.
        Init_IOL_Master_Ports()
        If Not IsNothing(vMCI) Then vMCI.IOL_EventRegister(AddressOf EventIndication)

    End Sub

    ''' <summary>
    ''' An event the master reports goes into the event queue of the device on its port (CI port
    ''' number = port id), where the device's plug-in reads it (iIODI.ReadEvent).
    ''' </summary>
    Private Sub EventIndication(ByVal Port As UInteger, ByRef evt As CI.clsEvent)
        Dim P As Master_Interface.clsIOL_Master_Port = IOL_Master_Port(CInt(Port))
        ' An unknown port number or a port without a device drops the event.
        If IsNothing(P) OrElse IsNothing(P.Device) Then Exit Sub
        ' Locking the queue object serializes this enqueue with any other code that locks the same
        ' queue.
        SyncLock P.Device.EventQueue
            P.Device.EventQueue.Enqueue(evt)
        End SyncLock
    End Sub

    Public ReadOnly Property MasterType() As clsMasterType Implements Master_Interface.MasterType
        Get
            MasterType = vMasterType
        End Get
    End Property

    Public ReadOnly Property MCI() As CI Implements Master_Interface.MCI
        Get
            Return vMCI
        End Get
    End Property

    Public ReadOnly Property MasterInstanceData() As Master_Interface.clsMasterInstanceData Implements Master_Interface.MasterInstanceData
        Get
            MasterInstanceData = vMasterInstanceData
        End Get
    End Property

    ''' <summary>
    ''' Linear search by id. Ids come from the IO channel definitions or from SetNbOfPorts, so they
    ''' need not equal array positions. Returns Nothing when no port matches.
    ''' </summary>
    Public Function IOL_Master_Port(ByVal ID As Integer) As Master_Interface.clsIOL_Master_Port Implements Master_Interface.IOL_Master_Port

        For i = 0 To vIOL_Master_Ports.Length - 1
            If vIOL_Master_Ports(i).id = ID Then
                Return vIOL_Master_Ports(i)
            End If
        Next

        Return Nothing

    End Function

    Private Sub Init_IOL_Master_Ports()

        ' With configurable modules, only a message is shown and the port array is left unchanged.
        If vMasterType.ConfigureableIOModules Then
            MsgBox("system error: configurable IO Modules are not supported in this version", MsgBoxStyle.Critical, cTitel)
        Else
            ' Only the first IO module is read, with the first IOFunction of each channel. A mode
            ' text that is not a member name of eConfiguredMode makes Enum.Parse throw.
            ReDim vIOL_Master_Ports(vMasterType.IOModules(0).IOModuleType.IOChannels.Length - 1)
            Dim pM As String

            For Ch = 0 To vMasterType.IOModules(0).IOModuleType.IOChannels.Length - 1
                vIOL_Master_Ports(Ch) = New Master_Interface.clsIOL_Master_Port
                vIOL_Master_Ports(Ch).id = vMasterType.IOModules(0).IOModuleType.IOChannels(Ch).id
                vIOL_Master_Ports(Ch).ModuleName = vMasterType.IOModules(0).IOModuleType.IOChannels(Ch).moduleName
                vIOL_Master_Ports(Ch).PortName = vMasterType.IOModules(0).IOModuleType.IOChannels(Ch).portName
                vIOL_Master_Ports(Ch).PinName = vMasterType.IOModules(0).IOModuleType.IOChannels(Ch).pinName
                vIOL_Master_Ports(Ch).Physics = vMasterType.IOModules(0).IOModuleType.IOChannels(Ch).physics
                pM = vMasterType.IOModules(0).IOModuleType.IOChannels(Ch).IOFunction(0).mode
                vIOL_Master_Ports(Ch).PortMode = CType([Enum].Parse(GetType(CI.eConfiguredMode), pM), CI.eConfiguredMode)
                Dim modeDetails As New IOLDT_MC.clsMasterType.cls_iolink_modeDetails
                vIOL_Master_Ports(Ch).PortModeDetails = _
                                    modeDetails.value(vMasterType.IOModules(0).IOModuleType.IOChannels(Ch).IOFunction(0).modeDetails)
                ' Both data lengths start at 32 for every port. The go-online read path overwrites
                ' them with the master's values.
                vIOL_Master_Ports(Ch).NbOfInputData = 32
                vIOL_Master_Ports(Ch).NbOfOutputData = 32
            Next

        End If

    End Sub

    Public Function GetNbOfPorts() As Integer Implements Master_Interface.GetNbOfPorts

        Return vIOL_Master_Ports.Length

    End Function

    ''' <summary>
    ''' Existing ports keep their settings. Each new port copies port r Mod PCnt and gets module
    ''' name r \ PCnt + 1. Example with 4 ports and Nb = 10: ports 4 to 9 copy ports 0, 1, 2, 3, 0,
    ''' 1, are named "2", "2", "2", "2", "3", "3", and get ids 4 to 9. With no existing ports, new
    ''' ports stay blank except for their id. A smaller Nb drops the last ports, and Nb of 0 or less
    ''' empties the array.
    ''' </summary>
    Public Sub SetNbOfPorts(ByVal Nb As Integer) Implements Master_Interface.SetNbOfPorts

        If Nb > 0 Then

            Dim PCnt As Integer = vIOL_Master_Ports.Length

            ReDim Preserve vIOL_Master_Ports(Nb - 1)

            For r = PCnt To Nb - 1

                vIOL_Master_Ports(r) = New Master_Interface.clsIOL_Master_Port
                If PCnt > 0 Then
                    vIOL_Master_Ports(r).CopyFrom(vIOL_Master_Ports(r Mod PCnt))
                    vIOL_Master_Ports(r).ModuleName = (r \ PCnt + 1).ToString
                End If
                vIOL_Master_Ports(r).id = r

            Next
        Else

            ReDim vIOL_Master_Ports(-1)
        End If


    End Sub
    ''' <summary>
    ''' Indexes the array directly, so Row must lie between 0 and GetNbOfPorts - 1. Unlike
    ''' IOL_Master_Port, it ignores ids.
    ''' </summary>
    Public Function IOL_Master_Port_byRow(ByVal Row As Integer) As Master_Interface.clsIOL_Master_Port _
        Implements Master_Interface.IOL_Master_Port_byRow

        Return vIOL_Master_Ports(Row)


    End Function

    Public ReadOnly Property LLI() As CI_LLI Implements Master_Interface.LLI
        Get
            Return vLLI
        End Get
    End Property

    Public Property Selected() As Boolean Implements Master_Interface.Selected
        Set(ByVal value As Boolean)
            vSelected = value
        End Set

        Get
            Return vSelected
        End Get

    End Property

    Public Property MasterConfigState() As Byte Implements Master_Interface.MasterConfigState
        Get

            Return vMasterConfigState

        End Get

        Set(ByVal value As Byte)

            ' The loop below pushes each new value into MyMaster.MasterConfigStatus of every
            ' attached device. The devices therefore follow every change, including the resets to
            ' 0 while going online.
            vMasterConfigState = value

            For i = 0 To vIOL_Master_Ports.Length - 1
                If Not IsNothing(vIOL_Master_Ports(i).Device) Then

                    vIOL_Master_Ports(i).Device.MyMaster.MasterConfigStatus = value

                End If
            Next


        End Set
    End Property

End Class
