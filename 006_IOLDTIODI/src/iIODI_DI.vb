''' <summary>
''' Notifications a device control receives: port state, activation, parameter changes, events and
''' interface references.
''' </summary>
Public Interface iIODI_DI

	Sub PortStateChanged(ByVal PortState As iIODI.clsPortState)
	Sub Activate()
	Sub Deactivate()
	Sub ParameterChanged()
	Sub IOLEvent(ByVal Evt As iIODI.clsEvent)
	Sub SetIODI(ByRef pIODI As iIODI)
	Sub SetIODI_direct(ByRef pIODI_direct As iIODI_direct)

End Interface
