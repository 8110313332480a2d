' Error type entries carry a numeric additional code plus a name and description, resolved from
' text ids into modDeviceCatalog.vLanguage on every read. The two implementations differ only in
' which text collection they search: clsErrorT uses the standard definitions reached through the
' device, and clsStdError uses a standard definitions object handed in directly. Because the
' lookup happens on read, a change of the language variable shows on the next access.
Partial Public Class clsDeviceType

    Public MustInherit Class clsErrorType

        Public MustOverride ReadOnly Property additionalCode() As UInt32

        Public MustOverride ReadOnly Property Name() As String

        Public MustOverride ReadOnly Property Description() As String

    End Class


    ''' <summary>
    ''' ErrorCollection wraps both standard and device-defined error types in this class, so both
    ''' kinds resolve their texts through the standard definitions' collection.
    ''' </summary>
    Public Class clsErrorT
        Inherits clsErrorType

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vErr As clsIODD.s_ErrorType
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef Err As clsIODD.s_ErrorType)
            vDT = DeviceT
            vErr = Err
        End Sub

        Public Overrides ReadOnly Property additionalCode() As UInt32
            Get
                Return vErr.additionalCode
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Return IOLDT_C.modCommon.xLib.GetInternationalText(vErr.Description.textId, modDeviceCatalog.vLanguage, vDT.StdDef.ExternalTextCollection)
            End Get
        End Property


        Public Overrides ReadOnly Property Name() As String
            Get
                Return IOLDT_C.modCommon.xLib.GetInternationalText(vErr.Name.textId, modDeviceCatalog.vLanguage, vDT.StdDef.ExternalTextCollection)
            End Get
        End Property


    End Class

    ''' <summary>
    ''' Needs only the standard definitions, so it can be built without a device.
    ''' </summary>
    Public Class clsStdError
        Inherits clsErrorType

        Private vStdDef As clsIODDStdDefinitions
        Private vErr As clsIODD.s_ErrorType
        Friend Sub New(ByRef StdDef As clsIODDStdDefinitions, ByRef Err As clsIODD.s_ErrorType)
            vStdDef = StdDef
            vErr = Err
        End Sub


        Public Overrides ReadOnly Property additionalCode() As UInt32
            Get
                Return vErr.additionalCode
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Return IOLDT_C.modCommon.xLib.GetInternationalText(vErr.Description.textId, modDeviceCatalog.vLanguage, vStdDef.ExternalTextCollection)
            End Get
        End Property


        Public Overrides ReadOnly Property Name() As String
            Get
                Return IOLDT_C.modCommon.xLib.GetInternationalText(vErr.Name.textId, modDeviceCatalog.vLanguage, vStdDef.ExternalTextCollection)
            End Get
        End Property

    End Class

End Class
