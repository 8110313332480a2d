' Constructors for the wrappers of standard variable references. Each one looks up the standard
' variable named by the reference id in the device's standard definitions, hands it to the base
' class, and keeps the device, reference and variable in its own fields for the overriding
' getters. clsVProcessData also keeps the active process data index.
Partial Public Class clsDeviceType

    Partial Public Class clsStdVariableRef
        ''' <summary>
        ''' The standard variable named by the reference's id gives the base variable.
        ''' </summary>
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef SVR As clsIODD.s_StdVariableRef)
            MyBase.New(DeviceT, DeviceT.StdDef.GetStdVariable(SVR.id))
            vDT = DeviceT
            vSVR = SVR
            vSV = DeviceT.StdDef.GetStdVariable(SVR.id)
        End Sub
    End Class

    Partial Public Class clsVProcessData
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef SVR As clsIODD.s_StdVariableRef, ByVal ActivePDIndex As Integer)
            MyBase.New(DeviceT, DeviceT.StdDef.GetStdVariable(SVR.id))
            vDT = DeviceT
            vSVR = SVR
            vSV = DeviceT.StdDef.GetStdVariable(SVR.id)
            vActivePDIndex = ActivePDIndex
        End Sub
    End Class

    Partial Public Class clsStdSimpleDatatypeRef
        ''' <summary>
        ''' The standard variable's inline datatype, or the datatype its DatatypeRef names.
        ''' </summary>
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef SVR As clsIODD.s_StdVariableRef, ByRef SV As clsIODD.s_Variable)
            ' The reference's fixed length restriction goes to the base so that its fixedLength
            ' honours it. No extra single values or ranges are passed, because the subclass merges
            ' those itself.
            MyBase.New(DeviceT, If(SV.Datatype.xsitype <> clsIODD.eDataTypeT.none, SV.Datatype, DeviceT.GetDataType(SV.DatatypeRef.datatypeId)), _
                       SVR.fixedLengthRestriction, Nothing, Nothing)
            vDT = DeviceT
            vSVR = SVR
            vSV = SV
        End Sub
    End Class

End Class
