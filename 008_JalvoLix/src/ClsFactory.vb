''' <summary>
''' Builds one ClsTopCPU for each project device whose path names itself as CPU, keys it by that
''' name, and routes GetDevice to the CPU named in a path. A repeated CPU name makes Dictionary.Add
''' throw. InitializeTopology runs only once: later calls return True until Clear takes every CPU
''' offline, empties the map and resets the flag. The constructor also calls Clear. Create goes
''' through Factory and Project rather than Me. It returns a simulation object in simulation mode,
''' and it returns a master only when GoOnline succeeds, otherwise Nothing.
''' </summary>
Public Class ClsFactory

    Private CPUs As New Dictionary(Of String, ClsTopCPU)
    Private isInitialized As Boolean

    Public Function InitializeTopology(ByRef T As clsProject, ByRef ActualDevice As clsProject.s_Device) As Boolean
        If isInitialized Then
            Return True
        End If
        CPUs.Clear()

        For i As Integer = T.Devices.GetLowerBound(0) To T.Devices.GetUpperBound(0)
            With T.Devices(i)
                If (.Path.CPU = .Path.Name) Then
                    Dim CPU As ClsTopCPU = New ClsTopCPU
                    CPU.Name = .Path.Name
                    CPU.InitializeTopology(T, ActualDevice)
                    CPUs.Add(CPU.Name, CPU)
                End If
            End With
        Next

        isInitialized = True
        Return True
    End Function

    Public Sub Clear()
        For Each deviceobject As KeyValuePair(Of String, ClsTopCPU) In CPUs
            deviceobject.Value.GoOffline()
        Next

        CPUs.Clear()
        isInitialized = False
    End Sub

    Public Function Create(ByRef Device As clsProject.s_Device) As ClsTopMaster
        Factory.InitializeTopology(Project, Device)

        Dim result As ClsTopMaster

        If Project.Simulation Then
            result = New clsOnlineSimulation
        Else
            result = Factory.GetDevice(Device.Path)
        End If

        If Not IsNothing(result) Then

            If result.GoOnline Then
                Return result
            Else
                Return Nothing
            End If
        Else

            Return Nothing
        End If

    End Function

    Public Function GetDevice(ref As clsProject.s_Device.s_TopoTreeview) As ClsTopMaster
        If (CPUs.ContainsKey(ref.CPU)) Then

            Return CPUs(ref.CPU).GetDevice(ref)
        End If

        Return Nothing

    End Function

    Public Sub New()
        Clear()
    End Sub
End Class
