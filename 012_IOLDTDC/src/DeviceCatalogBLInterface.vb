''' <summary>
''' Implementations receive a single string Key in LoadDDComplete.
''' </summary>
Public Interface DeviceCatalogBLInterface
    ''' <summary>
    ''' Defines a device catalog contract that loads by string key, looks up clsDeviceType by key,
    ''' by IODD name and CRC, or by vendor, device and IOLRevision, and exposes standard event and
    ''' error arrays.
    ''' </summary>
    Sub LoadDDComplete(ByVal Key As String)
    ReadOnly Property DeviceType(ByVal Key As String, Optional ByVal withoutLoading As Boolean = False) As clsDeviceType
    ''' <summary>
    ''' A call with two String arguments resolves here rather than to the key overload, whose second
    ''' parameter is Boolean; a call with one String goes to the key overload.
    ''' </summary>
    ReadOnly Property DeviceType(ByVal IODD_Name As String, ByVal IODD_CRC As String) As clsDeviceType
    ReadOnly Property DeviceType(ByVal VendorId As UShort, ByVal DeviceId As UInteger, ByVal IOLRevision As IOLDT_IODI.iIODI.eIOLRevision) As clsDeviceType
    ReadOnly Property StdEventCollection() As clsDeviceType.clsEvent()
    ReadOnly Property StdErrorCollection() As clsDeviceType.clsErrorType()
End Interface
