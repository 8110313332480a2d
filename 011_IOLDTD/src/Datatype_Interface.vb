''' <summary>
''' Contract for converting one datatype between device bytes, the stored value string and the text
''' shown in the UI.
''' </summary>
Public Interface Datatype_Interface
    Function GetBytes(ByVal Value As String) As Byte()                                  'change the data of current measuring value to bytes
    Function GetBitLength() As Integer

    ''' <summary>
    ''' value is ByRef and receives the decoded result; check the return code before using it.
    ''' </summary>
    Function PutBytes(ByRef bytes As Byte(), ByRef value As String) As eDataReadError   'Get the Value from read Data
    Function GetValueUI(ByVal value As String, displayFormat As String, gradient As String, offset As String) As String
    Function PutValueUI(ByVal inputValue As String, ByRef xmlValue As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As eUIInputError
    Function GetInitial() As String                                                     'Function returns an initial value. If value ranges are defined, the first value of the 
    'lower value becomes the initial value
    Function GetRowData(ByVal Value As String) As String
    Function PutRowData(ByVal input As String, ByRef xmlValue As String) As eUIInputError

    Enum eDataReadError
        ok = 0
        outOfRange
        lenUnderRun
        lenOverRun
        illegalAccess
    End Enum

    Enum eUIInputError
        ''' <summary>
        ''' ok is 0, so a function that ends without assigning a result reports ok.
        ''' </summary>
        ok = 0
        noDataTypeInterface = 100
        notValid = 8
    End Enum

End Interface
