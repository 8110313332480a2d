' Stands in for the FDT 1.x type library (Fdt100.dll, COM interop of the FDT communication server).
' It declares only the members that JalvoLix (008) and IOLDT_CICS (010) call. The real server is
' created at run time with CreateObject(<CommServer-ProgID>); without one, that call fails and the
' callers go offline.

''' <summary>Communication channel of an FDT communication DTM, as the frame application sees it.</summary>
<ComVisible(True)>
Public Interface IFdtCommunication
    Function ConnectRequest(ByVal callback As IFdtCommunicationEvents, ByVal invokeId As String, ByVal protocolId As String, ByVal xmlConnectRequest As String) As Boolean
    Function DisconnectRequest(ByVal invokeId As String, ByVal xmlDisconnectRequest As String) As Boolean
    Function TransactionRequest(ByVal invokeId As String, ByVal xmlTransactionRequest As String) As Boolean
    Function GetSupportedProtocols() As String
End Interface

''' <summary>Answers of the communication channel, called back on the object given to ConnectRequest.</summary>
<ComVisible(True)>
Public Interface IFdtCommunicationEvents
    Sub OnAbort(ByVal communicationReference As String)
    Sub OnConnectResponse(ByVal invokeId As String, ByVal response As String)
    Sub OnDisconnectResponse(ByVal invokeId As String, ByVal response As String)
    Sub OnTransactionResponse(ByVal invokeId As String, ByVal response As String)
End Interface
