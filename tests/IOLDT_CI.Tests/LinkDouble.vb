''' <summary>Test helper: a serial master behind the CI_LLI calls; what is sent on the wire goes to
''' Take, answers go back through Rec.</summary>
Friend MustInherit Class LinkDouble
    Implements CI_LLI
    Protected Rec As CI_LLI.LLI_ReceiveCon

    Protected MustOverride Sub Take(ByVal Data() As Byte)

    Public Function LLI_Connect(CommRef As String, baudrate As UInteger, ProtocolRevision As String, drec As CI_LLI.LLI_ReceiveCon, ddis As CI_LLI.LLI_DisconnectCon) As CI.eError Implements CI_LLI.LLI_Connect
        Rec = drec
        Return CI.eError.success
    End Function
    Public Function LLI_SendReq(CommRef As String, ByRef Data() As Byte) As CI.eError Implements CI_LLI.LLI_SendReq
        Take(Data.ToArray)
        Return CI.eError.success
    End Function
    Public Function LLI_IsConnected(CommRef As String) As Boolean Implements CI_LLI.LLI_IsConnected
        Return Not IsNothing(Rec)
    End Function
    Public Sub LLI_Disconnect(CommRef As String) Implements CI_LLI.LLI_Disconnect
    End Sub
    Public Sub LLI_GetMasterInfoReq(CommRef As String, d As CI_LLI.LLI_GetMasterInfoCon) Implements CI_LLI.LLI_GetMasterInfoReq
    End Sub
    Public Sub LLI_MasterDiscoveryGetReq(CommRef As String, ByRef IOLMasters As CI_LLI.clsMasterDiscoveryList, d As CI_LLI.LLI_MasterDiscoveryGetCon) Implements CI_LLI.LLI_MasterDiscoveryGetReq
    End Sub
    Public Sub LLI_MasterDiscoverySetReq(CommRef As String, ByRef DiscoverySet As CI_LLI.clsMasterDiscoverySet, d As CI_LLI.LLI_MasterDiscoverySetCon) Implements CI_LLI.LLI_MasterDiscoverySetReq
    End Sub
    Public Sub LLI_MasterDiscoveryBlinkReq(CommRef As String, d As CI_LLI.LLI_MasterDiscoveryBlinkCon) Implements CI_LLI.LLI_MasterDiscoveryBlinkReq
    End Sub
    Public Function Open() As Boolean Implements CI_LLI.Open
        Return True
    End Function
    Public Function Install() As Boolean Implements CI_LLI.Install
        Return True
    End Function
End Class

''' <summary>Test helper: a LinkDouble that answers what is sent on a thread of its own, one
''' telegram after another, as a master's receive thread hands them on.</summary>
Friend MustInherit Class ServedLinkDouble
    Inherits LinkDouble
    Private ReadOnly Wire As New Concurrent.BlockingCollection(Of Byte())

    Public Sub New()
        Dim t As New Threading.Thread(Sub()
                                          For Each f() As Byte In Wire.GetConsumingEnumerable()
                                              Serve(f)
                                          Next
                                      End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Protected MustOverride Sub Serve(ByVal f() As Byte)

    Protected Overrides Sub Take(ByVal Data() As Byte)
        Wire.Add(Data)
    End Sub
End Class
