Module modCommon
    Public Enum e_EngineeringTool
        Andere = 0
        STEP7 = 1
        ELNERO_Demo = 2
    End Enum

    Public Const DEBUG_TAB_ENABLED As Boolean = False
    Public Const ENABLE_FTDI_DRIVER As Boolean = False
    Public SIMULATIONenable As Boolean = False
    Public EngineeringTool As e_EngineeringTool = modCommon.e_EngineeringTool.Andere      'Freier Parameter, der den "Zusatz" des Window Titels festlegt (zb STEP7)
    Public TCI As Boolean
    Public DEBUG_TCI As Boolean
    Public ONLINE As Boolean = False
    Public DevSupport As Boolean = False
    Public DevSupportEnabled As Boolean = False

    Public DoingEvents As Boolean = False




    Public Const c_Titel As String = "IO-Link Device Tool"
    Public Const c_TCI_ProjectPath As String = "IO-Link Device Tool"
    Public Const c_ProjectFileName As String = "IO-Link Device Tool Project.xml"
    Public Const c_PathToDevices As String = "Devices"
    Public Const c_PathToProjects As String = "Projects"
    Public Const c_PathToTPF As String = "TPF"
    Public Const c_FileName_DTini As String = "IO-Link Device Tool INI.xml"
    Public Const c_FileName_DTexe As String = "IO-Link Device Tool.exe"
    Public Const c_FileName_DTpid As String = "IO-Link Device Tool PID.xml"
    Public Const c_FileName_Text As String = "IO-Link Device Tool Text.xml"
    Public Const c_FileName_Help As String = "IO-Link Device Tool - Help - "
    Public Const c_ProjectsLastOpen As Integer = 5
    Public Const c_FileName_Catalog As String = "IO-Link Device Tool Catalog.xml"
    Public Const TEMP As String = "ELNERO_IOLINKDEVICE_ELNERO"
    ''' <summary>
    ''' Holds a single double-quote character.
    ''' </summary>
    Public Const AZ As String = """"

    Public Ctg As New ClsCatalog
    Public INI As New ClsIni
    Public Project As New clsProject
    Public Texts As New clsText
    Public Custom As New clsCustom
    Public Factory As New ClsFactory

    Public TempPath As String
    ''' <summary>
    ''' 8 × 256 × 256 × 64 = 33,554,432 bytes, about 32 MiB, allocated when the module is first
    ''' used.
    ''' </summary>
    Public Param(7, 255, 255, 63) As Byte
    Public xLib As New clsXML
    Public XMLElement As String = ""
    ''' <summary>
    ''' One entry per port, eight in total, matching c_MaxAnzPorts.
    ''' </summary>
    Public SimulationInitialized() As Boolean = {False, False, False, False, False, False, False, False}
    Public Const c_MaxAnzPorts As Integer = 8
    ''' <summary>
    ''' Not created here. It must be assigned before TryCall or Handlequeue runs, or they throw.
    ''' </summary>
    Public EventQueue As Queue(Of CEvent)


    ''' <summary>
    ''' Führt alle Events aus
    ''' </summary>
    Public Function Handlequeue() As Boolean
        ' This While acts as an If: it returns False at once when the queue is empty.
        While EventQueue.Count = 0
            Return False
        End While
        While EventQueue.Count > 0
            ' Events enqueued by a running event are picked up by this same loop, in FIFO order.
            EventQueue.Dequeue.CallEvent()
        End While
        Return True
    End Function

    Public MustInherit Class CEvent
        Public e As EventArgs
        Public s As Object
        Public MustOverride Sub CallEvent()

        ''' <summary>
        ''' Fügt das Event der Liste hinzu oder ruft es direkt auf
        ''' </summary>
        Sub TryCall()
            ' While DoingEvents is True the event is only queued. Otherwise it runs at once and
            ' the queue is then drained.
            If DoingEvents Then
                EventQueue.Enqueue(Me)
            Else
                CallEvent()
                Handlequeue()
            End If
        End Sub
    End Class

    Private InstanceLock As IO.FileStream

    ''' <summary>
    ''' Counts every process with the same executable name, and takes a lock on a file beside the
    ''' exe that a running instance holds (Mono lists other instances as "mono-sgen"). Returns
    ''' False when only this one runs, because the function value is never set on that path.
    ''' </summary>
    Public Function AppPrevInstance(Optional bShowMsg As Boolean = True, Optional bAppActivate As Boolean = True) As Boolean
        'Ermittle, ob "IO-Link Device Tool" bereits gestartet wurden

        'Multiple "IO-Link Device Tool" sind nicht zulässig !

        Dim Locked As Boolean = True
        InstanceLock = New IO.FileStream(My.Application.Info.DirectoryPath & "\IO-Link Device Tool.lock", IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Try : InstanceLock.Lock(0, 1) : Catch ex As IO.IOException : Locked = False : End Try
        If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 Or Not Locked Then
            If bShowMsg = True Then
                MsgBox(msg("ApplicationRunning"), MsgBoxStyle.Critical)
            End If
            If bAppActivate = True Then
                For Each P As System.Diagnostics.Process In System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)
                    If P.Id <> System.Diagnostics.Process.GetCurrentProcess.Id Then
                        AppActivate(P.Id)
                        Exit For
                    End If
                Next
            End If
            Return True
        End If

    End Function

    Function GetFile(FileWithPath As String) As String
        Dim I As Integer

        ' With no separator ("\" or "/") the loop ends with I = 0, so the whole string is returned.
        ' "C:\a\b.xml" gives "b.xml", and a trailing separator gives "".
        For I = Len(FileWithPath) To 1 Step -1
            If Mid(FileWithPath, I, 1) = "\" Or Mid(FileWithPath, I, 1) = "/" Then Exit For
        Next

        GetFile = Mid(FileWithPath, I + 1, Len(FileWithPath))

    End Function

    Function GetPath(Datei As String) As String

        ' "C:\a\b.xml" gives "C:\a". Without a separator ("\" or "/") the result is "".
        If IsNothing(Datei) Then Return ""
        If InStr(Datei, "\") = 0 And InStr(Datei, "/") = 0 Then Return ""
        While Right(Datei, 1) <> "\" And Right(Datei, 1) <> "/"
            Datei = Left(Datei, Len(Datei) - 1)
        End While
        Datei = Left(Datei, Len(Datei) - 1)
        Return Datei
    End Function

    Function GetPathWithSlash(Datei As String) As String

        ' Same cut as GetPath but keeps a separator: "C:\a\b.xml" gives "C:\a\". Without a
        ' separator ("\" or "/") the result is "".
        If InStr(Datei, "\") = 0 And InStr(Datei, "/") = 0 Then Return ""
        While Right(Datei, 1) <> "\" And Right(Datei, 1) <> "/"
            Datei = Left(Datei, Len(Datei) - 1)
        End While
        Datei = Left(Datei, Len(Datei) - 1)
        Return Datei & "\"
    End Function


    Public Function msg(Name As String) As String
        Dim Text As String
        Text = Texts.Getmsg(Name)
        Return Text
    End Function

    Function StrToName(Text As String) As String
        'Setze Text (in "Name") nur nach definierten Konventionen um

        Dim x As Integer
        ' The prefix keeps the result from starting with a digit. Anything outside A–Z, a–z and
        ' 0–9 becomes "_", so "Temp 1.5" gives "ID_Temp_1_5". Nothing gives "ID_".
        Dim Name As String = "ID_"

        If IsNothing(Text) Then Text = ""

        'Übernehme nur gültige Ziffern
        For x = 0 To Text.Length - 1
            Select Case Mid(Text, x + 1, 1)
                Case "A" To "Z"
                    Name = Name & Mid(Text, x + 1, 1)
                Case "a" To "z"
                    Name = Name & Mid(Text, x + 1, 1)
                Case "0" To "9"
                    Name = Name & Mid(Text, x + 1, 1)
                Case Else
                    Name = Name & "_"
            End Select
        Next

        Return Name
    End Function

    Function SelectNode(ByRef TV As TreeView, ByRef TNC As TreeNodeCollection, Name As String) As Boolean
        Dim Found As Boolean = False

        If TNC.Count > 0 Then
            For Each TN As TreeNode In TNC
                If TN.Name = Name Then
                    TV.SelectedNode = TN
                    Found = True
                    Exit For
                End If
                ' A match inside a child collection is selected and ends the search with True.
                If SelectNode(TV, TN.Nodes, Name) Then
                    Found = True
                    Exit For
                End If
            Next
        End If
        Return Found
    End Function

    Public Function GetDateAndTimeFromString(DatumZeit As String) As DateTime

        ' Tries the current culture first, then en-US, de-DE and de-CH, and the first success
        ' wins. So an ambiguous "03/04/2020" follows the current culture.
        If IsDate(DatumZeit) Then
            GetDateAndTimeFromString = CDate(DatumZeit)
            Exit Function
        End If


        Try
            Dim des2 As New System.Globalization.CultureInfo("en-US")
            GetDateAndTimeFromString = DateTime.Parse(DatumZeit, des2)
        Catch ex As Exception
            GoTo lbl1
        End Try
        Exit Function

lbl1:
        Try
            Dim des2 As New System.Globalization.CultureInfo("de-DE")
            GetDateAndTimeFromString = DateTime.Parse(DatumZeit, des2)
        Catch ex As Exception
            GoTo lbl2
        End Try
        Exit Function


lbl2:
        Try
            Dim des2 As New System.Globalization.CultureInfo("de-CH")
            GetDateAndTimeFromString = DateTime.Parse(DatumZeit, des2)
        Catch ex As Exception
            GoTo lbl3
        End Try
        Exit Function

lbl3:

        ' Unparseable or Nothing input returns 1 March 2000, which callers cannot tell apart from
        ' a real date.
        GetDateAndTimeFromString = CDate("2000-03-01")


    End Function


End Module
