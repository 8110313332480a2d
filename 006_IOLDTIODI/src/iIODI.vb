Public Interface iIODI
	'----------------------------------------------------------------------------------
	'Methods
	'----------------------------------------------------------------------------------
	Function GetPortState() As clsPortState
	Sub SetWriteMode(ByVal WriteMode As eWriteMode)
	Function ReadProcessData() As clsProcessData
	''' <summary>
	''' Two overloads take either raw output bytes or per-item strings, with PDvalid passed
	''' alongside either form.
	''' </summary>
	Function WriteProcessDataOutput(ByVal Outputs() As Byte, ByVal PDvalid As Boolean) As eIODIError
	Function WriteProcessDataOutput(ByVal OutputItems() As String, ByVal PDvalid As Boolean) As eIODIError
	Function ReadVariable(ByVal ItemName As String, ByRef ItemValue As clsItemValue, ByVal ReadFromDevice As Boolean) As eIODIError
	Function ReadVariable(ByVal Index As Integer, ByVal Subindex As Integer, ByRef ItemValue As clsItemValue, ByVal ReadFromDevice As Boolean) As eIODIError
	''' <summary>
	''' ByRef lets the implementation hand back a changed ItemValue string; pass a variable, not a
	''' literal, to see it.
	''' </summary>
	Function WriteVariable(ByVal ItemName As String, ByRef ItemValue As String, ByVal direct As Boolean, Optional ByVal DisableAutoUpload As Boolean = False) As eIODIError
	Function WriteVariable(ByVal Index As Integer, ByVal Subindex As Integer, ByRef ItemValue As String, ByVal direct As Boolean, Optional ByVal DisableAutoUpload As Boolean = False) As eIODIError
	Function Command(ByVal ItemName As String, ByRef ItemValue As String, Optional ByVal DisableAutoUpload As Boolean = False) As eIODIError
	Function Command(ByVal Index As Integer, ByVal Subindex As Integer, ByRef ItemValue As String, Optional ByVal DisableAutoUpload As Boolean = False) As eIODIError
	Function ReadEvent() As clsEvent

	'----------------------------------------------------------------------------------
	'Classes
	'----------------------------------------------------------------------------------

	Class clsPortState
		Public CommState As eCommState
		Public OnlineParAccess As eOnlineParAccess
		Public PDAccess As ePDAccess
		Public WriteMode As eWriteMode
		Public UserRole As eUserRole
		Public Language As String
		Public IODDLanguage As String
		Public IODD As String
		Public VendorID As Integer
		Public DeviceID As Integer
		Public ProductID As String
		Public IOLRevision As eIOLRevision
	End Class

	Class clsProcessData
		Public Inputs() As Byte
		Public InputItems() As String
		Public PDInputValid As Boolean
		Public Outputs() As Byte
		Public OutputItems() As String
		Public PDOutputValid As Boolean
	End Class

	Class clsEvent
		Public Mode As String
		Public Type As String
		Public PDValid As Boolean
		Public Code As String
		Public Name As String
		Public Description As String  'COMM: special e_IODIError code
		Public appeared As Date
	End Class

	''' <summary>
	''' These initializers matter because e_VariableState starts at 1, so an unset state field would
	''' hold 0, which is no member.
	''' </summary>
	Class clsItemValue
		Public value As String = ""
		Public state As e_VariableState = e_VariableState.empty
		Public Err As UShort = 0

	End Class

	'----------------------------------------------------------------------------------
	'Enums
	'----------------------------------------------------------------------------------
	Enum eCommState
		nc
		preoperate
		operate
		SIO
		' The names the device's plug-in interface uses
		NOCOMM = nc
		COM = operate
	End Enum

	Enum eOnlineParAccess
		rw
		ro
		na
	End Enum

	Enum ePDAccess
		na
		ro
		rw
	End Enum

	Enum eWriteMode
		block
		direct
	End Enum

	''' <summary>
	''' Numbers run opposite to declaration order, so specialist is lowest (0) and observer highest
	''' (2) in numeric comparisons.
	''' </summary>
	Enum eUserRole
		observer = 2
		maintenance = 1
		specialist = 0
		userObservatorRole = observer
		userMaintenanceRole = maintenance
		userSpecialistRole = specialist
	End Enum

	Enum e_VariableState
		empty = 1
		initial = 2
		database = 3
		device = 4
		changed = 5
		readerror = 6
		writeerror = 7
		no_error = empty
	End Enum

	Enum eIODIError
		ok
		variableDoesNotExist
		itemDoesNotExist
		notARecord
		notAnArray
		isRecord
		isArray
		syntax
		notValid
		timeout
		Var_Modify_access_deniedError
		' The names the device's plug-in interface uses
		no_error = ok
		Variable_Not_Found = variableDoesNotExist
		Recorditem_Not_Found = itemDoesNotExist
		no_record = notARecord
		no_array = notAnArray
		SyntaxError = syntax
		NoNumber_Or_SizeZero = notValid
		''' <summary>
		''' The jump to 100 leaves 11 to 99 unused; ok is 0, so zero means success.
		''' </summary>
		internalError = 100                    'COMM: special code

	End Enum

	''' <summary>
	''' Same values as iIODI_ID.eIOLRevisionId, but a distinct type, so map between them by value.
	''' </summary>
	''' <summary>
	''' Inspection level of a port (low four bits): vendor ID, device ID and serial number are
	''' checked, the master's IDENTICAL (CI.eInspectionLevel).
	''' </summary>
	Enum eInspectionLevel
		VendorIdDeviceIdSerial = 2
	End Enum

	''' <summary>
	''' The parts spell the revisions several ways; every 1.0 name is V10, every 1.1 name V11, and
	''' an unknown revision or no device is 0. rev_1_0_1 (IODD 1.0.1) is the IODD of a 1.0 device.
	''' </summary>
	Enum eIOLRevision
		unknown = 0
		noDevice = 0
		_UNKNOWN_ = 0
		V10 = &H10
		V1_0 = &H10
		V1_0_1 = &H10
		T1_0_1 = &H10
		rev_1_0_1 = &H10
		V11 = &H11
		V1_1 = &H11
		V_11 = &H11
		T1_1_1 = &H11
		Revision_V11 = &H11
	End Enum

End Interface
