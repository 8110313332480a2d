' Holds one variable's values, all built from its IODD type: a default set, the current value that
' callers see, and three further sets of the same shape. The constructor fills the defaults first
' and then clears every set, passing the defaults to each.
Imports IOLDT_DC

Partial Public Class clsVariableInstance
    Private vDefaultValue As clsVariableInstanceValue
    Private vValue As clsVariableInstanceValue
    Private vValue_Changed As clsVariableInstanceValue
    Private vValue_Check As clsVariableInstanceValue
    Private vValue_Set2 As clsVariableInstanceValue
    Public varType As clsDeviceType.clsVariable
    ''' <summary>
    ''' InitDefaultValue must run before ClearInstance, since each Clear receives the default set it
    ''' fills.
    ''' </summary>
    Public Sub New(ByRef variable As clsDeviceType.clsVariable)
        varType = variable
        vDefaultValue = New clsVariableInstanceValue(varType)
        InitDefaultValue()
        vValue = New clsVariableInstanceValue(varType)
        vValue_Changed = New clsVariableInstanceValue(varType)
        vValue_Check = New clsVariableInstanceValue(varType)
        vValue_Set2 = New clsVariableInstanceValue(varType)
        ClearInstance()

    End Sub
    ''' <summary>
    ''' Records and arrays both count as complex; only SimpleDataTypeT does not.
    ''' </summary>
    Public ReadOnly Property IsComplexDataType() As Boolean
        Get
            If varType.Datatype.ComplexDataTypeT = clsDeviceType.eComplexDataType.SimpleDataTypeT Then Return False Else Return True
        End Get
    End Property
    Public ReadOnly Property subindexAccessSupported() As Boolean
        Get
            Return varType.Datatype.subindexAccessSupported
        End Get
    End Property
    Private Sub ClearInstance()
        vValue.Clear(vDefaultValue)
        vValue_Changed.Clear(vDefaultValue)
        vValue_Check.Clear(vDefaultValue)
        vValue_Set2.Clear(vDefaultValue)
    End Sub
    ''' <summary>
    ''' Only the current value is reset; the other sets keep their contents.
    ''' </summary>
    Public Sub ResetValueToFactorySettings()
        vValue.ResetValueToFactorySettings(vDefaultValue)
    End Sub

    Public ReadOnly Property Value() As clsVariableInstanceValue
        Get
            Return vValue
        End Get
    End Property

    ''' <summary>
    ''' A slot with a default value from the IODD (the variable's, or for records and arrays each
    ''' item's) starts initial with it; the others, and the whole-record slot, start empty.
    ''' </summary>
    Private Sub InitDefaultValue()
        Dim IVs() As clsVariableInstanceItemValue = vDefaultValue.InstanceItemValues
        For i As Integer = 0 To IVs.Length - 1
            ' Slot i of a complex type takes RecordItem(i - 1) because slot 0 is the whole value.
            ' A record with two items has slots 0 to 2, and slot 2 takes RecordItem(1)'s default.
            Dim def As String = If(IsComplexDataType, If(i = 0, Nothing, varType.Datatype.RecordItem(i - 1).defaultValue), varType.defaultValue)
            If Not String.IsNullOrEmpty(def) Then
                IVs(i).Value = def
                IVs(i).State = e_VariableState.initial
            End If
        Next
    End Sub
End Class
