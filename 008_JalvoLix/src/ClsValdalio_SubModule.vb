''' <summary>
''' Master for a module that sits under a separate head module. Parameter reads and writes and
''' process-input and process-output reads are forwarded to Kopfmodul together with this module's
''' slot, which mySlot finds by matching the device path against the module list. FillModuleList
''' builds one of two layouts chosen by PB_Net: one entry per configured module, or each module
''' split into four port submodules sized from the IO-Link port data. The PN getters cut a port's
''' bytes from a process image using that layout, so PB_Net must have the same value when
''' InitializeTopology runs and when they are called.
''' </summary>
Public Class ClsValdalio_SubModule
    Inherits ClsTopMaster

    ''' <summary>
    ''' Must be assigned before any delegating call, because each of those calls dereferences it.
    ''' </summary>
    Public Kopfmodul As ClsIM_Valdalio_Cube67_0xB8F
    ''' <summary>
    ''' Selects the module layout in FillModuleList and the slot arithmetic in the PN getters. It
    ''' defaults to True.
    ''' </summary>
    Public PB_Net As Boolean = True

    Public Overrides Function GoOnline() As Boolean
        Return Kopfmodul.GoOnline()
    End Function
    Public Overrides Function GoOffline() As Boolean
        Return Kopfmodul.GoOffline()
    End Function
    ''' <summary>
    ''' mySlot is recomputed on every delegated call.
    ''' </summary>
    Public Overrides Function ReadParameter(ByVal Port As Integer, ByVal Index As Integer, ByVal Subindex As Integer) As Byte()
        Return Kopfmodul.ReadParameterSub(mySlot(), Port, Index, Subindex)
    End Function
    Public Overrides Function WriteParameter(ByVal Port As Integer, ByVal Index As Integer, ByVal Subindex As Integer, ByVal Bytes() As Byte) As Boolean
        Return Kopfmodul.WriteParameterSub(mySlot(), Port, Index, Subindex, Bytes)
    End Function
    Public Overrides Function ReadProcessInputs(ByVal Port As Integer, ByVal Pin As Integer) As Byte()
        Return Kopfmodul.ReadProcessInputsSub(Me, mySlot(), Port, Pin)
    End Function
    Public Overrides Function ReadProcessOutputs(ByVal Port As Integer, ByVal Pin As Integer) As Byte()
        Return Kopfmodul.ReadProcessOutputsSub(Me, mySlot(), Port, Pin)
    End Function
    Public Overrides Function WriteProcessOutputs(ByVal Port As Integer, ByVal Bytes() As Byte) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns the slot whose ModuleReference is a prefix of the LBSModule path after its first
    ''' four characters are dropped, comparing only as many characters as the reference is long. If
    ''' a key equal to the module count exists, slots are searched as 1..Count; otherwise they are
    ''' searched as 0..Count-1, and slots outside that range are never checked. Returns 0 when
    ''' nothing matches.
    ''' </summary>
    Public Function mySlot() As Integer
        Dim MyPath As String = Invokation.Path.LBSModule
        Dim LowerBound As Integer
        Dim UpperBound As Integer
        If ModuleList.ContainsKey(ModuleList.Count) Then
            LowerBound = 1
            UpperBound = ModuleList.Count
        Else
            LowerBound = 0
            UpperBound = ModuleList.Count - 1
        End If
        For i As Integer = LowerBound To UpperBound
            If ModuleList.ContainsKey(i) Then
                Dim M As TModule = ModuleList.Item(i)
                If M.ModuleReference = Left(Mid(MyPath, 5), ModuleList.Item(i).ModuleReference.Length) Then Return i
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Recomputes offsets using the same slot range as mySlot. Each module whose Name begins with
    ''' 56752 or 56765 keeps its own offsets but resets the running sums to zero. The sums are
    ''' locals that shadow the fields, so the instance's SumInLen and SumOutLen stay unchanged.
    ''' Example: slot 1 named 56752..., slot 2 with input 2 and slot 3 with input 4 give slot 2
    ''' offset 0 and slot 3 offset 2.
    ''' </summary>
    Public Sub CorrectProcessDataOffsets()
        Dim LowerBound As Integer
        Dim UpperBound As Integer
        Dim SumInLen As Integer = 0
        Dim SumOutLen As Integer = 0
        If ModuleList.ContainsKey(ModuleList.Count) Then
            LowerBound = 1
            UpperBound = ModuleList.Count
        Else
            LowerBound = 0
            UpperBound = ModuleList.Count - 1
        End If
        For i As Integer = LowerBound To UpperBound
            If ModuleList.ContainsKey(i) Then
                Dim M As TModule = ModuleList.Item(i)
                If Left(M.Name, 5) = "56752" Or Left(M.Name, 5) = "56765" Then
                    SumInLen = 0
                    SumOutLen = 0
                Else
                    M.OffsetInputs = SumInLen
                    M.OffsetOutputs = SumOutLen
                    SumInLen += M.InputLength
                    SumOutLen += M.OutputLength
                    ' Remove then Add stores the updated structure copy under the same slot.
                    ModuleList.Remove(i)
                    ModuleList.Add(i, M)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' The base InitializeTopology calls this after the sums are reset and the lists created. The
    ''' PB_Net branch repeats the base layout unchanged.
    ''' </summary>
    Public Overrides Sub FillModuleList()
        If PB_Net Then
            Dim minslot As Integer
            Dim maxslot As Integer
            Dim a As Integer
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
                    ModuleList.Item(i) = T
                End If
            Next
        Else
            ' In this branch every module receives the same per-port layout built from
            ' IOL_Master_Ports 0 to 3. Its total lengths are the sums over those four ports.
            Dim minslot As Integer
            Dim maxslot As Integer
            Dim a As Integer
            minslot = 100
            maxslot = 0
            Dim M As TModule
            Dim InLen As Integer, OuLen As Integer
            With Invokation.Config
                For a = 0 To .Modules.Length - 1
                    M = New TModule
                    InLen = 0
                    OuLen = 0
                    ' The array has five elements, indices 0 to 4. Only 0 to 3 are filled, so
                    ' index 4 keeps zero lengths. Example: port inputs 2, 0, 4, 1 give submodule
                    ' input offsets 0, 2, 2, 6 and a module input length of 7.
                    M.SubModule = New TSubModule(4) {}

                    For b As Integer = 0 To 3
                        Dim c As Integer
                        c = b
                        M.SubModule(c).InputLength = Invokation.IOL_Master_Ports(b).Pin4.NbOfInputData
                        M.SubModule(c).OffsetInputs = InLen
                        M.SubModule(c).OffsetOutputs = OuLen
                        InLen += Invokation.IOL_Master_Ports(b).Pin4.NbOfInputData
                        OuLen += Invokation.IOL_Master_Ports(b).Pin4.NbOfOutputData
                        M.SubModule(c).OutputLength = Invokation.IOL_Master_Ports(b).Pin4.NbOfOutputData
                    Next
                    M.OutputLength = OuLen
                    M.InputLength = InLen
                    M.Name = .Modules(a).GSDinfo.Name
                    M.Reference = .Modules(a).GSDinfo.Reference
                    M.nr = a
                    M.ModuleReference = .Modules(a).ModuleReference
                    ModuleList.Add(.Modules(a).Slot, M)
                    If minslot > .Modules(a).Slot Then minslot = .Modules(a).Slot
                    If maxslot < .Modules(a).Slot Then maxslot = .Modules(a).Slot
                Next
            End With

            ' Module offsets are then assigned in slot order as in the base class. Submodule
            ' offsets therefore stay relative to their own module.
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
                    ModuleList.Item(i) = T
                End If
            Next
        End If


    End Sub
    ''' <summary>
    ''' Fields are created by InitializeTopology, not here.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' With PB_Net, each port is its own module in slot Slot + Port + 1, so slot 2, port 1 reads
    ''' slot 4. Otherwise the submodule's offset is added to the module's offset and the submodule's
    ''' length is used. In both cases bytes past the image end read as zero and a missing slot gives
    ''' one zero byte. In the submodule branch, Port 4 returns an empty array and ports outside 0 to
    ''' 4 throw IndexOutOfRangeException.
    ''' </summary>
    Public Function GetModuleInputsPN(ByVal Slot As Integer, ByVal Port As Integer, ByVal Daten() As Byte) As Byte()
        If PB_Net Then
            Slot += Port + 1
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
        Else
            If ModuleList.ContainsKey(Slot) Then
                Dim M As TModule = ModuleList.Item(Slot)
                Dim Offset As Integer = M.OffsetInputs + M.SubModule(Port).OffsetInputs
                Dim Bytes(M.SubModule(Port).InputLength - 1) As Byte
                For i As Integer = 0 To M.SubModule(Port).InputLength - 1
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
        End If

    End Function
    ''' <summary>
    ''' Output counterpart of GetModuleInputsPN with the same slot arithmetic. In the PB_Net branch
    ''' the port module's whole output range is returned.
    ''' </summary>
    Public Function GetModuleOutputsPN(ByVal Slot As Integer, ByVal Port As Integer, ByVal Daten() As Byte) As Byte()
        If PB_Net Then
            Slot += Port + 1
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
        Else
            If ModuleList.ContainsKey(Slot) Then
                Dim M As TModule = ModuleList.Item(Slot)
                Dim Offset As Integer = M.OffsetOutputs + M.SubModule(Port).OffsetOutputs
                Dim Bytes(M.SubModule(Port).OutputLength - 1) As Byte
                For i As Integer = 0 To M.SubModule(Port).OutputLength - 1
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
        End If
    End Function
End Class
