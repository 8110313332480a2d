' Keeps the device folder path and the selected text language as module-wide state, plus helpers
' that each write one complete XML element through a caller-supplied XmlTextWriter, carrying
' either a typed value or a single textId, menuId or name attribute.
Imports IOLDT_C
Imports IOLDT_IODI
Module modDeviceCatalog

	Friend vPathToDevices As String = ""

	Friend vLanguage As clsText.e_Language

    ''' <summary>
    ''' WriteValue formats the value according to its runtime type.
    ''' </summary>
    Public Sub WriteElementWithValue(ByRef x As Xml.XmlTextWriter, ByVal Element As String, ByVal Value As Object)
        x.WriteStartElement(Element)
        x.WriteValue(Value)
        x.WriteEndElement()
    End Sub

    Public Sub WriteElementWithTextRef(ByRef x As Xml.XmlTextWriter, ByVal Element As String, ByVal value As clsIODD.s_TextRef)
        x.WriteStartElement(Element)
        x.WriteAttributeString("textId", value.textId)
        x.WriteEndElement()
    End Sub

    ''' <summary>
    ''' value.ToString supplies the attribute text, so a Nothing value throws before the element is
    ''' closed.
    ''' </summary>
    Public Sub WriteElementWithMenuId(ByRef x As Xml.XmlTextWriter, ByVal Element As String, ByVal value As Object)
        x.WriteStartElement(Element)
        x.WriteAttributeString("menuId", value.ToString)
        x.WriteEndElement()
    End Sub

    Public Sub WriteElementWithName(ByRef x As Xml.XmlTextWriter, ByVal Element As String, ByVal value As Object)
        x.WriteStartElement(Element)
        x.WriteAttributeString("name", value.ToString)
        x.WriteEndElement()
    End Sub

End Module
