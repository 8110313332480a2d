''' <summary>
''' Implementations receive a single string Key in LoadDDComplete.
''' </summary>
Public Interface DeviceCatalogBLInterface
    Sub LoadDDComplete(ByVal Key As String)
End Interface
