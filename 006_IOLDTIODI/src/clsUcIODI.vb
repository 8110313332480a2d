''' <summary>
''' Base user control that receives port notifications and gives byte-level variable access by index
''' and subindex. Its iIODI_DI handlers are empty overridables, so a derived control fills in only
''' the ones it needs. SetIODI_direct stores the pass-through channel, and ReadVariable and
''' WriteVariable forward to it. SetIODI_direct must run first; until then both calls do nothing.
''' </summary>
Public Class clsUcIODI ' base class for ucIODI
	Inherits System.Windows.Forms.UserControl
	Implements iIODI_DI, iIODI_direct

    Public Overridable Sub IOLEvent(ByVal Evt As iIODI.clsEvent) Implements iIODI_DI.IOLEvent
    End Sub

    Public Overridable Sub ParameterChanged() Implements iIODI_DI.ParameterChanged
    End Sub

    Public Overridable Sub PortStateChanged(ByVal PortState As iIODI.clsPortState) Implements iIODI_DI.PortStateChanged
    End Sub


    ''' <summary>
    ''' Empty here: this base does not keep the iIODI reference, so a derived control that needs it
    ''' must store it in its own override.
    ''' </summary>
    Public Overridable Sub SetIODI(ByRef pIODI As iIODI) Implements iIODI_DI.SetIODI
    End Sub


    Private vIODI_direct As iIODI_direct

    ''' <summary>
    ''' Kept for ReadVariable/WriteVariable below; an override calls MyBase to keep it.
    ''' </summary>
    Public Overridable Sub SetIODI_direct(ByRef pIODI_direct As iIODI_direct) Implements iIODI_DI.SetIODI_direct
        vIODI_direct = pIODI_direct
    End Sub
    Public Overridable Sub Activate() Implements iIODI_DI.Activate
    End Sub

    Public Overridable Sub Deactivate() Implements iIODI_DI.Deactivate
    End Sub

    '===================================================================
    'useful functions for addressing Communication Channel 1 (ISDU-Pass-Through) 
    'To be used with iIODI_direct
    '===================================================================

    Public Function WriteVariable(ByVal Index As Integer, ByVal Subindex As Integer, ByVal Data() As Byte) As UShort Implements iIODI_direct.WriteVariable
        ' The call passes through unchanged. If no channel is set, the function ends without
        ' Return and yields 0, the UShort default.
        If Not IsNothing(vIODI_direct) Then Return vIODI_direct.WriteVariable(Index, Subindex, Data)
    End Function

    Public Function ReadVariable(ByVal Index As Integer, ByVal Subindex As Integer, ByRef Data() As Byte) As UShort Implements iIODI_direct.ReadVariable
        ' Data is ByRef, so the channel fills the caller's array. If no channel is set, Data stays
        ' as passed and the result is 0.
        If Not IsNothing(vIODI_direct) Then Return vIODI_direct.ReadVariable(Index, Subindex, Data)
    End Function

End Class
