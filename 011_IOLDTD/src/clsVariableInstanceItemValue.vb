''' <summary>
''' Holds one slot of a variable: its stored text Value, a State and an Err code, plus the subindex
''' and index it belongs to. The constructor picks a datatype handler from the simple datatype, and
''' every conversion (bytes, UI text, row data) goes through that handler, with results written back
''' into Value, State and Err. Decoding device bytes sets State to device or readerror with a
''' numeric code, an accepted user edit sets it to changed, and PutState records the outcome of a
''' write.
''' </summary>
Public Class clsVariableInstanceItemValue
    Private DTI As Datatype_Interface
    Private vDT As IOLDT_DC.clsDeviceType.clsSimpleDatatype
    Private vSubindex As UShort
    Private vIndex As Integer
    Public Value As String = Nothing
    ''' <summary>
    ''' A new slot starts empty with Err 0 until a read, an edit, a reset or PutState changes it.
    ''' </summary>
    Public State As e_VariableState = e_VariableState.empty
    Public Err As UShort = 0
    Public Sub New(ByRef DT As IOLDT_DC.clsDeviceType.clsSimpleDatatype, ByVal subindex As UShort, ByVal index As Integer)

        vDT = DT
        vSubindex = subindex
        vIndex = index
        ' A Nothing datatype, which slot 0 of a record or array gets, or a type not listed below
        ' leaves the handler Nothing.
        If Not IsNothing(DT) Then
            Select Case DT.SimpleDataTypeT

                Case IOLDT_DC.clsDeviceType.eSimpleDataTypeT.BooleanT
                    DTI = New clsBoolean(DT)
                Case IOLDT_DC.clsDeviceType.eSimpleDataTypeT.UIntegerT
                    DTI = New clsUInteger(DT)
                Case IOLDT_DC.clsDeviceType.eSimpleDataTypeT.IntegerT
                    DTI = New clsInteger(DT)

                Case IOLDT_DC.clsDeviceType.eSimpleDataTypeT.Float32T
                    DTI = New clsFloat32(DT)
                Case IOLDT_DC.clsDeviceType.eSimpleDataTypeT.StringT
                    DTI = New clsString(DT)
                Case IOLDT_DC.clsDeviceType.eSimpleDataTypeT.OctetStringT
                    DTI = New clsOctetString(DT)
                Case IOLDT_DC.clsDeviceType.eSimpleDataTypeT.TimeT
                    DTI = New clsTime(DT)
                Case IOLDT_DC.clsDeviceType.eSimpleDataTypeT.TimeSpanT
                    DTI = New clsTimeSpan(DT)
                Case Else
                    DTI = Nothing
            End Select
        End If
    End Sub
    Public ReadOnly Property subindex() As UShort
        Get
            Return vSubindex
        End Get
    End Property
    Public ReadOnly Property index() As Integer
        Get
            Return vIndex
        End Get
    End Property


    Public Function GetBytes() As Byte()
        If Not IsNothing(DTI) Then
            Return DTI.GetBytes(Value)
        Else
            Return Nothing
        End If
    End Function
    Public Sub PutState(ByVal pErr As UShort)


        Err = pErr
        ' Code 0 marks the value as on the device, &HFFFF as coming from the database, and any
        ' other code as a write error, with the code kept in Err.
        Select Case pErr
            Case 0

                State = e_VariableState.device
            Case &HFFFF
                State = e_VariableState.database
            Case Else
                State = e_VariableState.writeerror
        End Select
    End Sub

    ''' <summary>
    ''' This calls the handler without a check, as do GetValueUI, GetRowData, PutRowData and
    ''' GetInitial, so these need a slot built with a supported datatype.
    ''' </summary>
    Public Function GetBitLength() As Integer

        Return DTI.GetBitLength

    End Function

    Public Function PutBytes(ByRef bytes() As Byte) As Datatype_Interface.eDataReadError

        Dim readError As Datatype_Interface.eDataReadError
        ' A Nothing buffer reports outOfRange but leaves State and Err as they were.
        If IsNothing(bytes) Then
            Return Datatype_Interface.eDataReadError.outOfRange
        End If
        If Not IsNothing(DTI) Then
            ' Value is passed by reference, so the handler writes the decoded text straight into
            ' this slot.
            readError = DTI.PutBytes(bytes, Value)
        Else
            readError = Datatype_Interface.eDataReadError.illegalAccess
        End If

        ' Each decode error maps to a State and an Err code; illegalAccess has no case here, so a
        ' slot without a handler keeps its previous State and Err.
        Select Case readError

            Case Datatype_Interface.eDataReadError.lenOverRun
                    State = e_VariableState.readerror
                    Err = &H8033



            Case Datatype_Interface.eDataReadError.lenUnderRun
                    State = e_VariableState.readerror
                    Err = &H8034


            Case Datatype_Interface.eDataReadError.ok
                    State = e_VariableState.device
                    Err = 0


            Case Datatype_Interface.eDataReadError.outOfRange
                    State = e_VariableState.readerror
                    Err = &H8030


        End Select
        Return readError

    End Function
    Public Function GetValueUI(ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As String
        Return DTI.GetValueUI(Value, displayFormat, gradient, offset)

    End Function

    Public Function PutValueUI(ByVal inputValue As String, ByRef xmlValue As String, ByVal displayFormat As String, ByVal gradient As String, ByVal offset As String) As Datatype_Interface.eUIInputError
        If Not IsNothing(DTI) Then
            ' This local State holds the handler's result and hides the State field, which is
            ' reached as Me.State below.
            Dim State As Datatype_Interface.eUIInputError = DTI.PutValueUI(inputValue, xmlValue, displayFormat, gradient, offset)

            If State = Datatype_Interface.eUIInputError.ok Then
                ' Re-entering the same value while the slot is still initial keeps it initial; any
                ' other accepted input, even one equal to Value, marks the slot changed and clears
                ' Err.
                If Value = xmlValue And Me.State = e_VariableState.initial Then
                    Return State
                Else
                    Value = xmlValue
                    Me.State = e_VariableState.changed
                    Err = 0
                End If

            End If
            ' A rejected input leaves Value, State and Err untouched and returns the handler's
            ' error.
            Return State
        Else
            Return Datatype_Interface.eUIInputError.noDataTypeInterface
        End If
    End Function
    Public Function GetRowData(ByVal Value As String) As String

        ' This converts the argument, which hides the Value field, not the stored value.
        Return DTI.GetRowData(Value)

    End Function
    Public Function PutRowData(ByVal input As String, ByRef xmlValue As String) As Datatype_Interface.eUIInputError


        Return DTI.PutRowData(input, xmlValue)

    End Function
    Public Function GetInitial() As String
        Return DTI.GetInitial

    End Function
    Public Function GetDataType() As IOLDT_DC.clsDeviceType.clsSimpleDatatype
        Return vDT
    End Function



End Class
