''' <summary>
''' Declares a master whose topology set-up defers to ClsTopMaster. Its parameter and process-data
''' overrides have empty bodies, so each call returns its type's default value: Nothing for the byte
''' arrays and False for the Booleans.
''' </summary>
Public Class ClsBAL0x0B1B
    Inherits ClsTopMaster

    Public Overrides Function InitializeTopology(Name As String, ByRef T As clsProject, subnet As ClsTopSubnet, ByRef ActualDevice As clsProject.s_Device) As Boolean
        Return MyBase.InitializeTopology(Name, T, subnet, ActualDevice)
    End Function

    Public Overrides Function ReadParameter(Port As Integer, Index As Integer, Subindex As Integer) As Byte()
     
    End Function

    Public Overrides Function ReadProcessOutputs(Port As Integer, Pin As Integer) As Byte()
       
    End Function

    Public Overrides Function WriteProcessOutputs(Port As Integer, Bytes() As Byte) As Boolean

    End Function

    Public Overrides Function WriteParameter(Port As Integer, Index As Integer, Subindex As Integer, Bytes() As Byte) As Boolean

    End Function

    Public Overrides Function ReadProcessInputs(Port As Integer, Pin As Integer) As Byte()
    
    End Function
End Class
