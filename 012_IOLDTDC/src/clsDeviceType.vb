' Exposes one device description as a tree of read-only wrapper objects: clsDeviceType is the
' root, ProfileBody leads to DeviceIdentity and DeviceFunction, and CommNetworkProfile leads to
' transport and physical layer data. Each wrapper holds the shared clsDeviceCatalog.clsDeviceT
' plus a structure from the parsed description, and builds a fresh child wrapper on every property
' read. Texts are resolved from text ids into the current language at read time. The active
' process data index set on clsDeviceType is copied into each ProfileBody and DeviceFunction when
' they are made, so it must be set before those are fetched. clsDeviceFunction merges standard and
' device-specific variables, events and error types into single arrays, listing standard entries
' before device ones.
Imports System.Drawing
Imports IOLDT_C.modCommon


Public Class clsDeviceType

    ''' <summary>
    ''' The device is held by the root and passed to every wrapper built from it.
    ''' </summary>
    Private vDT As clsDeviceCatalog.clsDeviceT
    Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT)
        vDT = DeviceT
        vActivePDIndex = ActivePDIndex
    End Sub


    ''' <summary>
    ''' Index into the device's ProcessDataCollection, used by the process data variables; 0 selects
    ''' the first entry.
    ''' </summary>
    Private vActivePDIndex As Integer = 0

    ''' <summary>
    ''' Each ProfileBody copies this value when it is built, so a change affects only ProfileBody
    ''' objects fetched afterwards.
    ''' </summary>
    Public Property ActivePDIndex() As Integer
        Get
            Return vActivePDIndex
        End Get
        Set(ByVal value As Integer)
            vActivePDIndex = value
        End Set
    End Property


    Public ReadOnly Property DeviceGUI() As IOLDT_IODI.iIODI_ID
        Get
            Return vDT.DeviceGUI
        End Get
    End Property

    Public ReadOnly Property DeviceGUI_FileName() As String
        Get
            Return vDT.DeviceGUI_FileName
        End Get
    End Property


    Public ReadOnly Property IOLCommNetProfile() As IOLDT_C.modCommNetProfile.clsIOLCommNetProfile
        Get
            Return vDT.IODD.IOLCommNetProfile
        End Get
    End Property

    ''' <summary>
    ''' Name of the first associated file. The array needs at least one entry for this read to
    ''' succeed.
    ''' </summary>
    Public ReadOnly Property UsedIODD() As String
        Get
            Return vDT.IODD.AssociatedFiles(0).Name
        End Get
    End Property


    Public ReadOnly Property UsedIODDFiles() As clsIODD.s_AssociatedFiles()
        Get
            Return vDT.IODD.AssociatedFiles
        End Get
    End Property


    Public ReadOnly Property DocumentInfo() As clsIODD.s_DocumentInfo
        Get
            Return vDT.IODD.DocumentInfo
        End Get
    End Property


    ''' <summary>
    ''' Builds a new ProfileBody on each read, carrying the current active process data index.
    ''' </summary>
    Public ReadOnly Property ProfileBody() As clsProfileBody
        Get
            Return New clsProfileBody(vDT, vActivePDIndex)
        End Get
    End Property

    Public ReadOnly Property CommNetworkProfile() As clsICommNetworkProfileT
        Get
            ' The three accepted profile xsitype strings all map to the one IO-Link wrapper, whose
            ' getters do not branch on the type. Any other string gives Nothing, so callers must
            ' check the result.
            Select Case vDT.IODD.CommNetworkProfile.xsitype
                Case "IOLinkCommNetworkProfileT"
                    Return New clsIOLinkCommNetworkProfileT(vDT)
                Case "IOLinkWirelessCommNetworkProfileT"
                    Return New clsIOLinkCommNetworkProfileT(vDT)
                Case "IOFBCommNetworkProfileT"
                    Return New clsIOLinkCommNetworkProfileT(vDT)
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    Public ReadOnly Property CRC() As UInt32
        Get
            Return vDT.IODD.Stamp.crc
        End Get
    End Property


    ''' <summary>
    ''' Passes the device and the captured process data index down to DeviceFunction; the identity
    ''' data does not use the index.
    ''' </summary>
    Public Class clsProfileBody

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vActivePDIndex As Integer = 0
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByVal ActivePDIndex As Integer)
            vDT = DeviceT
            vActivePDIndex = ActivePDIndex
        End Sub


        Public ReadOnly Property DeviceIdentity() As clsDeviceIdentity
            Get
                Return New clsDeviceIdentity(vDT)
            End Get
        End Property

        Public ReadOnly Property DeviceFunction() As clsDeviceFunction
            Get
                Return New clsDeviceFunction(vDT, vActivePDIndex)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Identity values are read from the description on every access. The text properties resolve
    ''' through the device's external texts in the current language.
    ''' </summary>
    Public Class clsDeviceIdentity

        Private vDT As clsDeviceCatalog.clsDeviceT
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT)
            vDT = DeviceT
        End Sub


        Public ReadOnly Property vendorId() As Int32
            Get
                Return vDT.IODD.ProfileBody.DeviceIdentity.vendorId
            End Get
        End Property

        Public ReadOnly Property vendorName() As String
            Get
                Return vDT.IODD.ProfileBody.DeviceIdentity.vendorName
            End Get
        End Property


        Public ReadOnly Property deviceId() As Int32
            Get
                Return vDT.IODD.ProfileBody.DeviceIdentity.deviceId
            End Get
        End Property

        Public ReadOnly Property VendorText() As String
            Get
                Return xLib.GetInternationalText(vDT.IODD.ProfileBody.DeviceIdentity.VendorText.textId, vLanguage, vDT.IODD.ExternalTextCollection)
            End Get
        End Property

        Public ReadOnly Property VendorUrl() As String
            Get
                Return xLib.GetInternationalText(vDT.IODD.ProfileBody.DeviceIdentity.VendorUrl.textId, vLanguage, vDT.IODD.ExternalTextCollection)
            End Get
        End Property

        Public ReadOnly Property VendorLogo() As Image
            Get
                Return vDT.IODD.ProfileBody.DeviceIdentity.VendorLogoImg
            End Get
        End Property

        Public ReadOnly Property DeviceFamily() As String
            Get
                Return xLib.GetInternationalText(vDT.IODD.ProfileBody.DeviceIdentity.DeviceFamily.textId, vLanguage, vDT.IODD.ExternalTextCollection)
            End Get
        End Property

        Public ReadOnly Property DeviceName() As String
            Get
                Return xLib.GetInternationalText(vDT.IODD.ProfileBody.DeviceIdentity.DeviceName.textId, vLanguage, vDT.IODD.ExternalTextCollection)
            End Get
        End Property

        ''' <summary>
        ''' Builds one wrapper per variant, in stored order. A count of 0 gives DVC(-1), which is an
        ''' empty array.
        ''' </summary>
        Public ReadOnly Property DeviceVariantCollection() As clsDeviceVariant()
            Get
                Dim vCount As Int32 = vDT.IODD.ProfileBody.DeviceIdentity.DeviceVariantCollection.Length
                Dim DVC(vCount - 1) As clsDeviceVariant
                For i As Integer = 0 To vCount - 1
                    DVC(i) = New clsDeviceVariant(vDT, vDT.IODD.ProfileBody.DeviceIdentity.DeviceVariantCollection(i))
                Next
                Return DVC
            End Get
        End Property

    End Class

    Public Class clsDeviceVariant

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vDV As clsIODD.s_DeviceVariant
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef DV As clsIODD.s_DeviceVariant)
            vDT = DeviceT
            vDV = DV
        End Sub


        Public ReadOnly Property productId() As String
            Get
                Return vDV.productId
            End Get
        End Property

        Public ReadOnly Property hardwareRevision() As String
            Get
                Return vDV.hardwareRevision
            End Get
        End Property

        Public ReadOnly Property firmwareRevision() As String
            Get
                Return vDV.firmwareRevision
            End Get
        End Property

        Public ReadOnly Property deviceSymbol() As Image
            Get
                Return vDV.deviceSymbolImg
            End Get
        End Property

        Public ReadOnly Property deviceIcon() As Image
            Get
                Return vDV.deviceIconImg
            End Get
        End Property


        Public ReadOnly Property Name() As String
            Get
                Return xLib.GetInternationalText(vDV.Name.textId, vLanguage, vDT.IODD.ExternalTextCollection)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return xLib.GetInternationalText(vDV.Description.textId, vLanguage, vDT.IODD.ExternalTextCollection)
            End Get
        End Property

        ''' <summary>
        ''' Finds the physical layer connection whose ProductRef list contains this variant's
        ''' productId. Example: with connection A listing "p1" and connection B listing "p2" and
        ''' "p3", a variant with productId "p3" gets B. The first matching connection wins. Nothing
        ''' comes back when no connection lists the id or when no connections exist.
        ''' </summary>
        Public ReadOnly Property Connection() As clsConnection
            Get
                Dim Con As clsConnection = Nothing

                If IsNothing(vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.Connection) = False Then
                    For i As Integer = 0 To vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.Connection.Length - 1
                        If IsNothing(vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(i).ProductRef) = False Then
                            For j As Integer = 0 To vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(i).ProductRef.Length - 1
                                If vDV.productId = vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(i).ProductRef(j) Then
                                    Con = New clsConnection(vDT, vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(i))
                                    Return Con
                                End If
                            Next
                        End If
                    Next
                End If
                Return Con
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Color and wire function are passed through as stored; Name resolves its text on each read.
    ''' </summary>
    Public Class clsWire

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vW As clsIODD.s_Wire
        Friend Sub New(ByRef DT As clsDeviceCatalog.clsDeviceT, ByRef Wire As clsIODD.s_Wire)
            vDT = DT
            vW = Wire
        End Sub


        Public ReadOnly Property color() As clsIODD.eWireColor
            Get
                Return vW.color
            End Get
        End Property

        Public ReadOnly Property wireFunction() As clsIODD.eWireFunction
            Get
                Return vW.wireFunction
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return xLib.GetInternationalText(vW.Name.textId, vLanguage, vDT.IODD.ExternalTextCollection)
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Wire1 to Wire9 each wrap the matching fixed field of the stored connection in a new clsWire
    ''' on every read.
    ''' </summary>
    Public Class clsConnection

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vCon As clsIODD.s_Connection
        Friend Sub New(ByRef DT As clsDeviceCatalog.clsDeviceT, ByRef Con As clsIODD.s_Connection)
            vDT = DT
            vCon = Con
        End Sub


        Public ReadOnly Property ConnectionTypeT() As clsIODD.eConnectionTypeT
            Get
                Return vCon.ConnectionTypeT
            End Get
        End Property

        Public ReadOnly Property ProductReference() As String()
            Get
                Return vCon.ProductRef
            End Get
        End Property

        Public ReadOnly Property ConnectionSymbolImg() As Image
            Get
                Return vCon.ConnectionSymbolImg
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return xLib.GetInternationalText(vCon.Description.textId, vLanguage, vDT.IODD.ExternalTextCollection)
            End Get
        End Property

        Public ReadOnly Property Wire1() As clsWire
            Get
                Return New clsWire(vDT, vCon.Wire1)
            End Get
        End Property

        Public ReadOnly Property Wire2() As clsWire
            Get
                Return New clsWire(vDT, vCon.Wire2)
            End Get
        End Property

        Public ReadOnly Property Wire3() As clsWire
            Get
                Return New clsWire(vDT, vCon.Wire3)
            End Get
        End Property

        Public ReadOnly Property Wire4() As clsWire
            Get
                Return New clsWire(vDT, vCon.Wire4)
            End Get
        End Property

        Public ReadOnly Property Wire5() As clsWire
            Get
                Return New clsWire(vDT, vCon.Wire5)
            End Get
        End Property

        Public ReadOnly Property Wire6() As clsWire
            Get
                Return New clsWire(vDT, vCon.Wire6)
            End Get
        End Property

        Public ReadOnly Property Wire7() As clsWire
            Get
                Return New clsWire(vDT, vCon.Wire7)
            End Get
        End Property

        Public ReadOnly Property Wire8() As clsWire
            Get
                Return New clsWire(vDT, vCon.Wire8)
            End Get
        End Property

        Public ReadOnly Property Wire9() As clsWire
            Get
                Return New clsWire(vDT, vCon.Wire9)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Builds the device's variables, events and error lists. Only VariableCollection is cached,
    ''' and only per instance. ProfileBody.DeviceFunction makes a new instance on each read, so the
    ''' cache lasts only as long as the caller keeps this object.
    ''' </summary>
    Public Class clsDeviceFunction

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vActivePDIndex As Integer = 0
        ''' <summary>
        ''' Nothing until VariableCollection first runs; later reads return this same array.
        ''' </summary>
        Private vVariableCollection() As clsVariable = Nothing
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByVal ActivePDIndex As Integer)
            vDT = DeviceT
            vActivePDIndex = ActivePDIndex
        End Sub

        Public ReadOnly Property Features() As clsIODD.s_Features
            Get
                Return vDT.IODD.ProfileBody.DeviceFunction.Features
            End Get
        End Property


        Public ReadOnly Property VariableCollection() As clsVariable()
            Get
                If IsNothing(vVariableCollection) Then
                    Dim cnt As Integer = 0
                    ' A direct parameter overlay stored with index 1 takes slot 0 of the result.
                    If vDT.IODD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.index = 1 Then
                        cnt = 1
                    End If

                    Dim stdvarcnt As Integer = vDT.IODD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef.Length
                    Dim varcnt As Integer = 0
                    If IsNothing(vDT.IODD.ProfileBody.DeviceFunction.VariableCollection.Variable) = False Then
                        varcnt = vDT.IODD.ProfileBody.DeviceFunction.VariableCollection.Variable.Length
                    End If

                    ' The expression reduces to stdvarcnt + varcnt slots. When the overlay is
                    ' present, it fills the slot freed by leaving out the V_DirectParameters_2
                    ' reference, so the sizing expects that reference among the standard refs.
                    ' Example: an overlay, 5 standard refs including V_DirectParameters_2, and 3
                    ' variables give 8 slots: the overlay at 0, four standard refs at 1 to 4, and
                    ' the variables at 5 to 7.
                    Dim VC(cnt + stdvarcnt - cnt + varcnt - 1) As clsVariable
                    If cnt = 1 Then
                        VC(0) = New clsVariable1(vDT, vDT.IODD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay)
                    End If

                    ' pos is the next free slot; it starts after the overlay when there is one.
                    Dim pos As Integer = cnt
                    For i As Integer = 0 To stdvarcnt - 1
                        With vDT.IODD
                            Select Case .ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i).id
                                ' All four process data ids, which are the pairs ProcessDataInputs
                                ' and ProcessDataOutputs choose between by revision, become
                                ' clsVProcessData objects bound to the active process data index.
                                Case "V_ProcessDataInput", "V_ProcessDataOutput", "V_ProcessDataIn", "V_ProcessDataOut"
                                    VC(pos) = New clsVProcessData(vDT, .ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i), vActivePDIndex)
                                    pos = pos + 1
                                Case Else
                                    ' With the overlay in slot 0, this reference is skipped so
                                    ' that the overlay takes its place.
                                    If cnt = 1 And .ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i).id = "V_DirectParameters_2" Then
                                        Continue For
                                    End If
                                    VC(pos) = New clsStdVariableRef(vDT, .ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(i))
                                    pos = pos + 1
                            End Select
                        End With
                    Next
                    For i As Integer = 0 To varcnt - 1
                        VC(pos) = New clsVariable1(vDT, vDT.IODD.ProfileBody.DeviceFunction.VariableCollection.Variable(i))
                        pos = pos + 1
                    Next

                    ' Stored before returning, so later reads and the lookups below reuse this
                    ' array.
                    vVariableCollection = VC
                    Return VC
                Else
                    Return vVariableCollection
                End If
            End Get
        End Property


        ''' <summary>
        ''' Builds a reference carrying only the id and wraps it anew on each read. Revision V11
        ''' gives "V_ProcessDataIn"; every other revision gives "V_ProcessDataInput".
        ''' </summary>
        Public ReadOnly Property ProcessDataInputs() As clsVariable
            Get
                'IODD1.1
                Dim IODDStdVariableRef As New clsIODD.s_StdVariableRef
                Select Case vDT.IODD.IOLCommNetProfile.IOLRevision
                    Case IOLDT_IODI.iIODI.eIOLRevision.V11
                        IODDStdVariableRef.id = "V_ProcessDataIn"
                    Case Else
                        IODDStdVariableRef.id = "V_ProcessDataInput"
                End Select
                Return New clsVProcessData(vDT, IODDStdVariableRef, vActivePDIndex)
            End Get
        End Property

        ''' <summary>
        ''' Makes the same choice for outputs: V11 gives "V_ProcessDataOut", and any other revision
        ''' gives "V_ProcessDataOutput".
        ''' </summary>
        Public ReadOnly Property ProcessDataOutputs() As clsVariable
            Get
                'IODD1.1
                Dim IODDStdVariableRef As New clsIODD.s_StdVariableRef
                Select Case vDT.IODD.IOLCommNetProfile.IOLRevision
                    Case IOLDT_IODI.iIODI.eIOLRevision.V11
                        IODDStdVariableRef.id = "V_ProcessDataOut"
                    Case Else
                        IODDStdVariableRef.id = "V_ProcessDataOutput"
                End Select
                Return New clsVProcessData(vDT, IODDStdVariableRef, vActivePDIndex)
            End Get
        End Property


        ''' <summary>
        ''' Finds the variable first, either by ISDU index or as the process data input or output,
        ''' and then its simple type. Simple datatypes return their type directly; records and
        ''' arrays go through the record item or array element with the given subindex. Example: for
        ''' an array variable of 4 elements, subindex 2 returns the element type of the second
        ''' element. A missing variable, an unknown VarType or no matching subindex gives Nothing.
        ''' </summary>
        Public ReadOnly Property GetSimpleDataType(ByVal VarType As eVarType, ByVal index As Integer, ByVal subindex As Integer) As clsDeviceType.clsSimpleDatatype
            Get
                Dim Var As clsVariable = Nothing

                Select Case VarType
                    Case eVarType.ISDU
                        Dim Vfound As Boolean = False
                        ' The first variable whose index matches wins. VariableCollection is built
                        ' once and then served from the cache.
                        For i As Integer = 0 To VariableCollection.Length - 1
                            If VariableCollection(i).index = index Then
                                Var = VariableCollection(i)
                                Vfound = True
                                Exit For
                            End If
                        Next
                        If Vfound = False Then
                            Return Nothing
                        End If

                    Case eVarType.Inputs
                        Var = ProcessDataInputs
                    Case eVarType.Outputs
                        Var = ProcessDataOutputs
                    Case Else
                        Return Nothing
                End Select

                With Var
                    ' Each access to .Datatype builds a new datatype wrapper, and each RecordItem
                    ' read builds a new array of items.
                    Select Case .Datatype.ComplexDataTypeT
                        Case eComplexDataType.SimpleDataTypeT
                            Return .Datatype.SimpleDataType
                        Case eComplexDataType.RecordT, eComplexDataType.ArrayT
                            For i As Integer = 0 To .Datatype.RecordItem.Length - 1
                                If .Datatype.RecordItem(i).subindex = subindex Then
                                    Return .Datatype.RecordItem(i).SimpleDatatype
                                End If
                            Next
                        Case Else
                            Return Nothing
                    End Select
                End With
                Return Nothing
            End Get

        End Property


        ''' <summary>
        ''' Returns the first variable with exactly this id, or Nothing if none has it.
        ''' </summary>
        Public ReadOnly Property GetVariable(ByVal VariableId As String) As clsVariable
            Get
                For i As Integer = 0 To VariableCollection.Length - 1
                    If VariableCollection(i).id = VariableId Then
                        Return VariableCollection(i)
                    End If
                Next

                Return Nothing
            End Get

        End Property

        ''' <summary>
        ''' If the first variable with this id has no item at the subindex, later variables with the
        ''' same id are still searched.
        ''' </summary>
        Public ReadOnly Property GetRecordItem(ByVal VariableId As String, ByVal subindex As Byte) As clsRecordItem
            Get
                For i As Integer = 0 To VariableCollection.Length - 1
                    If VariableCollection(i).id = VariableId Then
                        If IsNothing(VariableCollection(i).Datatype.RecordItem) = False Then
                            For k As Integer = 0 To VariableCollection(i).Datatype.RecordItem.Length - 1
                                If VariableCollection(i).Datatype.RecordItem(k).subindex = subindex Then
                                    Return VariableCollection(i).Datatype.RecordItem(k)
                                End If
                            Next
                        End If
                    End If
                Next

                Return Nothing
            End Get

        End Property

        ''' <summary>
        ''' Returns Nothing, not an empty array, when the device describes no process data.
        ''' </summary>
        Public ReadOnly Property ProcessDataCollection() As clsProcessData()
            Get
                Dim PDC() As clsProcessData = Nothing
                If IsNothing(vDT.IODD.ProfileBody.DeviceFunction.ProcessDataCollection) = False Then
                    ReDim PDC(vDT.IODD.ProfileBody.DeviceFunction.ProcessDataCollection.Length - 1)
                    For i As Integer = 0 To vDT.IODD.ProfileBody.DeviceFunction.ProcessDataCollection.Length - 1
                        PDC(i) = New clsProcessData(vDT, vDT.IODD.ProfileBody.DeviceFunction.ProcessDataCollection(i))
                    Next
                End If
                Return PDC
            End Get
        End Property


        ''' <summary>
        ''' Joins standard events, device events and the local events from clsLocalEvents, in that
        ''' order. Each event resolves its texts against the collection it came with. Example: 3
        ''' standard, 2 device and 1 local event occupy indices 0 to 2, 3 to 4 and 5.
        ''' </summary>
        Public ReadOnly Property EventCollection() As clsEvent()
            Get
                Dim le As New clsLocalEvents

                Dim stdcnt As Integer = 0
                If IsNothing(vDT.StdDef.EventCollection._Event) = False Then
                    stdcnt = vDT.StdDef.EventCollection._Event.Length
                End If

                Dim devcnt As Integer = 0
                If IsNothing(vDT.IODD.ProfileBody.DeviceFunction.EventCollection._Event) = False Then
                    devcnt = vDT.IODD.ProfileBody.DeviceFunction.EventCollection._Event.Length
                End If

                Dim lecnt As Integer = le.Events.Length

                ' With no events at all the upper bound is -1, which yields an empty array.
                Dim EC(stdcnt + devcnt + lecnt - 1) As clsEvent

                For i As Integer = 0 To stdcnt - 1
                    EC(i) = New clsEventT(vDT.StdDef.ExternalTextCollection, vDT.StdDef.EventCollection._Event(i))
                Next

                For i As Integer = stdcnt To stdcnt + devcnt - 1
                    EC(i) = New clsEventT(vDT.IODD.ExternalTextCollection, vDT.IODD.ProfileBody.DeviceFunction.EventCollection._Event(i - stdcnt))
                Next

                For i As Integer = stdcnt + devcnt To stdcnt + devcnt + lecnt - 1
                    EC(i) = le.Events(i - stdcnt - devcnt)
                Next

                Return EC

            End Get
        End Property


        ''' <summary>
        ''' Standard error types come first, then device ones. When both counts are 0, ErrC(-1)
        ''' gives an empty array, so the result is never Nothing.
        ''' </summary>
        Public ReadOnly Property ErrorCollection() As clsErrorType()
            Get

                Dim stdcnt As Integer = 0
                Dim devcnt As Integer = 0

                If IsNothing(vDT.StdDef.ErrorTypeCollection.ErrorType) = False Then
                    stdcnt = vDT.StdDef.ErrorTypeCollection.ErrorType.Length
                End If
                If IsNothing(vDT.IODD.ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType) = False Then
                    devcnt = vDT.IODD.ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType.Length
                End If

                Dim ErrC(stdcnt + devcnt - 1) As clsErrorType

                For i As Integer = 0 To stdcnt - 1
                    ErrC(i) = New clsErrorT(vDT, vDT.StdDef.ErrorTypeCollection.ErrorType(i))
                Next
                For i As Integer = stdcnt To stdcnt + devcnt - 1
                    ErrC(i) = New clsErrorT(vDT, vDT.IODD.ProfileBody.DeviceFunction.ErrorTypeCollection.ErrorType(i - stdcnt))
                Next

                Return ErrC

            End Get
        End Property

        ''' <summary>
        ''' Compares ErrorCode with each additional code plus 32768 and returns "Name : Description"
        ''' for the first hit. Example: an additionalCode of 17 matches ErrorCode 32785. Every use
        ''' of ErrorCollection builds its array anew.
        ''' </summary>
        Public Function GetErrorText(ByVal ErrorCode As UInt32) As String

            If IsNothing(ErrorCollection) = False Then
                For i As Integer = 0 To ErrorCollection.Length - 1
                    If ErrorCollection(i).additionalCode + 32768 = ErrorCode Then
                        Return ErrorCollection(i).Name & " : " & ErrorCollection(i).Description
                    End If
                Next
            End If

            ' Without a match, the code is given as "0x" followed by HEX4's rendering, then the
            ' decimal value in parentheses.
            Return "0x" & HEX4(ErrorCode) & " (" & ErrorCode.ToString & ")"

        End Function


        ''' <summary>
        ''' Builds a new wrapper on each read.
        ''' </summary>
        Public ReadOnly Property UserInterface() As clsUserInterface
            Get
                Return New clsUserInterface(vDT)
            End Get
        End Property


    End Class

    ''' <summary>
    ''' One process data set of the description, with its condition and its input and output halves.
    ''' Each half is wrapped anew on every read.
    ''' </summary>
    Public Class clsProcessData

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vPD As clsIODD.s_ProcessData
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef PD As clsIODD.s_ProcessData)
            vDT = DeviceT
            vPD = PD
        End Sub


        Public ReadOnly Property id() As String
            Get
                Return vPD.id
            End Get
        End Property

        Public ReadOnly Property Condition() As clsIODD.s_Condition
            Get
                Return vPD.Condition
            End Get
        End Property

        Public ReadOnly Property ProcessDataIn() As clsProcessDataIO
            Get
                Return New clsProcessDataIO(vDT, vPD.ProcessDataIn)
            End Get
        End Property

        Public ReadOnly Property ProcessDataOut() As clsProcessDataIO
            Get
                Return New clsProcessDataIO(vDT, vPD.ProcessDataOut)
            End Get
        End Property

    End Class

    Public Class clsProcessDataIO

        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vPDIO As clsIODD.s_ProcessDataIO
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef PDIO As clsIODD.s_ProcessDataIO)
            vDT = DeviceT
            vPDIO = PDIO
        End Sub


        Public ReadOnly Property id() As String
            Get
                Return vPDIO.id
            End Get
        End Property

        ''' <summary>
        ''' Uses the inline datatype when its xsitype is set, otherwise the referenced one. Process
        ''' data passes no variable extras and is never treated as the overlay.
        ''' </summary>
        Public ReadOnly Property Datatype() As clsDatatype
            Get
                If vPDIO.Datatype.xsitype <> clsIODD.eDataTypeT.none Then
                    Return New clsDatatype1(vDT, vPDIO.Datatype, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False)
                Else
                    Return New clsDatatypeRef(vDT, vPDIO.DatatypeRef, Nothing, Nothing, Nothing, Nothing, Nothing, False)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The bit length stored for this half in the description, read as is rather than derived
        ''' from Datatype.
        ''' </summary>
        Public ReadOnly Property bitLength() As Integer
            Get
                Return vPDIO.bitLength
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return xLib.GetInternationalText(vPDIO.Name.textId, vLanguage, vDT.IODD.ExternalTextCollection)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' clsUIRef implements this interface together with iRecordItemRef and iMenuRef, so one menu
    ''' entry object can be viewed through any of the three.
    ''' </summary>
    Public Interface iVariableRef

        ReadOnly Property gradient() As String

        ReadOnly Property offset() As String

        ReadOnly Property unit() As clsUnit

        ReadOnly Property accessRightRestriction() As clsIODD.eAccessRights

        ReadOnly Property displayFormat() As String

        ReadOnly Property buttonValue() As String

        ReadOnly Property variableId() As String

        ReadOnly Property Condition() As clsIODD.s_Condition

    End Interface


    Public Interface iRecordItemRef

        ReadOnly Property subindex() As Byte

    End Interface

    Public Interface iMenuRef

        ReadOnly Property menuId() As String

    End Interface

    ''' <summary>
    ''' Chooses how GetSimpleDataType finds the variable: ISDU searches by variable index, while
    ''' Inputs and Outputs go through the process data variables.
    ''' </summary>
    Public Enum eVarType
        ISDU
        Inputs
        Outputs
    End Enum

    ''' <summary>
    ''' none is also what clsDatatype1.ComplexDataTypeT yields for the union process data kinds.
    ''' </summary>
    Public Enum eComplexDataType
        none
        SimpleDataTypeT
        RecordT
        ArrayT
    End Enum

End Class
