''' <summary>
''' Describes a device plug-in: its interface revision, the vendor and device IDs it supports, its
''' release details, and the control it supplies.
''' </summary>
Public Interface iIODI_ID

	Enum eIOLRevisionId
		V10 = &H10
		V11 = &H11
	End Enum

	Enum eInterfaceRevision
		V10 = &H10
	End Enum

	Class clsDeviceInfo
		Public VendorId As Integer = 0
		Public DeviceId As Integer = 0
		''' <summary>
		''' A new entry defaults to revision 1.1 with both IDs zero.
		''' </summary>
		Public IOLRevisionId As eIOLRevisionId = eIOLRevisionId.V11

	End Class

	Class clsDllRevisionInfo
		'ReleaseDate is given in the format yyyy-MM-dd
		Public VendorName As String = ""
		Public VendorURL As String = ""
		Public ReleaseDate As String = "2000-01-01"
		Public Copyright As String = ""
		Public Revision As String = ""
	End Class

	ReadOnly Property InterfaceRevision As eInterfaceRevision
	ReadOnly Property SupportedDevices As clsDeviceInfo()
	ReadOnly Property DllRevisionInfo As clsDllRevisionInfo
	ReadOnly Property ucIODI As clsUcIODI

End Interface
