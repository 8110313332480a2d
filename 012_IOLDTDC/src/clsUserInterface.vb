' Gives a read-only view of the device's user interface description: process data display
' information, menus with their entries, and the menu sets of the observer, maintenance and
' specialist roles. clsUserInterface hands out arrays of wrappers built anew on each read, and
' Nothing when the description has no such list. Menu entries are clsUIRef objects, which
' implement iVariableRef, iRecordItemRef and iMenuRef over one stored entry. Unit codes are looked
' up in the standard unit definitions when a clsUnit is built, and names resolve in the current
' language whenever they are read.
Imports IOLDT_C.modCommon

Partial Public Class clsDeviceType


    ''' <summary>
    ''' Each read wraps the matching part of the user interface description anew. Arrays come back
    ''' as Nothing rather than empty when the description lacks them.
    ''' </summary>
    Public Class clsUserInterface
        Private vDT As clsDeviceCatalog.clsDeviceT
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT)
            vDT = DeviceT
        End Sub

        ''' <summary>
        ''' Builds one wrapper per process data reference, in stored order.
        ''' </summary>
        Public ReadOnly Property ProcessDataRefCollection() As clsProcessDataRef()
            Get
                With vDT.IODD
                    If IsNothing(.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection) = False Then
                        Dim PDR(.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection.Length - 1) As clsProcessDataRef
                        For i As Integer = 0 To .ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection.Length - 1
                            PDR(i) = New clsProcessDataRef(vDT, .ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i))
                        Next
                        Return PDR
                    End If
                End With
                Return Nothing
            End Get
        End Property


        ''' <summary>
        ''' Builds one clsMenu per menu, in stored order, or returns Nothing when there are no
        ''' menus.
        ''' </summary>
        Public ReadOnly Property MenuCollection() As clsMenu()
            Get
                With vDT.IODD
                    If IsNothing(.ProfileBody.DeviceFunction.UserInterface.MenuCollection) = False Then
                        Dim M(.ProfileBody.DeviceFunction.UserInterface.MenuCollection.Length - 1) As clsMenu
                        For i As Integer = 0 To .ProfileBody.DeviceFunction.UserInterface.MenuCollection.Length - 1
                            M(i) = New clsMenu(vDT, .ProfileBody.DeviceFunction.UserInterface.MenuCollection(i))
                        Next
                        Return M
                    End If
                End With
                Return Nothing
            End Get
        End Property


        ''' <summary>
        ''' The three role sets are read from separate fields, and each is wrapped anew on every
        ''' read.
        ''' </summary>
        Public ReadOnly Property ObserverRoleMenuSet() As clsRoleMenuSet
            Get
                Return New clsRoleMenuSet(vDT, vDT.IODD.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet)
            End Get
        End Property


        Public ReadOnly Property MaintenanceRoleMenuSet() As clsRoleMenuSet
            Get
                Return New clsRoleMenuSet(vDT, vDT.IODD.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet)
            End Get
        End Property


        Public ReadOnly Property SpecialistRoleMenuSet() As clsRoleMenuSet
            Get
                Return New clsRoleMenuSet(vDT, vDT.IODD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet)
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Links display information to one process data entry through processDataId.
    ''' </summary>
    Public Class clsProcessDataRef
        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vPDR As clsIODD.s_ProcessDataRef
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef PDR As clsIODD.s_ProcessDataRef)
            vDT = DeviceT
            vPDR = PDR
        End Sub


        Public ReadOnly Property processDataId() As String
            Get
                Return vPDR.processDataId
            End Get
        End Property

        ''' <summary>
        ''' Information for the process data as a whole, wrapped anew on each read.
        ''' </summary>
        Public ReadOnly Property ProcessDataInfo() As clsProcessDataInfo
            Get
                Return New clsProcessDataInfo(vDT, vPDR.ProcessDataInfo)
            End Get
        End Property

        ''' <summary>
        ''' Display information for individual record items; Nothing when the reference has none.
        ''' </summary>
        Public ReadOnly Property ProcessDataRecordItemInfo() As clsProcessDataRecordItemInfo()
            Get
                Dim Info() As clsProcessDataRecordItemInfo = Nothing
                If IsNothing(vPDR.ProcessDataRecordItemInfo) = False Then
                    ReDim Info(vPDR.ProcessDataRecordItemInfo.Length - 1)
                    For i As Integer = 0 To vPDR.ProcessDataRecordItemInfo.Length - 1
                        Info(i) = New clsProcessDataRecordItemInfo(vDT, vPDR.ProcessDataRecordItemInfo(i))
                    Next
                End If

                Return Info
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Gradient, offset and display format stay as text, exactly as described; no conversion
    ''' happens here.
    ''' </summary>
    Public Class clsProcessDataInfo
        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vPDInf As clsIODD.s_ProcessDataInfo
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef PDInf As clsIODD.s_ProcessDataInfo)
            vDT = DeviceT
            vPDInf = PDInf
        End Sub

        Public ReadOnly Property gradient() As String
            Get
                Return vPDInf.gradient
            End Get
        End Property

        Public ReadOnly Property offset() As String
            Get
                Return vPDInf.offset
            End Get
        End Property


        ''' <summary>
        ''' Each read builds a clsUnit, which looks the unit code up again.
        ''' </summary>
        Public ReadOnly Property unit() As clsUnit
            Get
                Return New clsUnit(vDT, vPDInf.unitCode)
            End Get
        End Property

        Public ReadOnly Property displayFormat() As String
            Get
                Return vPDInf.displayFormat
            End Get
        End Property

    End Class


    ''' <summary>
    ''' The same display information as clsProcessDataInfo, limited to one record item identified by
    ''' subindex.
    ''' </summary>
    Public Class clsProcessDataRecordItemInfo
        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vPDInf As clsIODD.s_ProcessDataRecordItemInfo
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef PDInf As clsIODD.s_ProcessDataRecordItemInfo)
            vDT = DeviceT
            vPDInf = PDInf
        End Sub

        Public ReadOnly Property gradient() As String
            Get
                Return vPDInf.gradient
            End Get
        End Property

        Public ReadOnly Property offset() As String
            Get
                Return vPDInf.offset
            End Get
        End Property


        Public ReadOnly Property unit() As clsUnit
            Get
                Return New clsUnit(vDT, vPDInf.unitCode)
            End Get
        End Property

        Public ReadOnly Property displayFormat() As String
            Get
                Return vPDInf.displayFormat
            End Get
        End Property


        ''' <summary>
        ''' Returned as text, unlike iRecordItemRef.subindex, which is a Byte.
        ''' </summary>
        Public ReadOnly Property subindex() As String
            Get
                Return vPDInf.subindex
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Resolves a unit code against the standard unit definitions once, at construction; Abbr and
    ''' Text read from that result.
    ''' </summary>
    Public Class clsUnit

        Private vCode As String
        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vUnitDef As clsIODDStdUnitDefinitions.s_Unit
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByVal Code As String)
            vDT = DeviceT
            vCode = Code
            vUnitDef = vDT.StdUnitDef.GetUnitDef(vCode)
        End Sub

        Public ReadOnly Property Abbr() As String
            Get
                Return vUnitDef.Abbr
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                ' The unit name uses the unit definitions' own text collection, not the device's.
                Return xLib.GetInternationalText(vUnitDef.textId, vLanguage, vDT.StdUnitDef.ExternalTextCollection)
            End Get
        End Property

    End Class


    ''' <summary>
    ''' A menu with its id, its resolved name and its entries.
    ''' </summary>
    Public Class clsMenu
        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vMenu As clsIODD.s_Menu
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef Menu As clsIODD.s_Menu)
            vDT = DeviceT
            vMenu = Menu
        End Sub

        Public ReadOnly Property id() As String
            Get
                Return vMenu.id
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return xLib.GetInternationalText(vMenu.Name.textId, vLanguage, vDT.IODD.ExternalTextCollection)
            End Get
        End Property

        ''' <summary>
        ''' Builds one clsUIRef per entry, in stored order, or returns Nothing for a menu without
        ''' entries.
        ''' </summary>
        Public ReadOnly Property UIRef() As clsUIRef()
            Get
                If IsNothing(vMenu.UIRef) = False Then
                    Dim R(vMenu.UIRef.Length - 1) As clsUIRef
                    For i As Integer = 0 To vMenu.UIRef.Length - 1
                        R(i) = New clsUIRef(vDT, vMenu.UIRef(i))
                    Next
                    Return R
                Else
                    Return Nothing
                End If
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One class serves every kind of menu entry. type holds the kind, and every getter passes its
    ''' field through whatever the kind.
    ''' </summary>
    Public Class clsUIRef
        Implements iVariableRef
        Implements iRecordItemRef
        Implements iMenuRef


        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vUIRef As clsIODD.s_UIRef
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef UIRef As clsIODD.s_UIRef)
            vDT = DeviceT
            vUIRef = UIRef
        End Sub


        Public ReadOnly Property type() As clsIODD.eUIRef
            Get
                Return vUIRef.type
            End Get
        End Property

        Public ReadOnly Property gradient() As String Implements iVariableRef.gradient
            Get
                Return vUIRef.gradient
            End Get
        End Property

        Public ReadOnly Property offset() As String Implements iVariableRef.offset
            Get
                Return vUIRef.offset
            End Get
        End Property


        ''' <summary>
        ''' Builds a new clsUnit on each read, looking up the entry's unit code.
        ''' </summary>
        Public ReadOnly Property unit() As clsUnit Implements iVariableRef.unit
            Get
                Return New clsUnit(vDT, vUIRef.unitCode)
            End Get
        End Property

        Public ReadOnly Property accessRightRestriction() As clsIODD.eAccessRights Implements iVariableRef.accessRightRestriction
            Get
                Return vUIRef.accessRightRestriction
            End Get
        End Property


        Public ReadOnly Property displayFormat() As String Implements iVariableRef.displayFormat
            Get
                Return vUIRef.displayFormat
            End Get
        End Property


        Public ReadOnly Property buttonValue() As String Implements iVariableRef.buttonValue
            Get
                Return vUIRef.buttonValue
            End Get
        End Property


        Public ReadOnly Property variableId() As String Implements iVariableRef.variableId
            Get
                Return vUIRef.variableId
            End Get
        End Property


        ''' <summary>
        ''' A Byte, as iRecordItemRef requires.
        ''' </summary>
        Public ReadOnly Property subindex() As Byte Implements iRecordItemRef.subindex
            Get
                Return vUIRef.subindex
            End Get
        End Property


        Public ReadOnly Property menuId() As String Implements iMenuRef.menuId
            Get
                Return vUIRef.menuId
            End Get
        End Property


        ''' <summary>
        ''' The entry's condition structure, passed through without evaluation.
        ''' </summary>
        Public ReadOnly Property Condition() As clsIODD.s_Condition Implements iVariableRef.Condition
            Get
                Return vUIRef.Condition
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Holds the four menu ids of one role. The ids are returned as text; the menus themselves are
    ''' not looked up.
    ''' </summary>
    Public Class clsRoleMenuSet
        Private vDT As clsDeviceCatalog.clsDeviceT
        Private vRMS As clsIODD.s_MenuSet
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT, ByRef RMS As clsIODD.s_MenuSet)
            vDT = DeviceT
            vRMS = RMS
        End Sub


        Public ReadOnly Property identificationMenuId() As String
            Get
                Return vRMS.identificationMenuId
            End Get
        End Property


        Public ReadOnly Property parameterMenuId() As String
            Get
                Return vRMS.parameterMenuId
            End Get
        End Property


        Public ReadOnly Property observationMenuId() As String
            Get
                Return vRMS.observationMenuId
            End Get
        End Property


        Public ReadOnly Property diagnosisMenuId() As String
            Get
                Return vRMS.diagnosisMenuId
            End Get
        End Property


    End Class

End Class
