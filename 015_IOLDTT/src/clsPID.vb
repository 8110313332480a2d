' Holds the vendor name, tool descriptions and conformance class of a tool and writes them as an
' indented UTF-8 XML program-interface description. The fields start with placeholder values from
' their initialisers and the constructor. The properties read and replace those values, and
' Write_PID writes whatever they hold at the moment it is called.
Option Explicit On
Option Strict On
Imports System.Text
Public Class clsPID
    ''' <summary>
    ''' Numbered 1 to 3; Write_PID writes the member name, such as C1, not the number.
    ''' </summary>
    Public Enum eTCIConformanceClass
        C1 = 1
        C2 = 2
        C3 = 3
    End Enum
    Public Structure sToolDescription
        Dim Name As String
        Dim Description As String
        Dim Language As String
    End Structure
    Private vVendorName As String = "VendorName"
    Private vToolDescription() As sToolDescription = Nothing
    Private vTCIConformanceClass As eTCIConformanceClass = eTCIConformanceClass.C1
    Public Sub New()
        ' Seeds one placeholder entry in English, so a freshly created object already writes a
        ' ToolDescription element.
        ReDim vToolDescription(0)
        vToolDescription(0).Name = "ToolName"
        vToolDescription(0).Description = "ToolDescription"
        vToolDescription(0).Language = "en"
    End Sub
    ''' <summary>
    ''' Sets/gets the Vendorname
    ''' </summary>
    ''' <value>Name of Vendor</value>
    ''' <returns>Name of Vendor</returns>
    Public Property VendorName() As String
        Get
            Return vVendorName
        End Get
        Set(ByVal value As String)
            vVendorName = value
        End Set
    End Property
    ''' <summary>
    ''' Sets/gets the ToolDescription
    ''' </summary>
    ''' <value>Structure sToolDescription</value>
    ''' <returns>Structure sToolDescription</returns>
    Public Property ToolDescription() As sToolDescription()
        Get
            Return vToolDescription
        End Get
        Set(ByVal value As sToolDescription())
            vToolDescription = value
        End Set
    End Property
    ''' <summary>
    ''' Sets/gets the TCIConformanceClass
    ''' </summary>
    ''' <value>Enumeration eTCIConformanceClass</value>
    ''' <returns>Enumeration eTCIConformanceClass</returns>
    Public Property TCIConformanceClass() As eTCIConformanceClass
        Get
            Return vTCIConformanceClass
        End Get
        Set(ByVal value As eTCIConformanceClass)
            vTCIConformanceClass = value
        End Set
    End Property
    ''' <summary>
    ''' Writes the PID-File
    ''' </summary>
    ''' <returns>True, if no error happened.</returns>
    Public Function Write_PID(ByVal PathToPID As String) As Boolean
        ' The parameterless UTF8Encoding does not emit a byte order mark.
        Dim UTF = New UTF8Encoding
        Dim FunktionReturn As Boolean = True
        Dim objWriter As System.Xml.XmlTextWriter
        ' Only the creation of the writer is guarded: if the constructor throws, for example for
        ' an unreachable path, the function returns False and no file is written.
        Try
            objWriter = New System.Xml.XmlTextWriter(PathToPID, UTF)
        Catch
            Write_PID = False
            Exit Function
        End Try

        With objWriter
            .Formatting = System.Xml.Formatting.Indented
            .Indentation = 4
            .WriteStartDocument()
            .WriteStartElement("ProgramInterface")
            .WriteAttributeString("xmlns", "http://www.profibus.com/TCI/2006/03/PID")
            .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            .WriteAttributeString("xmlns:prim", "http://www.profibus.com/TCI/2006/03/Primitives")
            .WriteAttributeString("xsi:schemaLocation", "http://www.profibus.com/TCI/2006/03/PID TCI-PID-V1.1.xsd")

            .WriteStartElement("prim:DocumentInfo")
            .WriteAttributeString("Version", "1.1")
            .WriteEndElement()
            .WriteStartElement("General")
            .WriteAttributeString("VendorName", vVendorName)
            ' Each tool description becomes its own element inside General; with no array, the
            ' element is left out, the file is still completed, and False is returned.
            If IsNothing(vToolDescription) = False Then
                Dim td As sToolDescription
                For Each td In vToolDescription
                    .WriteStartElement("ToolDescription")
                    .WriteAttributeString("ToolName", td.Name)
                    .WriteAttributeString("ToolDescription", td.Description)
                    .WriteAttributeString("xml:lang", td.Language)
                    .WriteEndElement()  'ToolDescription
                Next
            Else
                FunktionReturn = False
            End If
            .WriteStartElement("InvocationPrefix")
            .WriteAttributeString("Name", "/")
            .WriteEndElement()  'InvocationPrefix
            .WriteEndElement()  'General

            .WriteStartElement("ConformanceClass")
            ' ToString on the enum gives its member name, so the default writes Name="C1".
            .WriteAttributeString("Name", vTCIConformanceClass.ToString)
            .WriteStartElement("OptionalFeature")
            .WriteAttributeString("Name", "UsesMultipleDeviceInformation")
            .WriteEndElement()  'OptionalFeature
            .WriteEndElement()  'ConformanceClass

            .WriteEndElement()  'ProgramInterface
            ' Close flushes the indented output and releases the file; the result of the
            ' tool-description check is then returned.
            .Close()
        End With

        Return FunktionReturn
    End Function
End Class
