Partial Public Class clsGetMasterConfig_Valvinix

    ''' <summary>
    ''' CUBE PN: every module whose submodules carry IO-Link idents (0xDDB1…, 0xDDBE…) is one IO-Link
    ''' module of four ports; its submodules in subslot order are ports 1 to 4 (see
    ''' GetSubModuleTypeCubePN). Without such a module the master keeps no ports.
    ''' </summary>
    Private Function GetMasterConfig_CubePN(ByRef Project As IOLDT_P.clsProject, _
                                            ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, _
                                            ByVal MKey As String, _
                                            ByRef DeviceItem As ClsTPF.clsDeviceItem, _
                                            ByVal Merge As Boolean) As Byte
        Dim IOLM As IOLDT_M.Master_Interface = Project.GetMaster(MKey)
        Dim IOLModules As New List(Of clsIOLModule)

        For Each ModuleItem As ClsTPF.clsModuleItem In DeviceItem.ModuleItem
            Dim Ports = ModuleItem.SubmoduleItem.Where(Function(S) InStr(S.IdentNumber, "0xDDB1") = 1 Or InStr(S.IdentNumber, "0xDDBE") = 1).OrderBy(Function(S) S.Subslot).ToArray
            If Ports.Length = 0 Then Continue For
            Dim IOLModule As New clsIOLModule With {.Slot = ModuleItem.Slot, .IdentNumber = ModuleItem.IdentNumber, _
                                                    .ModuleReference = ModuleItem.ModuleReference, .Name = ModuleItem.Name}
            For i As Integer = 0 To Math.Min(Ports.Length, IOLModule.ConfigIOL.Length) - 1
                GetSubModuleTypeCubePN(IOLModule.ConfigIOL(i), Ports(i))
            Next
            IOLModules.Add(IOLModule)
        Next

        If IOLModules.Count = 0 Then
            IOLM.SetNbOfPorts(0)
            Return 0
        End If

        Call IOLMSettings(Project, DCtg_BL, IOLM, DeviceItem, IOLModules.ToArray, eMasterT.CUBE_PN, Merge)
        Return 0
    End Function

End Class
