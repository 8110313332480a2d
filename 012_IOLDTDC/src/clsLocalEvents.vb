' Builds a fixed table of event definitions when constructed and exposes it through the public
' Events array, typed as the base event class. The constructor calls AddEvent once per entry, and
' AddEvent grows the array by one and appends an instance of the private subclass. That subclass
' only stores the code, type, name and description it was given and returns them through
' overridden read-only properties.
Imports IOLDT_C

Public Class clsLocalEvents
    ''' <summary>
    ''' Starts empty so that the first AddEvent call produces a one-element array. Entries keep the
    ''' order they were added in, so an entry's position is not its code.
    ''' </summary>
    Public Events() As IOLDT_DC.clsDeviceType.clsEvent = {}
    Public Sub New()
        ' Codes rise but skip values, so finding an event by code means searching the array: code
        ' 2 is at index 0 and code 12 at index 1. An empty string means that entry has no
        ' description.
        AddEvent(2, "Error", "telegram check", "incorrect PDU was received")
        AddEvent(12, "Notification", "PD valid", "changed")
        AddEvent(16, "Error", "device lost", "")
        AddEvent(26, "Error", "wrong cycle time", "MasterCycleTime does not fit to MinCycleTime")
        AddEvent(27, "Notification", "Retry", "")
        AddEvent(30, "Error", "L+ short cut", "")
        AddEvent(31, "Error", "under voltage module sensor power supply", "")
        AddEvent(32, "Error", "under voltage module actuator power supply", "")
        AddEvent(33, "Error", "L+ under voltage", "")
        AddEvent(35, "Error", "fallback", "")
        AddEvent(36, "Error", "preoperate", "")
        AddEvent(40, "Error", "DS Ready No Change", "")
        AddEvent(41, "Error", "DS Fault Ident", "")
        AddEvent(42, "Error", "DS Fault Size", "")
        AddEvent(43, "Error", "DS Fault Upload", "")
        AddEvent(44, "Error", "DS Fault Download", "")
        AddEvent(47, "Error", "DS Fault DeviceLocked", "")
        AddEvent(50, "Error", "DS Ready Download", "")
        AddEvent(51, "Error", "DS Ready Upload", "")
        AddEvent(64, "Error", "IL PDIn Length", "configured process data input length too short")
        AddEvent(65, "Error", "IL PDOut Length", "configured process data output length too short")
        AddEvent(66, "Error", "IL Revision", "")
        AddEvent(67, "Error", "IL Wrong Vendor ID", "")
        AddEvent(68, "Error", "IL Wrong Device ID", "")
        AddEvent(69, "Error", "IL Wrong Vendor ID 1.0", "")
        AddEvent(70, "Error", "IL Wrong Device ID 1.0", "")
        AddEvent(71, "Error", "IL Serial Number", "wrong serial number")
        AddEvent(72, "Error", "IL Cycle Time", "cycle time not matching")
    End Sub


    Private Sub AddEvent(ByVal pcode As UInteger, ByVal pType As String, ByVal pName As String, ByVal pDescription As String)
        ' VB takes the upper bound here, so Length 0 becomes bound 0 with one slot, and Length 5
        ' becomes bound 5 with six slots. Preserve copies the existing entries on each call.
        ReDim Preserve Events(Events.Length)
        Events(Events.Length - 1) = New clsLocalEventT(pcode, pType, pName, pDescription)
    End Sub


    Private Class clsLocalEventT
        Inherits IOLDT_DC.clsDeviceType.clsEvent
        Private vcode As UInteger
        Private vtype As String
        Private vName As String
        Private vDescription As String

        ''' <summary>
        ''' Stores the values as given, with no checks on code range or duplicates.
        ''' </summary>
        Public Sub New(ByVal pcode As UInteger, ByVal ptype As String, ByVal pName As String, ByVal pDescription As String)
            vcode = pcode
            vtype = ptype
            vName = pName
            vDescription = pDescription
        End Sub

        ''' <summary>
        ''' Each override returns its stored value unchanged.
        ''' </summary>
        Public Overrides ReadOnly Property code() As UInteger
            Get
                Return vcode
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Return vDescription
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return vName
            End Get
        End Property

        Public Overrides ReadOnly Property type() As String
            Get
                Return vtype
            End Get
        End Property
    End Class
End Class
