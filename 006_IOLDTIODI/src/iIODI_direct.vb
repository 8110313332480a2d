''' <summary>
''' Raw byte access to a variable by index and subindex, returning a UShort code.
''' </summary>
Public Interface iIODI_direct
	Function ReadVariable(ByVal Index As Integer, ByVal Subindex As Integer, ByRef Data() As Byte) As UShort
	Function WriteVariable(ByVal Index As Integer, ByVal Subindex As Integer, ByVal Data() As Byte) As UShort
End Interface
