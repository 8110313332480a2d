''' <summary>
''' Makes mySlot return 2 for every port. After a successful base set-up, it recomputes the offsets
''' of ModuleList keys 3 up to the list's count. Each module's input and output offsets become the
''' running totals of the lengths before it, and the module is then removed and re-added under the
''' same key. For example, input lengths 4 and 2 give input offsets 0 and 4.
''' </summary>
Public Class ClsIM_Valdalio_MVK_0x0C2F
    Inherits ClsIMGeneric

    Public Overrides Function mySlot(Port As Integer) As Integer
        Return 2
    End Function

    ''' <summary>
    ''' Corrects the process data offsets
    ''' </summary>
    Public Overrides Function InitializeTopology(Name As String, ByRef T As clsProject, subnet As ClsTopSubnet, ByRef ActualDevice As clsProject.s_Device) As Boolean
        Dim resut As Boolean = MyBase.InitializeTopology(Name, T, subnet, ActualDevice)
        If resut Then
            CorrectProcessDataOffsets()
        End If
        Return resut
    End Function

    ''' <summary>
    ''' Corrects the process data offsets
    ''' </summary>
    Private Sub CorrectProcessDataOffsets()
        Dim input As Integer = 0
        Dim output As Integer = 0
        Dim temp As TModule
        For i As Integer = 3 To ModuleList.Count
            temp = ModuleList(i)
            temp.OffsetInputs = input
            temp.OffsetOutputs = output
            input += temp.InputLength
            output += temp.OutputLength
            ModuleList.Remove(i)
            ModuleList.Add(i, temp)
        Next
    End Sub

End Class
