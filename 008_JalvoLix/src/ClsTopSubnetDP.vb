''' <summary>
''' Routes read, write, connect and disconnect requests for slave devices through one of two gateway
''' objects, iFnl or iTci, and GoOnline keeps at most one of them set, according to
''' Invokation.Config.Gateway. Each request method tests iFnl first and uses iTci only when iFnl is
''' Nothing; with neither set, the method returns Nothing, False or True, or sets ErrResult to -1.
''' With iTci, an Icon_sel value of "PN" in this subnet's catalog selects addressing by
''' DeviceCommReference; any other value addresses the device by its path name without the first
''' three characters. On the FNL route, GoOnline loads every master's slave parameters, stores their
''' offsets by bus address and checks each slave's diagnosis before it starts data exchange, so
''' WriteProcessData relies on GoOnline having run first.
''' </summary>
Public Class ClsTopSubnetDP
    Inherits ClsTopSubnet

    ''' <summary>
    ''' Set only by GoOnline for the FNL gateway. While it is not Nothing, every request goes
    ''' through it and iTci is not consulted.
    ''' </summary>
    Private iFnl As ClsDPFNL
    ''' <summary>
    ''' Set only by GoOnline for the CS gateway. Requests use it only while iFnl is Nothing.
    ''' </summary>
    Private iTci As ClsCSTCI
    ''' <summary>
    ''' Gateway the current adapter was built for. GoOnline compares it with the configured gateway
    ''' to decide whether the old adapter must go offline first; None means no adapter is active.
    ''' </summary>
    Private actGateway As clsProject.e_Gateway = clsProject.e_Gateway.None
    ''' <summary>
    ''' IP address the current iFnl was built for. A different configured address makes GoOnline
    ''' rebuild iFnl.
    ''' </summary>
    Private actIPAddress As String = ""

    ''' <summary>
    ''' Connect updates this flag only on the FNL route, and Disconnect updates it on both routes.
    ''' The FNL Disconnect sends no request while it is False.
    ''' </summary>
    Private bIsConnected As Boolean

    ''' <summary>
    ''' Indexed by slave bus address, so bus addresses must lie in 0 to 125. GoOnline fills the
    ''' entries from LoadSlaveParameter.
    ''' </summary>
    Private InputOffsets(125) As Integer
    ''' <summary>
    ''' WriteProcessData adds the entry for the device's bus address to the caller's offset.
    ''' </summary>
    Private OutputOffsets(125) As Integer

    ''' <summary>
    ''' The FNL route addresses the slave by bus address and does not pass subSlot; the non-PN TCI
    ''' route always passes subslot 1. With no gateway, the result is Nothing and ErrResult is left
    ''' untouched.
    ''' </summary>
    Public Function DP_Read(ByVal Device As ClsTopMaster, ByVal Slot As Integer, ByVal subSlot As Integer, ByVal Index As Integer, ByRef ErrResult As Integer) As Byte()
        If IsNothing(iFnl) Then

            If IsNothing(iTci) Then Return Nothing
            ' This Invokation belongs to the subnet, not to the device, so one setting decides the
            ' addressing for all of its devices.
            If Invokation.CatalogInfo.Icon_sel = "PN" Then
                Return iTci.TCI_ReadReq(Device.Invokation.Config.DeviceCommReference, Slot, subSlot, Index, ErrResult)
            End If
            ' Mid from position 4 drops the first three characters, so a path name "ABC12" gives
            ' the reference "12".
            Return iTci.TCI_ReadReq(Mid(Device.Invokation.Path.Name, 4), Slot, 1, Index, ErrResult)

        End If
        Return iFnl.DP_Read(Device.Invokation.Config.BusAddress, Slot, Index, ErrResult)

    End Function
    ''' <summary>
    ''' Routes the write the same way DP_Read routes a read. With no gateway, it sets ErrResult to
    ''' -1 and writes nothing.
    ''' </summary>
    Public Sub DP_Write(ByRef Device As ClsTopMaster, ByVal Slot As Integer, ByVal subSlot As Integer, ByVal Index As Integer, ByVal Daten As Byte(), ByRef ErrResult As Integer)
        If IsNothing(iFnl) Then
            If IsNothing(iTci) Then
                ErrResult = -1
            ElseIf Invokation.CatalogInfo.Icon_sel = "PN" Then
                iTci.TCI_WriteReq(Device.Invokation.Config.DeviceCommReference, Slot, subSlot, Index, Daten, ErrResult)
            Else
                iTci.TCI_WriteReq(Mid(Device.Invokation.Path.Name, 4), Slot, 1, Index, Daten, ErrResult)
            End If
        Else
            iFnl.DP_Write(Device.Invokation.Config.BusAddress, Slot, Index, Daten, ErrResult)
        End If
    End Sub
    ''' <summary>
    ''' On the TCI route, the gateway's result is returned directly and bIsConnected is not changed.
    ''' On the FNL route, only the bus address is passed, and the result is kept for Disconnect.
    ''' </summary>
    Public Overloads Overrides Function Connect(ByRef Device As ClsTopMaster) As Boolean
        If IsNothing(iFnl) Then
            If IsNothing(iTci) Then Return False
            If Invokation.CatalogInfo.Icon_sel = "PN" Then
                Return iTci.ConnectRequest(Device.Invokation.Config.DeviceCommReference, Device.Invokation.Config.BusAddress, Device.Invokation.Config.NameOfStation, Device.Invokation.CatalogInfo.DeviceId, Device.Invokation.CatalogInfo.VendorId)
            End If
            Return iTci.ConnectRequest(Mid(Device.Invokation.Path.Name, 4), Device.Invokation.Config.BusAddress, Device.Invokation.Config.NameOfStation, Device.Invokation.CatalogInfo.DeviceId, Device.Invokation.CatalogInfo.VendorId)

        End If
        bIsConnected = iFnl.ConnectRequest(Device.Invokation.Config.BusAddress)
        Return bIsConnected
    End Function
    ''' <summary>
    ''' Returns True whatever the gateway reports. The outcome is kept only in bIsConnected, which
    ''' becomes False when the disconnect request succeeds.
    ''' </summary>
    Public Overloads Overrides Function Disconnect(ByRef Device As ClsTopMaster) As Boolean
        If IsNothing(iFnl) Then
            If IsNothing(iTci) Then Return True
            If Invokation.CatalogInfo.Icon_sel = "PN" Then
                bIsConnected = Not (iTci.DisconnectRequest(Device.Invokation.Config.DeviceCommReference))
            Else
                bIsConnected = Not (iTci.DisconnectRequest(Mid(Device.Invokation.Path.Name, 4)))
            End If
            Return True
        End If
        If Not bIsConnected Then Return True
        bIsConnected = Not (iFnl.DisconnectRequest(Device.Invokation.Config.BusAddress))
        Return True
    End Function

    ''' <summary>
    ''' Starts with no adapter and actGateway at None, so GoOnline must run before any request
    ''' reaches a gateway.
    ''' </summary>
    Public Sub New()
        iFnl = Nothing
        iTci = Nothing
        bIsConnected = False
    End Sub
    ''' <summary>
    ''' Builds or reuses the adapter for the configured gateway and brings it online. Any gateway
    ''' other than CS or FNL returns False.
    ''' </summary>
    Public Overloads Overrides Function GoOnline() As Boolean
        Dim success As Boolean = False

        Dim active As Boolean
        Dim inOffset As Integer
        Dim outOffset As Integer

        '
        ' Wechsel des Adapters
        '
        If Me.actGateway <> Me.Invokation.Config.Gateway Then
            ' At most one adapter is set, so the old one is taken offline and dropped before the
            ' adapter for the new gateway is built.
            If Not IsNothing(Me.iFnl) Then
                Me.iFnl.GoOffline()
                Me.iFnl = Nothing
            ElseIf Not IsNothing(Me.iTci) Then
                Me.iTci.GoOffline()
                Me.iTci = Nothing
            End If
            Me.actGateway = clsProject.e_Gateway.None
        End If
        Select Case Me.Invokation.Config.Gateway
            Case clsProject.e_Gateway.CS
                Me.iFnl = Nothing
                If IsNothing(Me.iTci) Then Me.iTci = New ClsCSTCI()
                Me.actGateway = clsProject.e_Gateway.CS
                ' The identifier string passed to the adapter depends only on whether this
                ' subnet's icon is "PN".
                If Invokation.CatalogInfo.Icon_sel = "PN" Then
                    success = iTci.GoOnline("DFC98364-DAB8-493B-BB92-23B3F92FEBCD")
                Else
                    success = iTci.GoOnline("036D1499-387B-11D4-86E1-00E0987270B9")
                End If
            Case clsProject.e_Gateway.FNL
                Me.iTci = Nothing
                ' The colon-joined statements belong to the inner If, so iFnl is taken offline and
                ' rebuilt only when the IP address changed; otherwise the existing one is reused.
                If Me.iFnl Is Nothing Then Me.iFnl = New ClsDPFNL() Else If actIPAddress <> Me.Invokation.Config.IPAddress Then Me.iFnl.GoOffline() : Me.iFnl = New ClsDPFNL()
                Me.actGateway = clsProject.e_Gateway.FNL
                Me.actIPAddress = Me.Invokation.Config.IPAddress

                Me.iFnl.SetParameter("IOLDT" & Me.Invokation.Config.IPAddress & "_" & Me.Invokation.Config.BusAddress & "_" & Me.Invokation.Config.Baudrate, Me.Invokation.Config.BusAddress, Me.Invokation.Config.Baudrate)

                success = Me.iFnl.GoOnline(active)
                ' When the adapter reports no active state, no slave is loaded and the GoOnline
                ' result is returned as it is.
                If success And active Then
                    ' The first failing load ends the loop, and offsets of later devices keep
                    ' their old values.
                    For Each Device As ClsTopMaster In Master.Values
                        ' CToVB turns "0x1A2B" into "&H1A2B", which Val reads as 6699.
                        success = Me.iFnl.LoadSlaveParameter(Device.Invokation.Config.BusAddress, Device.myPrm, Device.myConfig, Val(Me.CToVB(Device.Invokation.CatalogInfo.DeviceId)), Device.SumInLen, Device.SumOutLen, inOffset, outOffset)
                        If Not success Then Exit For
                        Me.InputOffsets(Device.Invokation.Config.BusAddress) = inOffset
                        Me.OutputOffsets(Device.Invokation.Config.BusAddress) = outOffset
                    Next
                    Dim Diag As Byte()
                    Dim ErrResult As Integer
                    Dim conflict As Boolean = False
                    If success Then
                        For Each Device As ClsTopMaster In Master.Values
                            Diag = Me.iFnl.GetDiag(Device.Invokation.Config.BusAddress, ErrResult)
                            ' A negative ErrResult fails the start; a positive one skips the
                            ' conflict check for that device. Byte 3 counts as a conflict when it
                            ' is neither 255 nor this subnet's own bus address.
                            If ErrResult <> 0 Then
                                If ErrResult < 0 Then success = False
                            ElseIf (Diag(3) <> 255) And Diag(3) <> Me.Invokation.Config.BusAddress Then
                                conflict = True
                            End If

                            If Not success Then Exit For
                        Next
                    End If
                    ' Data exchange starts only when every load and diagnosis succeeded and no
                    ' conflict was seen. A conflict alone leaves success True.
                    If success And Not conflict Then
                        success = Me.iFnl.StartDataExchange()
                    End If
                End If
            Case Else
                success = False
        End Select
        Return success
    End Function
    ''' <summary>
    ''' Takes whichever adapter exists offline but keeps it and actGateway, so a later GoOnline for
    ''' the same gateway and address reuses it. Returns False only when no adapter exists.
    ''' </summary>
    Public Overloads Overrides Function GoOffline() As Boolean
        If IsNothing(Me.iFnl) Then
            If IsNothing(Me.iTci) Then Return False
            Me.iTci.GoOffline()
        Else
            Me.iFnl.GoOffline()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Replaces the first two characters with "&amp;H" without checking them; for example, "0x00FF"
    ''' becomes "&amp;H00FF".
    ''' </summary>
    Private Function CToVB(ByVal s As String) As String
        Dim Result As String = ""
        Result = "&H" & Mid(s, 3)
        Return Result
    End Function
    ''' <summary>
    ''' The target is the caller's offset plus the stored output offset, so offset 2 with a stored
    ''' 10 writes at 12. Only the FNL route supports this, and without iFnl it returns False.
    ''' </summary>
    Public Function WriteProcessData(ByRef Device As ClsTopMaster, ByRef bytes As Byte(), ByVal offset As Integer) As Boolean
        If IsNothing(Me.iFnl) Then Return False
        Return Me.iFnl.WriteProcessData(bytes, offset + Me.OutputOffsets(Device.Invokation.Config.BusAddress))
    End Function
    ''' <summary>
    ''' The serial-number overloads, PollForResult and SendBlock have no work on this subnet and
    ''' report True or 0.
    ''' </summary>
    Public Overloads Overrides Function GoOffline(ByVal SerialNumber As String) As Boolean
        Return True
    End Function

    Public Overloads Overrides Function GoOnline(ByVal SerialNumber As String) As Boolean
        Return True
    End Function

    Public Overloads Overrides Function PollForResult(ByVal id As String) As Integer
        Return 0
    End Function

    Public Overrides Function SendBlock(ByVal id As String, ByVal Command As ClsTHeader) As Boolean
        Return True
    End Function
End Class
