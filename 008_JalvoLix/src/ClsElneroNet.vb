''' <summary>
''' Declares bindings into a native library for board connection, process data and block messaging,
''' plus the fixed-layout structures those calls read and write. ConnectBoardEx returns a handle
''' that the Ex functions, VBGetStatus and the send and receive functions take as their first
''' argument. A request structure goes out through one of the VBSendRequestBlock aliases.
''' VBCheckReceiveBlock reports Group and Service values, and a structure of the matching shape is
''' filled through a VBGetReceiveBlock alias. Each message structure opens with a four-byte
''' ClsTHeader, followed by byte and UInt16 fields and a 250-byte trailing array.
''' </summary>
Public Class ClsElneroNet
    ''' <summary>
    ''' The handle comes back through the ByRef argument, while the function's own UShort is its
    ''' return value; ConnectBoard and GetProcessData below take no handle at all.
    ''' </summary>
    Declare Function ConnectBoardEx Lib "tmgnet.dll" (ByVal Board As String, ByVal Protocol As UShort, ByRef Handle As UShort) As UShort
    Declare Function ConnectBoard Lib "tmgnet.dll" (ByVal Board As String, ByVal Protocol As UShort) As UShort
    Declare Function DisconnectBoardEx Lib "tmgnet.dll" (ByVal Handle As UShort) As UShort
    Declare Function ResetBoardEx Lib "tmgnet.dll" (ByVal Handle As UShort) As UShort
    Declare Function GetProcessData Lib "tmgnet.dll" (ByVal DataOffset As UShort, ByVal DataLen As UShort, ByVal ProcessData As String, ByVal UserLock As UShort) As UShort
    ''' <summary>
    ''' DataOffset and DataLen are UShort, so each is limited to 0–65535; the data travels as an
    ''' ANSI String under Declare's default string marshalling.
    ''' </summary>
    Declare Function PutProcessDataEx Lib "tmgnet.dll" (ByVal Handle As UShort, ByVal DataOffset As UShort, ByVal DataLen As UShort, ByVal ProcessData As String, ByVal UserLock As UShort) As UShort
    Declare Function VBGetStatus Lib "tmgnet.dll" (ByVal Handle As UShort, ByVal SlaveAdd As UShort) As UShort

    ''' <summary>
    ''' Sits first in every message structure below, so Service, Group, Result and CommandID always
    ''' land at byte offsets 0 to 3 of each block passed to or filled by the native calls.
    ''' </summary>
    Structure ClsTHeader
        Public Service As Byte
        Public Group As Byte
        Public Result As Byte
        Public CommandID As Byte
    End Structure

    ''' <summary>
    ''' Size tells the native side how much room the buffer string has, so the string should be
    ''' created with at least that many characters before the call.
    ''' </summary>
    Declare Sub VBGetELNEROErrorMessage Lib "tmgnet.dll" (ByVal ErrorCode As UInt16, ByVal Language As UInt16, ByVal ELNEROErrorMessageBuffer As String, ByVal Size As UInt16)

    Structure TProcessData
        ''' <summary>
        ''' ByValArray with SizeConst 250 embeds the bytes inline; the managed array must be
        ''' allocated with exactly 250 elements before marshalling, otherwise the interop marshaller
        ''' throws. The same applies to every 250-byte array in this class.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public data() As Byte
    End Structure

    Structure TInitDPMaster
        Public Header As ClsTHeader
        Public HardwareRelease As Byte
        Public SoftwareRelease As Byte
        Public ThisStation As Byte
        Public Baudrate As Byte
        Public ErrorActionFlag As Byte
        Public EnableClass2Server As Byte
        Public DataControlTime As UInt16
        ''' <summary>
        ''' Offsets are header 0–3, the six single bytes 4–9, and DataControlTime 10–11, so
        ''' DummyData starts at 12.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public DummyData() As Byte
    End Structure

    Structure TLoadSlaveParameters
        Public Header As ClsTHeader
        Public SlaveAddress As Byte
        Public SLFlag As Byte
        Public WDFact1 As Byte
        Public WDFact2 As Byte
        Public IdentNumber As UInt16
        Public FreezeRequested As Byte
        Public SyncRequested As Byte
        Public UserPrmLength As Byte
        ''' <summary>
        ''' With header 0–3, SlaveAddress to WDFact2 at 4–7, IdentNumber 8–9, and FreezeRequested,
        ''' SyncRequested and UserPrmLength at 10–12, this byte fills 13 so MinSlaveInterval lands
        ''' on the even offset 14.
        ''' </summary>
        Public DdummyByte2 As Byte
        Public MinSlaveInterval As UInt16
        Public GroupIdent As Byte
        Public MaxDiagLength As Byte
        Public OffsetInputs As Short
        Public OffsetOutputs As Short
        Public ConfigLength As Byte
        ''' <summary>
        ''' ConfigLength sits at offset 22 after GroupIdent 16, MaxDiagLength 17 and the two Short
        ''' offsets at 18 and 20, so this array starts at 23.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public ConfigAndUserPrmData() As Byte
    End Structure


    '//IODD Device File Input-Structure
    Structure TMailboxData
        ''' <summary>
        ''' data follows the header directly, from offset 4.
        ''' </summary>
        Public Header As ClsTHeader
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public data() As Byte
    End Structure

    '//IODD All Info Input-Structure
    Structure TDDLMParameter
        ''' <summary>
        ''' Handle, SlotNumber, Index and Length take offsets 4–7 and data starts at 8; the same
        ''' layout is used for both sending and receiving through the Parameter aliases.
        ''' </summary>
        Public Header As ClsTHeader
        Public Handle As Byte
        Public SlotNumber As Byte
        Public Index As Byte
        Public Length As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public data() As Byte
    End Structure

    Structure TGetDiag
        ''' <summary>
        ''' Station and Length take offsets 4 and 5, so Data starts at 6.
        ''' </summary>
        Public Header As ClsTHeader
        Public Station As Byte
        Public Length As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public Data() As Byte
    End Structure

    ''' <summary>
    ''' All nine declarations bind the single entry point VBSendRequestBlock through Alias, each
    ''' with a different ByRef structure type, so the argument's type picks which layout is
    ''' marshalled; being ByRef, any changes the native side makes are copied back into the caller's
    ''' structure.
    ''' </summary>
    Declare Function VBSendRequestBlockBusPar Lib "tmgnet.dll" Alias "VBSendRequestBlock" (ByVal Handle As UShort, ByRef SendBox As TBusParameter) As UShort
    Declare Function VBSendRequestBlockSlavePar Lib "tmgnet.dll" Alias "VBSendRequestBlock" (ByVal Handle As UShort, ByRef SendBox As TLoadSlaveParameters) As UShort
    Declare Function VBSendRequestBlockInitMaster Lib "tmgnet.dll" Alias "VBSendRequestBlock" (ByVal Handle As UShort, ByRef SendBox As TInitDPMaster) As UShort
    Declare Function VBSendRequestBlockAbort Lib "tmgnet.dll" Alias "VBSendRequestBlock" (ByVal Handle As UShort, ByRef SendBox As TDDLMAbort) As UShort
    Declare Function VBSendRequestBlockInitiate Lib "tmgnet.dll" Alias "VBSendRequestBlock" (ByVal Handle As UShort, ByRef SendBox As TDDLMInitiateReq) As UShort
    Declare Function VBSendRequestBlockParameter Lib "tmgnet.dll" Alias "VBSendRequestBlock" (ByVal Handle As UShort, ByRef SendBox As TDDLMParameter) As UShort
    Declare Function VBSendRequestBlockData Lib "tmgnet.dll" Alias "VBSendRequestBlock" (ByVal Handle As UShort, ByRef SendBox As TMailboxData) As UShort
    Declare Function VBSendRequestBlockDiag Lib "tmgnet.dll" Alias "VBSendRequestBlock" (ByVal Handle As UShort, ByRef SendBox As TGetDiag) As UShort
    Declare Function VBSendRequestBlockLayer2 Lib "tmgnet.dll" Alias "VBSendRequestBlock" (ByVal Handle As UShort, ByRef SendBox As TLayer2) As UShort

    ''' <summary>
    ''' Returns Group and Service through ByRef arguments, matching the header fields of the same
    ''' names, which a caller can use to choose the typed VBGetReceiveBlock variant below.
    ''' </summary>
    Declare Function VBCheckReceiveBlock Lib "tmgnet.dll" Alias "VBCheckReceiveBlock" (ByVal Handle As UShort, ByRef Group As UShort, ByRef Service As UShort) As UShort

    ''' <summary>
    ''' Each receive variant maps VBGetReceiveBlock onto one structure type; mbresult comes back
    ''' ByRef, and MaxDataLen is a Byte, so it cannot exceed 255.
    ''' </summary>
    Declare Function VBGetReceiveBlockBusPar Lib "tmgnet.dll" Alias "VBGetReceiveBlock" (ByVal Handle As UShort, ByRef ReceiveBoxPtr As TBusParameter, ByRef mbresult As UShort, ByVal MaxDataLen As Byte) As UShort
    Declare Function VBGetReceiveBlockInitMaster Lib "tmgnet.dll" Alias "VBGetReceiveBlock" (ByVal Handle As UShort, ByRef ReceiveBoxPtr As TInitDPMaster, ByRef mbresult As UShort, ByVal MaxDataLen As Byte) As UShort
    Declare Function VBGetReceiveBlockSlavePar Lib "tmgnet.dll" Alias "VBGetReceiveBlock" (ByVal Handle As UShort, ByRef ReceiveBoxPtr As TLoadSlaveParameters, ByRef mbresult As UShort, ByVal MaxDataLen As Byte) As UShort
    Declare Function VBGetReceiveBlockInitiate Lib "tmgnet.dll" Alias "VBGetReceiveBlock" (ByVal Handle As UShort, ByRef ReceiveBoxPtr As TDDLMInitiateCon, ByRef mbresult As UShort, ByVal MaxDataLen As Byte) As UShort
    Declare Function VBGetReceiveBlockAbort Lib "tmgnet.dll" Alias "VBGetReceiveBlock" (ByVal Handle As UShort, ByRef ReceiveBoxPtr As TDDLMAbort, ByRef mbresult As UShort, ByVal MaxDataLen As Byte) As UShort
    Declare Function VBGetReceiveBlockParameter Lib "tmgnet.dll" Alias "VBGetReceiveBlock" (ByVal Handle As UShort, ByRef ReceiveBoxPtr As TDDLMParameter, ByRef mbresult As UShort, ByVal MaxDataLen As Byte) As UShort
    Declare Function VBGetReceiveBlockData Lib "tmgnet.dll" Alias "VBGetReceiveBlock" (ByVal Handle As UShort, ByRef ReceiveBoxPtr As TMailboxData, ByRef mbresult As UShort, ByVal MaxDataLen As Byte) As UShort
    Declare Function VBGetReceiveBlockDiag Lib "tmgnet.dll" Alias "VBGetReceiveBlock" (ByVal Handle As UShort, ByRef ReceiveBoxPtr As TGetDiag, ByRef mbresult As UShort, ByVal MaxDataLen As Byte) As UShort
    Declare Function VBGetReceiveBlockLayer2 Lib "tmgnet.dll" Alias "VBGetReceiveBlock" (ByVal Handle As UShort, ByRef ReceiveBoxPtr As TLayer2, ByRef mbresult As UShort, ByVal MaxDataLen As Byte) As UShort

    Structure TBusParameter
        Public Header As ClsTHeader
        Public Baudrate As Byte
        Public Dummy As Byte
        ''' <summary>
        ''' Baudrate and Dummy fill offsets 4 and 5, so SlotTime starts at 6, MinTsdr at 8 and
        ''' MaxTsdr at 10; the five single bytes then occupy 12–16 and DummyData begins at 17.
        ''' </summary>
        Public SlotTime As UInt16
        Public MinTsdr As UInt16
        Public MaxTsdr As UInt16
        Public Tqui As Byte
        Public Tset As Byte
        Public Gap As Byte
        Public HSA As Byte
        Public MaxRetry As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public DummyData() As Byte
    End Structure

    Structure TDDLMAbort
        Public Header As ClsTHeader
        ''' <summary>
        ''' Handle, Subnet and Instance take offsets 4–6, so DummyData starts at 7; this one layout
        ''' serves both the Abort send and receive aliases.
        ''' </summary>
        Public Handle As Byte
        Public Subnet As Byte
        Public Instance As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public DummyData() As Byte
    End Structure

    Structure TDDLMInitiateCon
        ''' <summary>
        ''' Used only on the receive side through VBGetReceiveBlockInitiate, whereas
        ''' TDDLMInitiateReq goes out through VBSendRequestBlockInitiate; here just Handle and
        ''' maxLenDataUnit (offsets 4 and 5) precede AddAddrParam at 6.
        ''' </summary>
        Public Header As ClsTHeader
        Public Handle As Byte
        Public maxLenDataUnit As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public AddAddrParam() As Byte
    End Structure

    Structure TDDLMInitiateReq
        Public Header As ClsTHeader
        Public Handle As Byte
        Public RemAdd As Byte
        Public Reserved1 As Byte
        Public Reserved2 As Byte
        Public Reserved3 As Byte
        ''' <summary>
        ''' Reserved3 ends at offset 8, so the default sequential layout inserts one padding byte
        ''' and places SendTimeOut at 10; the next three UInt16 fields fall at 12, 14 and 16, and
        ''' AddAddrParam starts at 18.
        ''' </summary>
        Public SendTimeOut As UInt16
        Public FeaturesSupported As UInt16
        Public ProfileFeaturesSupported As UInt16
        Public ProfileIdentNumber As UInt16
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public AddAddrParam() As Byte
    End Structure

    Structure TLayer2
        Public Header As ClsTHeader
        ''' <summary>
        ''' DA, SSAP, DSAP, Mode and Length occupy offsets 4–8, so Data starts at 9.
        ''' </summary>
        Public DA As Byte
        Public SSAP As Byte
        Public DSAP As Byte
        Public Mode As Byte
        Public Length As Byte
        ''' <summary>
        ''' Length is a Byte, so it can express 0–255, while the marshalled Data array is fixed at
        ''' 250 bytes.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public Data() As Byte
    End Structure

End Class
