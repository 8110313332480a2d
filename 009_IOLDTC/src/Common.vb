Imports IOLDT_IODI
Imports IOLDT_C.modCommon.eWriteLog
Imports System.Security.AccessControl
Imports System.Security.Principal

Public Module modCommon

    Public Custom As New clsCustom
    Public cTitel As String = Custom.AddIn.C2
    Public Const c_FileName_Text As String = "IO-Link Device Tool - Texts.xml"
    Public Const c_FileName_PDF_Help As String = "IO-Link Device Tool - "
    Public Const c_FileName_Logfile As String = "logfile.txt"
    Public Const cTempPath As String = "\Temp"
    Public Const c_FileName_PID As String = "IO-Link Device Tool - PID.xml"
    Public Const c_FileName_RCF As String = "IO-Link Device Tool - RCF.xml"
    Public Const c_FileName_RCFEXE As String = "IO-Link Device Tool - Reg.exe"
    Public PathUserData As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & _
                      "\" & Custom.AddIn.C3 & "\" & Custom.AddIn.C21
    Public cTempDownloads As String = PathUserData & cTempPath & "\Downloads"
    Public Const cUDPIdleTime As Integer = 3
    Public Const cUDPIdleLost As Integer = 3

    Public DefaultSearchIP As String = ""
    Public Const QM = """"

    Public xLib As New clsXML
    Public Checker As New clsCRC
    Public Const cDefaultConfiguredPDLength As Integer = 32 'default length if configued PD is equal to the process data length of the used DD
    Public Texts As New clsText(My.Application.Info.DirectoryPath & "\" & c_FileName_Text)


    Public LogFileWriter As IO.StreamWriter
    Public LogQueue As New Queue

    Public Enum eWriteLog
        normal
        withTimestamp
        followTimestamp
        init
        ' The names the other parts pass: a new session opens the log, the others are stamped.
        NewSession = init
        Err = withTimestamp
        [Error] = withTimestamp
        TraceError = withTimestamp
        Info = withTimestamp
        Warning = withTimestamp
    End Enum

    Public Enum eFormat
        hex 'Hex value of byte16
        dec '0..255
        chr 'display the signs of string to the user 
        ShortHex = hex
    End Enum

    Public Function msg(ByVal TextId As String, ByVal DefaultText As String) As String
        If Not IsNothing(Texts) Then
            Return Texts.Getmsg(TextId, DefaultText)
        Else
            Return DefaultText
        End If

    End Function

    Public Function GetFile(ByVal FileWithPath As String) As String
        ' because basic function GetFile is not allowed in kompatibly level 3 We have to parse ourself for the \ char
        Dim i As Integer = Len(FileWithPath)
        Do While i >= 1
            If Mid(FileWithPath, i, 1) = "\" Or Mid(FileWithPath, i, 1) = "/" Then Exit Do
            i = i - 1
        Loop
        Return Mid(FileWithPath, i + 1)
    End Function

    Public Function GetFileWOE(ByVal FileWithPath As String) As String
        ' because basic function GetFile is not allowed in kompatibly level 3 We have to parse ourself for the \ char
        Dim i As Integer = Len(FileWithPath)
        Do While i >= 1
            If Mid(FileWithPath, i, 1) = "\" Or Mid(FileWithPath, i, 1) = "/" Then Exit Do
            i = i - 1
        Loop
        Return Mid(FileWithPath, i + 1, Len(FileWithPath) - i - 4)
    End Function

    Public Function GetPath(ByVal fileName As String) As String
        If IsNothing(fileName) Then Return ""
        If InStr(fileName, "\") = 0 And InStr(fileName, "/") = 0 Then Return ""
        While Right(fileName, 1) <> "\" And Right(fileName, 1) <> "/"
            fileName = Left(fileName, Len(fileName) - 1)
        End While
        fileName = Left(fileName, Len(fileName) - 1)

        Return fileName
    End Function

    Public Function GetPathWithSlash(ByVal path As String) As String
        If InStr(path, "\") = 0 And InStr(path, "/") = 0 Then Return ""
        While Right(path, 1) <> "\" And Right(path, 1) <> "/"
            path = Left(path, Len(path) - 1)
        End While
        path = Left(path, Len(path) - 1)
        Return path & "\"
    End Function

    Public Function StrToName(ByVal Text As String, _
                              Optional ByVal Trailer As String = "ID_", _
                              Optional ByVal Filler As String = "_") As String
        Dim i As Integer
        Dim ch As String

        Text = UCase(Text)
        StrToName = Trailer
        If IsNothing(Text) Then Text = ""
        For i = 0 To Text.Length - 1
            ch = Mid(Text, i + 1, 1)
            If (ch >= "A" And ch <= "Z") Or _
                (ch >= "a" And ch <= "z") Or _
               (ch >= "0" And ch <= "9") Then
                'Allowed characters
                StrToName &= Mid(Text, i + 1, 1)
            Else
                'Filler for all waste characters
                StrToName &= Filler
            End If
        Next

        Return StrToName
    End Function


    Public Function GetDateAndTimeFromString(ByVal DatumZeit As String) As Date
        If IsDate(DatumZeit) Then
            GetDateAndTimeFromString = DatumZeit
        Else
            Try
                Dim DE As New Globalization.CultureInfo("de-DE")
                GetDateAndTimeFromString = Date.Parse(DatumZeit, DE)
            Catch ex As Exception
                Try
                    Dim US As New Globalization.CultureInfo("en-US")
                    GetDateAndTimeFromString = Date.Parse(DatumZeit, US)
                Catch ex1 As Exception
                    Try
                        Dim CH As New Globalization.CultureInfo("de-CH")
                        GetDateAndTimeFromString = Date.Parse(DatumZeit, CH)
                    Catch ex2 As Exception
                        Try
                            Dim FR As New Globalization.CultureInfo("fr-FR")
                            GetDateAndTimeFromString = Date.Parse(DatumZeit, FR)
                        Catch ex3 As Exception
                            Return CDate("2000-03-01")
                        End Try
                    End Try
                End Try
            End Try
        End If
    End Function

    Public Function GetVal(ByVal Value As String) As String
        Dim PosComma As Integer = InStr(Value, ",")
        GetVal = ""
        If PosComma > 0 Then
            For i As Integer = 1 To Value.Length
                If i <> PosComma Then
                    GetVal = GetVal & Mid(Value, i, 1)
                Else
                    GetVal &= "."
                End If
            Next
        Else
            GetVal = Value
        End If
        If UCase(Left(Value, 2)) = "0X" Then
            Dim h_value As String = UCase(Right(Value, Value.Length - 2))
            For i As Integer = 0 To h_value.Length - 1
                If Not ((Asc(h_value.Chars(i)) >= Asc("0") And Asc(h_value.Chars(i)) <= Asc("9")) Or (Asc(h_value.Chars(i)) >= Asc("A") And Asc(h_value.Chars(i)) <= Asc("F"))) Then
                    h_value = "0" : Exit For
                End If
            Next
            GetVal = Convert.ToUInt64(h_value, 16).ToString
        End If
        If UCase(Left(Value, 2)) = "0B" Then
            Dim h_value As String = UCase(Right(Value, Value.Length - 2))
            For i As Integer = 0 To h_value.Length - 1
                If Not (h_value(i) = "0" Or h_value(i) = "1") Then
                    h_value = "0" : Exit For
                End If
            Next
            GetVal = Convert.ToUInt64(h_value, 2).ToString
        End If
    End Function

    Public Function LoadImage(ByVal file As String) As Image
        Dim result As Image = Nothing
        If My.Computer.FileSystem.FileExists(file) Then
            Dim fs As New System.IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read)
            Try
                result = Image.FromStream(fs)
            Finally
                fs.Close()
            End Try
        End If
        Return result
    End Function

    Public Sub MKDIRFullControl(ByVal DirName As String)
        If Dir(DirName, FileAttribute.Directory) = "" Then MkDir(DirName)
        FullControlDir(DirName)
    End Sub

    Public Sub FullControlDir(ByVal DirName As String)
        ' Grant full rigth for all users to avoid problems while access the log-file
        ' in case it is readonly due it created from a normal user (without admin rigths)

        Dim mySI As New SecurityIdentifier("S-1-1-0")
        Try
            AddDirectorySecurity(DirName, mySI, FileSystemRights.FullControl, AccessControlType.Allow)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub AddDirectorySecurity(ByVal FileName As String, _
                                     ByVal Account As SecurityIdentifier, _
                                     ByVal Rights As FileSystemRights, _
                                     ByVal ControlType As AccessControlType)

        ' Create a new DirectoryInfo object.
        Dim dInfo As New IO.DirectoryInfo(FileName)

        ' Get a DirectorySecurity object that represents the 
        ' current security settings.
        Dim dSecurity As DirectorySecurity = dInfo.GetAccessControl()

        ' Add the FileSystemAccessRule to the security settings. 
        Dim myAccessRule As New FileSystemAccessRule(Account, _
                                                     Rights, _
                                                     ControlType)

        dSecurity.AddAccessRule(myAccessRule)

        ' Set the new access settings.
        IO.Directory.SetAccessControl(FileName, dSecurity)

        ' Set the DirectorySecurity to the DirectoryInfo
        dInfo.SetAccessControl(dSecurity)

    End Sub

    Public Function WriteProtectionDelete(ByVal FileName As String) As Boolean
        ' Returns False in case file can not be set accessable for delete

        WriteProtectionDelete = True

        If Not IO.File.Exists(FileName) Then WriteProtectionDelete = False : Exit Function

        ' Create a new FileInfo object.
        Dim fInfo As New IO.FileInfo(FileName)

        ' Get a FileInfo object that represents the current file attributes
        With fInfo
            Try
                If .IsReadOnly Then
                    .Attributes = .Attributes Xor IO.FileAttributes.ReadOnly 'delete ReadOnyFileAttribut
                End If
            Catch
                Return (False)
            End Try
        End With

    End Function

    Public Sub FullControlFile(ByVal FileName As String)
        ' Grant full rigth for all users to avoid problems while access the log-file
        ' in case it is created from a normal user (without admin rigths)

        Dim mySI As New SecurityIdentifier("S-1-1-0")
        Try
            AddFileSecurity(FileName, mySI, FileSystemRights.FullControl, AccessControlType.Allow)
            If Not WriteProtectionDelete(FileName) Then
                MsgBox("Writeprotection can not be deleted", MsgBoxStyle.Critical, cTitel)
            End If
        Catch ex As Exception

        End Try


    End Sub

    Private Sub AddFileSecurity(ByVal FileName As String, _
                                ByVal Account As SecurityIdentifier, _
                                ByVal Rights As FileSystemRights, _
                                ByVal ControlType As AccessControlType)

        ' Create a new FileInfo object.
        Dim dInfo As New IO.FileInfo(FileName)

        ' Get a FileSecurity object that represents the 
        ' current security settings.
        Dim dSecurity As FileSecurity = dInfo.GetAccessControl()

        ' Add the FileSystemAccessRule to the security settings. 
        Dim myAccessRule As New FileSystemAccessRule(Account, _
                                                     Rights, _
                                                     ControlType)

        dSecurity.AddAccessRule(myAccessRule)
        ' Set the new access settings.
        IO.File.SetAccessControl(FileName, dSecurity)

    End Sub

    Public Function HEX2(ByVal Value As Byte) As String
        Return Right("00" & Hex(Value), 2)
    End Function

    Public Function HEX4(ByVal Value As Int32) As String
        Return Right("0000" & Hex(Value), 4)
    End Function

    Public Function HEX6(ByVal Value As Int32) As String
        Return Right("000000" & Hex(Value), 6)
    End Function

    Public Function HEX8(ByVal Value As Int64) As String
        Return Right("00000000" & Hex(Value), 8)
    End Function

    Public Function HEX16(ByVal Value As UInt64) As String
        Return Right("0000000000000000" & Hex(Value), 16)
    End Function

    ''' <summary>
    ''' Display a byte array as string. the function is able to convert the byte array in the different english visibel output formats
    ''' </summary>
    ''' <param name="Bytes">input byte array to convert in the output.</param>
    ''' <param name="Format">Output Format. 0 "Hex value of byte18. A blank separerates the single hex values. Example: 0x10 0x15 as 10 15. 1 "0..255" A blank separates the dezimal values.  2 "String": the signs of string are displayed to the user</param>
    ''' <param name="length">If not ommitted the function transfere only the defined number of char of the input string</param>
    ''' <returns>String. The defined characters are separated by a blank .</returns>
    ''' <remarks></remarks>
    Public Function DisplayByteString(ByVal Bytes() As Byte, ByVal Format As eFormat, Optional ByVal length As Integer = -1) As String
        'byte18 to Hex
        Dim j As Integer
        If Not IsNothing(Bytes) Then
            Select Case Format
                Case eFormat.hex 'Hex value of byte18. A blank separerates the single hex values. Example: 0x10 0x15 as 10 15.
                    Dim toCopy As Int32 = Bytes.Length - 1
                    If length <> -1 And length - 1 < toCopy Then toCopy = length - 1

                    DisplayByteString = ""
                    For j = 0 To toCopy
                        DisplayByteString &= Right("0" & Hex(Bytes(j)), 2) & " "
                    Next

                Case eFormat.dec '0..255, A blank separates the dezimal values.
                    Dim toCopy As Int32 = Bytes.Length - 1
                    If length <> -1 And length - 1 < toCopy Then toCopy = length - 1

                    DisplayByteString = ""
                    For j = 0 To toCopy
                        DisplayByteString &= Bytes(j) & " "
                    Next

                Case eFormat.chr 'String: the signs of string are transfered in the System.Byte[]
                    Dim toCopy As Int32 = Bytes.Length - 1
                    If length <> -1 And length - 1 < toCopy Then toCopy = length - 1

                    DisplayByteString = ""
                    For j = 0 To toCopy
                        DisplayByteString &= Chr(Bytes(j))
                    Next
                Case Else
                    Return ""
            End Select
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Convert input string by format in byte array
    ''' </summary>
    ''' <param name="input">input string Number are separated by spaces.</param>
    ''' <param name="format">format input string 0 "hex" values are separated by spaces; 1 "dec" values 0..255 separated by spaces; 2 "chr" each neighborhood chr is one byte. Blanks are read as normal chr.</param>
    ''' <returns>byte array</returns>
    ''' <remarks></remarks>
    Public Function GetByteStringInput(ByVal input As String, ByVal format As eFormat) As Byte()
        Select Case format
            Case eFormat.chr
                Return System.Text.Encoding.UTF8.GetBytes(input)
            Case eFormat.dec
                Dim s() As String = New String() {}
                Dim Result() As Byte
                input = Trim(input)
                Do
                    ReDim Preserve s(s.Length)
                    If InStr(input, " ") > 0 Then
                        s(s.Length - 1) = Mid(input, 1, InStr(input, " ") - 1)
                        input = Mid(input, InStr(input, " ") + 1)
                    Else
                        s(s.Length - 1) = Mid(input, 1)
                        Exit Do
                    End If
                Loop Until input = ""
                ReDim Result(s.Length - 1)
                For i As Integer = 0 To Result.Length - 1
                    Try
                        Result(i) = Val(s(i))
                    Catch ex As Exception
                        Result(i) = 0
                    End Try
                Next
                Return Result
            Case eFormat.hex
                Dim s() As String = New String() {}
                Dim Result() As Byte
                input = Trim(input)
                If InStr(input, " ") > 0 Then
                    Do
                        ReDim Preserve s(s.Length)
                        If InStr(input, " ") > 0 Then
                            s(s.Length - 1) = Mid(input, 1, InStr(input, " ") - 1)
                            input = Mid(input, InStr(input, " ") + 1)
                        Else
                            s(s.Length - 1) = Mid(input, 1)
                            Exit Do
                        End If
                    Loop Until input = ""
                    ReDim Result(s.Length - 1)
                    For i As Integer = 0 To Result.Length - 1
                        Try
                            Result(i) = Val("&H" & s(i))
                        Catch ex As Exception
                            Result(i) = 0
                        End Try
                    Next

                    Return Result
                Else
                    Dim ar(-1) As Byte
                    For i As Integer = 0 To input.Length - 1 Step 2
                        ReDim Preserve ar(i \ 2)
                        ar(i \ 2) = Val("&H" & Mid(input, i + 1, 2))
                    Next
                    Return ar
                End If
            Case Else
                Return Nothing
        End Select
    End Function

    Public Function AppPrevInstance(ByVal bAppActivate As Boolean) As Integer
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        ' Procedure : AppPrevInstance
        ' Input     :    BaAppActivate      Activate the application
        ' Output    : Anzahl weiterer Instanzen der Anwendung
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        AppPrevInstance = System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length
        If AppPrevInstance > 1 Then
            If bAppActivate Then
                For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)
                    If p.Id <> System.Diagnostics.Process.GetCurrentProcess.Id Then AppActivate(p.Id) : Exit For
                Next
            End If
        End If
        AppPrevInstance -= 1
    End Function

    Public Function OpenDocument(ByVal DocumentFile As String) As Boolean
        'Ausführbare Datei aufrufen
        Try
            Dim si = New ProcessStartInfo()
            With si
                .FileName = DocumentFile
                .Verb = "open"
            End With

            System.Diagnostics.Process.Start(si)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Function UnzipTo(ByVal File As String, _
                               ByVal Folder As String) As Boolean
        Dim objShell As Shell32.IShellDispatch2 = CreateObject("Shell.Application")

        'Create an empty directory
        If Not System.IO.Directory.Exists(Folder) Then _
            System.IO.Directory.CreateDirectory(Folder)

        Dim vDir As Shell32.Folder
        vDir = objShell.NameSpace(Folder)

        If Not vDir Is Nothing Then
            Dim fcol As Shell32.FolderItems
            'Which files have to store
            Dim vSrc As Shell32.Folder = objShell.NameSpace(File)
            If vSrc Is Nothing Then Return False
            fcol = vSrc.Items
            'store unzipped files in the directory
            vDir.CopyHere(fcol, Type.Missing)
            Return True
        End If
        Return False
    End Function

    Public Function GetToolVersion() As String
        ' show version number
        Dim v_rev As String
        v_rev = My.Application.Info.Version.Revision.ToString
        If v_rev = "0" Then
            v_rev = ""
        Else
            v_rev = "." & v_rev
        End If
        Return My.Application.Info.Version.Major & "." & _
                 My.Application.Info.Version.Minor & "." & _
                 My.Application.Info.Version.Build & v_rev
    End Function

    Public Function GetToolBuild() As String

        Dim now As IO.FileInfo
        now = My.Computer.FileSystem.GetFileInfo(Application.ExecutablePath)
        Return (now.LastWriteTime.Year & "-" & now.LastWriteTime.Month & "-" & now.LastWriteTime.Day)

    End Function

    Public Sub WriteLog(ByVal text As String, ByVal opt As eWriteLog)
        ' None catchable writing to log file. In case the directory or the file are not writeable, 
        ' LogFileWriter is none

        Dim LineBegin As String ' Timestamp in case it is used

        Select Case opt
            Case init
                ' Reset the Log-Queue and open a new logfile

                LogQueue.Clear()
                If Not My.Computer.FileSystem.DirectoryExists(PathUserData & cTempPath) Then Exit Sub 'avoid error blue message 
                If My.Computer.FileSystem.FileExists(PathUserData & "\Temp\" & c_FileName_Logfile) Then My.Computer.FileSystem.DeleteFile(PathUserData & "\Temp\" & c_FileName_Logfile)
                LogFileWriter = My.Computer.FileSystem.OpenTextFileWriter(PathUserData & "\Temp\" & c_FileName_Logfile, True)
                FullControlFile(PathUserData & "\Temp\" & c_FileName_Logfile)

                ' Write header information 
                WriteLog(cTitel, normal)
                WriteLog("Start of Session: " & Now, normal)
                WriteLog("Version: " & GetToolVersion() & _
                         "   Build: " & GetToolBuild(), normal)
                WriteLog("======================================================================", normal)

            Case Else
                If Not IsNothing(LogFileWriter) Then
                    ' Only write in case log file is opend

                    With Now
                        LineBegin = "" & .ToString & Right("    " & .Millisecond, 4) & " : "
                    End With
                    Select Case opt
                        Case normal
                            LineBegin = text
                        Case withTimestamp
                            LineBegin &= text
                        Case followTimestamp
                            LineBegin = Mid("                                  ", 1, LineBegin.Length) & text
                    End Select

                    LogFileWriter.WriteLine(LineBegin)
                    LogFileWriter.Flush()
                    LogQueue.Enqueue(LineBegin)
                End If
        End Select
    End Sub

    Public Function GetHexStr(ByRef bytes() As Byte) As String
        GetHexStr = ""
        If Not IsNothing(bytes) Then
            For j As Integer = 0 To bytes.Length - 1
                GetHexStr &= HEX2(bytes(j))
                If j < bytes.Length - 1 Then GetHexStr &= " "
            Next
        End If
    End Function

End Module

Public Class clsCustom
    ' Class to load and access the extension

    Public AddIn As cls1
    Public CheckValidity As String = ""

    Public Sub New()
        Dim DirInfo As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim DirFile As String
        Dim AddInAssembly As System.Reflection.Assembly
        Dim Types() As Type

        DirInfo = My.Computer.FileSystem.GetFiles( _
        My.Application.Info.DirectoryPath, _
         FileIO.SearchOption.SearchTopLevelOnly, "IOLDT_CU*.dll")

        If DirInfo.Count = 0 Then Exit Sub

        Try
            DirFile = DirInfo(0)
            AddInAssembly = System.Reflection.Assembly.LoadFrom(DirFile)
            Types = {}
            Try
                Types = AddInAssembly.GetTypes
                For Each fiType As Type In Types
                    If InStr(fiType.FullName, "cls_1") > 0 Then
                        Try
                            AddIn = AddInAssembly.CreateInstance(fiType.FullName)
                            If AddIn.C1(2661) <> "Copyright (c) 2013 ELNERO TE GmbH" Then
                                CheckValidity = "Installation damaged or reach the end of the evaluation period"
                            End If
                            Exit Sub
                        Catch ex As Exception
                            Exit Sub
                        End Try
                    End If
                Next
            Catch
                'Not a valid Assembly
            End Try
        Catch ex As Exception
            'no Assembly found
        End Try

    End Sub


End Class
