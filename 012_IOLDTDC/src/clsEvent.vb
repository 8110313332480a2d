' Event entries expose a numeric code, a type string, and a name and description resolved from
' text ids in modDeviceCatalog.vLanguage at each read. clsEventT takes the text collection to
' search at construction. This lets EventCollection pair standard events with the standard texts
' and device events with the device's own texts.
Partial Public Class clsDeviceType

    Public MustInherit Class clsEvent

        Public MustOverride ReadOnly Property code() As UInt32

        Public MustOverride ReadOnly Property type() As String

        Public MustOverride ReadOnly Property Name() As String

        Public MustOverride ReadOnly Property Description() As String

    End Class


    Public Class clsEventT
        Inherits clsEvent
        ''' <summary>
        ''' The collection searched for this event's name and description text ids.
        ''' </summary>
        Private vExtTexts As IOLDT_C.clsXML.s_ExternalTextCollection
        Private vEvt As clsIODD.s_Event
        Friend Sub New(ByRef ExtTexts As IOLDT_C.clsXML.s_ExternalTextCollection, ByRef Evt As clsIODD.s_Event)
            vExtTexts = ExtTexts
            vEvt = Evt
        End Sub


        Public Overrides ReadOnly Property code() As UInt32
            Get
                Return vEvt.code
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Return IOLDT_C.modCommon.xLib.GetInternationalText(vEvt.Description.textId, modDeviceCatalog.vLanguage, vExtTexts)
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return IOLDT_C.modCommon.xLib.GetInternationalText(vEvt.Name.textId, modDeviceCatalog.vLanguage, vExtTexts)
            End Get
        End Property

        Public Overrides ReadOnly Property type() As String
            Get
                Return vEvt.type
            End Get
        End Property

    End Class

End Class
