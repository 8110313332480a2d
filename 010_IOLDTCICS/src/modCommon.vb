''' <summary>
''' Holds shared state: the ProgID that GoOnline passes to CreateObject, and DoingEvents, which the
''' connection wait loops keep True around each Application.DoEvents.
''' </summary>
Module modCommon
    Public TCI_CS_ProgID As String = ""

    '================
    'Common Variables
    '================
    Public DoingEvents As Boolean = False

    Public Sub DPrint(ByVal Text As String, Optional ByRef request() As Byte = Nothing)

        Dim ts As Date = Now()


        Dim mySecond As String = sfix(ts.Second.ToString, 2)
        Dim myMsec As String = ":"
        Dim myMinute As String = sfix(ts.Millisecond.ToString, 3)

        Dim myTimeStr As String = mySecond & myMsec & myMinute
        Dim reqStr As String = ""
        If Not IsNothing(request) Then
            reqStr = " : " & IOLDT_C.DisplayByteString(request, IOLDT_C.eFormat.ShortHex, -1)
        End If


    End Sub
    ''' <summary>
    ''' Right-aligns text in len characters; for example, sfix("7", 2) gives " 7".
    ''' </summary>
    Private Function sfix(ByVal text As String, ByVal len As Integer) As String
        sfix = Right("                                " & text, len)
    End Function
End Module
