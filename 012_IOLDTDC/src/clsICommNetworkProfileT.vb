' Gives a read-only view of the communication network profile. The abstract
' clsICommNetworkProfileT is implemented by clsIOLinkCommNetworkProfileT, which reads the xsitype,
' revision, test configurations and physical layer connections from the device description.
' TransportLayer, PhysicalLayer and Test are thin wrappers that hold the device and read the
' description's fields on each access rather than copying them at construction. Connection wraps
' each physical layer connection in a new clsConnection, and returns Nothing when the description
' lists none.
Imports IOLDT_IODI


Partial Public Class clsDeviceType

    ''' <summary>
    ''' Abstract profile view. CommNetworkProfile returns Nothing instead of an instance for any
    ''' xsitype it does not recognise.
    ''' </summary>
    Public MustInherit Class clsICommNetworkProfileT


        Public MustOverride ReadOnly Property xsitype() As String

        Public MustOverride ReadOnly Property Revision() As iIODI.eIOLRevision

        Public MustOverride ReadOnly Property TransportLayer() As clsTransportLayer

        Public MustOverride ReadOnly Property Test() As clsTest

        Public MustOverride ReadOnly Property Connection() As clsConnection()

    End Class


    ''' <summary>
    ''' Serves all three xsitypes that CommNetworkProfile recognises; every getter reads the same
    ''' description fields whatever the type.
    ''' </summary>
    Public Class clsIOLinkCommNetworkProfileT
        Inherits clsICommNetworkProfileT

        Private vDT As clsDeviceCatalog.clsDeviceT
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT)
            vDT = DeviceT
        End Sub


        Public Overrides ReadOnly Property xsitype() As String
            Get
                Return vDT.IODD.CommNetworkProfile.xsitype
            End Get
        End Property


        ''' <summary>
        ''' The revision stored in the profile. The process data id choice in DeviceFunction reads
        ''' IOLCommNetProfile.IOLRevision instead.
        ''' </summary>
        Public Overrides ReadOnly Property Revision() As iIODI.eIOLRevision
            Get
                Return vDT.IODD.CommNetworkProfile.iolinkRevision
            End Get
        End Property


        Public Overrides ReadOnly Property TransportLayer() As clsTransportLayer
            Get
                Return New clsTransportLayer(vDT)
            End Get
        End Property


        Public Overrides ReadOnly Property Test() As clsTest
            Get
                Return New clsTest(vDT)
            End Get
        End Property

        ''' <summary>
        ''' Builds one new wrapper per physical layer connection, in stored order, and returns
        ''' Nothing rather than an empty array when none are listed. Unlike
        ''' clsDeviceVariant.Connection, it does not filter by product.
        ''' </summary>
        Public Overrides ReadOnly Property Connection() As clsConnection()
            Get
                If IsNothing(vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.Connection) = False Then
                    With vDT.IODD
                        Dim Con(.CommNetworkProfile.TransportLayers.PhysicalLayer.Connection.Length - 1) As clsConnection
                        For i As Integer = 0 To .CommNetworkProfile.TransportLayers.PhysicalLayer.Connection.Length - 1
                            Con(i) = New clsConnection(vDT, .CommNetworkProfile.TransportLayers.PhysicalLayer.Connection(i))
                        Next
                        Return Con
                    End With
                End If
                Return Nothing
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Holds only the device; PhysicalLayer is built anew on each read.
    ''' </summary>
    Public Class clsTransportLayer
        Private vDT As clsDeviceCatalog.clsDeviceT
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT)
            vDT = DeviceT
        End Sub

        Public ReadOnly Property PhysicalLayer() As clsPhysicalLayer
            Get
                Return New clsPhysicalLayer(vDT)
            End Get
        End Property

    End Class


    Public Class clsPhysicalLayer
        Private vDT As clsDeviceCatalog.clsDeviceT
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT)
            vDT = DeviceT
        End Sub


        ''' <summary>
        ''' Exposes the description's baudrate field under the name bitrate, as text, without
        ''' conversion.
        ''' </summary>
        Public ReadOnly Property bitrate() As String
            Get
                Return vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.baudrate
            End Get
        End Property

        Public ReadOnly Property minCycleTime() As String
            Get
                Return vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime
            End Get
        End Property

        Public ReadOnly Property sioSupported() As Boolean
            Get
                Return vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.sioSupported
            End Get
        End Property

        Public ReadOnly Property mSequenceCapability() As Byte
            Get
                Return vDT.IODD.CommNetworkProfile.TransportLayers.PhysicalLayer.mSequenceCapability
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Config1 to Config3 share one structure type and Config7 has its own. Each read returns the
    ''' stored structure.
    ''' </summary>
    Public Class clsTest
        Private vDT As clsDeviceCatalog.clsDeviceT
        Friend Sub New(ByRef DeviceT As clsDeviceCatalog.clsDeviceT)
            vDT = DeviceT
        End Sub

        Public ReadOnly Property Config1() As clsIODD.s_Test_Config123
            Get
                Return vDT.IODD.CommNetworkProfile.Test.Config1
            End Get
        End Property


        Public ReadOnly Property Config2() As clsIODD.s_Test_Config123
            Get
                Return vDT.IODD.CommNetworkProfile.Test.Config2
            End Get
        End Property


        Public ReadOnly Property Config3() As clsIODD.s_Test_Config123
            Get
                Return vDT.IODD.CommNetworkProfile.Test.Config3
            End Get
        End Property


        Public ReadOnly Property Config7() As clsIODD.s_Test_Config7
            Get
                Return vDT.IODD.CommNetworkProfile.Test.Config7
            End Get
        End Property

    End Class

End Class
