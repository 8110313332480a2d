' Turns FDT communication events into six plain events for the connection object that owns this
' instance. Each XML response is loaded into a DataSet, and the name of its first table selects
' the event. A connect response raises ConnectionOpen with the communication reference.
' Communication errors, aborts and disconnect responses raise ConnectionDisconnect. Transaction
' responses become write or read results, with read data decoded from a hex string.
Imports Fdt100
Imports IOLDT_C
Public Class clsFDTCallback
    Implements IFdtCommunicationEvents
    Public Event ConnectionOpen(ByVal CR As String)
    Public Event ConnectionDisconnect()
    Public Event ReadResponse(ByVal data() As Byte)
    Public Event ReadError(ByVal Errorcode As String)
    Public Event WriteResponse()
    Public Event WriteError(ByVal Errorcode As String)

    Public Sub OnAbort(ByVal communicationReference As String) Implements Fdt100.IFdtCommunicationEvents.OnAbort
        ' The reference is ignored; any abort closes the connection of the owning object.
        RaiseEvent ConnectionDisconnect()
    End Sub

    Public Sub OnConnectResponse(ByVal invokeId As String, ByVal response As String) Implements Fdt100.IFdtCommunicationEvents.OnConnectResponse
        'Connect-Response or CommunicationError
        Dim dset As New DataSet
        Dim trea As New System.IO.StringReader(response)
        Dim xset As New System.Xml.XmlReaderSettings
        xset.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        xset.XmlResolver = Nothing
        ' DTD processing is prohibited and no resolver is set, so the XML cannot pull in external
        ' content.
        dset.ReadXml(System.Xml.XmlReader.Create(trea, xset))
        ' A first table with any other name raises no event, which leaves Connect waiting.
        If dset.Tables(0).TableName = "CommunicationError" Then
            RaiseEvent ConnectionDisconnect()
        ElseIf dset.Tables(0).TableName = "ConnectResponse" Then
            ' Takes communicationReference from the first ConnectResponse row; later requests send
            ' it back.
            RaiseEvent ConnectionOpen(dset.Tables("ConnectResponse").Rows(0)("communicationReference").ToString)
        End If
    End Sub

    Public Sub OnDisconnectResponse(ByVal invokeId As String, ByVal response As String) Implements Fdt100.IFdtCommunicationEvents.OnDisconnectResponse
        'Disconnect-Response or CommunicationError
        RaiseEvent ConnectionDisconnect()
    End Sub

    Public Sub OnTransactionResponse(ByVal invokeId As String, ByVal response As String) Implements Fdt100.IFdtCommunicationEvents.OnTransactionResponse
        'Read/Write-Response or CommunicationError
        'Read_Response
        Dim Res() As Byte
        Dim sbytes As String
        Dim [sbyte] As String
        Dim trea As New System.IO.StringReader(response)
        Dim dset As New DataSet
        ReDim Res(100)
        Dim xset As New System.Xml.XmlReaderSettings
        xset.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        xset.XmlResolver = Nothing
        dset.ReadXml(System.Xml.XmlReader.Create(trea, xset))
        If dset.Tables(0).TableName = "CommunicationError" Then
            RaiseEvent ConnectionDisconnect()
        ElseIf dset.Tables(0).TableName = "WriteResponse" Then
            ' A plain text search on the raw response picks the ResponseError branch, which reads
            ' errorCode1 instead of errorCode.
            If response.Contains("<ResponseError") Then
                'Error-Response podt-200
                If Not IsXMLError(dset.Tables("ResponseError").Rows(0)("errorCode1").ToString) Then
                    RaiseEvent WriteResponse()
                Else
                    RaiseEvent WriteError(dset.Tables("ResponseError").Rows(0)("errorCode1").ToString)
                End If
            Else
                'Positive-Response podt-201
                If Not IsXMLError(dset.Tables("WriteResponse").Rows(0)("errorCode").ToString) Then
                    RaiseEvent WriteResponse()
                Else
                    RaiseEvent WriteError(dset.Tables("WriteResponse").Rows(0)("errorCode").ToString)
                End If
            End If
        ElseIf dset.Tables(0).TableName = "ReadResponse" Then
            If response.Contains("<ResponseError") Then
                'Error-Response podt-100
                If Not IsXMLError(dset.Tables("ResponseError").Rows(0)("errorCode1").ToString) Then
                    ' byteArray is hex text with two characters per byte. For example, "0A1F" has
                    ' length 4, so Res gets upper bound 1 and becomes {&H0A, &H1F}.
                    sbytes = dset.Tables("CommunicationData").Rows(0)("byteArray").ToString
                    ReDim Res(CInt(sbytes.Length / 2 - 1))
                    For ctr As Integer = 0 To CInt(sbytes.Length / 2) - 1
                        [sbyte] = Left(sbytes, 2)
                        sbytes = Mid(sbytes, 3)
                        Res(ctr) = CByte("&H" & [sbyte])
                    Next
                    RaiseEvent ReadResponse(Res)
                Else
                    RaiseEvent ReadError(dset.Tables("ResponseError").Rows(0)("errorCode1").ToString)
                End If
            Else
                'Positive-Response podt-101
                If Not IsXMLError(dset.Tables("ReadResponse").Rows(0)("errorCode").ToString) Then
                    sbytes = dset.Tables("CommunicationData").Rows(0)("byteArray").ToString
                    ReDim Res(CInt(sbytes.Length / 2 - 1))
                    For ctr As Integer = 0 To CInt(sbytes.Length / 2 - 1)
                        [sbyte] = Left(sbytes, 2)
                        sbytes = Mid(sbytes, 3)
                        Res(ctr) = CByte("&H" & [sbyte])
                    Next
                    RaiseEvent ReadResponse(Res)
                Else
                    RaiseEvent ReadError(dset.Tables("ReadResponse").Rows(0)("errorCode").ToString)
                End If
            End If
        End If
    End Sub
    Private Sub printTable(ByVal dset As DataSet)
        For Each myTable As Data.DataTable In dset.Tables
            For Each myRow As Data.DataRow In myTable.Rows
                For Each myColumn As DataColumn In myTable.Columns
                Next
            Next
        Next
    End Sub
    Private Function IsXMLError(ByVal s As String) As Boolean
        ' Example: "0" gives False, "B6" gives True.
        If s = "" Or s = "0" Or s = "00" Then
            Return False
        End If
        Return True
    End Function
End Class
