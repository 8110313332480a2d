Imports IOLDT_IODI
Imports IOLDT_C.modCommon
Imports System.IO
Imports System.IO.Path
Imports IOLDT_DC.clsDeviceCatalog
Imports System.Reflection

''' <summary>
''' Keeps an in-memory catalog of device GUI plug-in DLLs (files ending in "-IODGUI1.0.dll") found
''' in the devices folder. It answers which plug-in serves a given vendor id, device id and IO-Link
''' revision, and it imports newer plug-ins from other folders.
''' </summary>
Public Class clsDeviceGUICatalog
#Region "declaration"

#Region "public enumerations"

    ''' <summary>
    ''' Result of Import: ok when a newer matching plug-in was copied and catalogued, noGui when
    ''' none qualified, and DateError when a candidate's file name date disagrees with its
    ''' ReleaseDate.
    ''' </summary>
    Public Enum eGUIImportError
        ok
        noGui
        DateError
    End Enum

#End Region

#Region "structures"

    ''' <summary>
    ''' One catalog entry per loaded plug-in. Name is the bare file name, which GetGUIControl joins
    ''' to the Temp folder path to reload the DLL.
    ''' </summary>
    Public Class clsDeviceGUI
        Public Name As String
        Public DllRevisionInfo As iIODI_ID.clsDllRevisionInfo
        Public InterfaceRevision As iIODI_ID.eInterfaceRevision
        Public DeviceInfo() As iIODI_ID.clsDeviceInfo
    End Class

    ''' <summary>
    ''' Starts with length 0 (upper bound -1). ReadDeviceGUIs and Import grow it one slot at a time
    ''' with ReDim Preserve, and DeleteGUI shrinks it.
    ''' </summary>
    Private DeviceGUIs(-1) As clsDeviceGUI

#End Region

#Region "variables"
    Private vDCtg As clsDeviceCatalog
    Private vPathToDevices As String
    Private vTempPath As String
#End Region
#End Region

    Public Sub New(ByRef DCtg As clsDeviceCatalog, ByVal PathToDevices As String)
        vDCtg = DCtg
        vPathToDevices = PathToDevices
        vTempPath = vPathToDevices & "\Temp"
        ' The catalog is built as soon as the object is constructed, so vPathToDevices must
        ' already exist or GetFiles throws.
        ReadDeviceGUIs()
    End Sub

    Private Sub ReadDeviceGUIs()

        Dim Files As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim fi() As String = {"*-IODGUI1.0.dll"}
        Files = My.Computer.FileSystem.GetFiles(vPathToDevices, FileIO.SearchOption.SearchTopLevelOnly, fi)
        ' The plug-ins are loaded from a copy in the repository's Temp folder.
        My.Computer.FileSystem.CreateDirectory(vTempPath)
        Dim FilesTemp As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        FilesTemp = My.Computer.FileSystem.GetFiles(vTempPath, FileIO.SearchOption.SearchTopLevelOnly, fi)

        ' Deletes Temp copies whose name no longer matches, ignoring case, any file in the devices
        ' folder, so plug-ins removed there drop out of the catalog.
        For Each filename As String In FilesTemp
            Dim found As Boolean = False
            For Each f In Files
                If UCase(GetFile(f)) = UCase(GetFile(filename)) Then
                    found = True
                    Exit For
                End If
            Next
            If Not found Then
                My.Computer.FileSystem.DeleteFile(filename)
            End If
        Next

        For Each filename As String In Files
            ' Refreshes every Temp copy from the devices folder, overwriting older copies of the
            ' same name.
            My.Computer.FileSystem.CopyFile(filename, vTempPath & "\" & GetFile(filename), True)
        Next

        FilesTemp = My.Computer.FileSystem.GetFiles(vTempPath, FileIO.SearchOption.SearchTopLevelOnly, fi)

        ' The catalog is built from the Temp copies, not from the originals. A DLL with no public,
        ' non-abstract type implementing iIODI_ID gets no entry.
        For Each filename As String In FilesTemp
            Dim GUIControl As iIODI_ID = GetGUIControl(filename)
            If Not IsNothing(GUIControl) Then
                ' Growing to upper bound Length adds exactly one slot, so Length - 1 below
                ' addresses the new last element.
                ReDim Preserve DeviceGUIs(DeviceGUIs.Length)
                DeviceGUIs(DeviceGUIs.Length - 1) = New clsDeviceGUI
                DeviceGUIs(DeviceGUIs.Length - 1).Name = GetFile(filename)
                DeviceGUIs(DeviceGUIs.Length - 1).DllRevisionInfo = GUIControl.DllRevisionInfo
                DeviceGUIs(DeviceGUIs.Length - 1).DeviceInfo = GUIControl.SupportedDevices
                DeviceGUIs(DeviceGUIs.Length - 1).InterfaceRevision = GUIControl.InterfaceRevision
            End If
        Next

    End Sub

    ''' <summary>
    ''' Searches the top level of Path for a plug-in that supports the given triple and has a later
    ''' ReleaseDate than every catalog entry for that triple. Release dates are compared as strings,
    ''' so the ordering only holds while they share one fixed-width, year-first format.
    ''' </summary>
    Public Function Import(ByVal Path As String, ByVal VendorId As Integer, ByVal DeviceId As Integer, ByVal IOLRevision As iIODI.eIOLRevision, ByRef DeviceGUI_FileName As String) As eGUIImportError

        'ImportDir: Path & "\" (e.g .\Gui\Customer
        Dim Files As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim CurrGUI_Filename As String = ""
        Dim CurrGUIControl As iIODI_ID
        Dim CurrGUI_ReleaseDate As String = ""
        Dim NewGUIFound As Boolean
        Dim NewGUIControl As iIODI_ID
        Dim CurrGUIDevInfo As iIODI_ID.clsDeviceInfo
        Dim fi() As String = {"*-IODGUI1.0.dll"}

        'get current version from list
        For Each gui As clsDeviceGUI In DeviceGUIs
            For Each dev As iIODI_ID.clsDeviceInfo In gui.DeviceInfo
                If dev.VendorId = VendorId And dev.DeviceId = DeviceId And dev.IOLRevisionId = IOLRevision Then
                    ' The empty starting value makes any non-empty date win the first comparison.
                    If gui.DllRevisionInfo.ReleaseDate > CurrGUI_ReleaseDate Then
                        CurrGUI_ReleaseDate = gui.DllRevisionInfo.ReleaseDate
                        CurrGUI_Filename = gui.Name
                    End If
                End If
            Next
        Next

        ' get new version from file
        NewGUIFound = False
        NewGUIControl = Nothing
        Files = My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchTopLevelOnly, fi)
        For Each filename As String In Files
            ' A file with the same name as the current newest catalog entry is skipped without
            ' being loaded.
            If UCase(GetFile(filename)) = UCase(CurrGUI_Filename) Then
                'if exists 
            Else
                CurrGUIControl = GetGUIControl(filename)
                If Not IsNothing(CurrGUIControl) Then
                    For Each CurrGUIDevInfo In CurrGUIControl.SupportedDevices()
                        If CurrGUIDevInfo.VendorId = VendorId And CurrGUIDevInfo.DeviceId = DeviceId And CurrGUIDevInfo.IOLRevisionId = IOLRevision Then
                            ' Set before the date check, so on DateError the caller receives the
                            ' full path of the offending file.
                            DeviceGUI_FileName = filename
                            If Not CheckDate(filename, CurrGUIControl.DllRevisionInfo.ReleaseDate) Then Return eGUIImportError.DateError
                            ' Exit For leaves only the device loop. The scan then moves to the
                            ' next file and compares it against the date raised by any earlier
                            ' find, so the newest file in Path wins.
                            If CurrGUIControl.DllRevisionInfo.ReleaseDate <= CurrGUI_ReleaseDate Then
                                Exit For
                            End If
                            CurrGUI_ReleaseDate = CurrGUIControl.DllRevisionInfo.ReleaseDate
                            ' From here CurrGUI_Filename holds a full path in Path and serves as
                            ' the copy source.
                            CurrGUI_Filename = filename
                            DeviceGUI_FileName = filename
                            NewGUIControl = CurrGUIControl
                            NewGUIFound = True
                            Exit For
                        End If
                    Next
                End If
            End If
        Next

        ' copy file
        If NewGUIFound Then

            'copy to device dir
            My.Computer.FileSystem.CopyFile(CurrGUI_Filename, vPathToDevices & "\" & GetFile(CurrGUI_Filename), True)
            'copy to temp dir
            If Not My.Computer.FileSystem.FileExists(vTempPath & "\" & GetFile(CurrGUI_Filename)) Then
                ' An existing Temp file with that name is left untouched, and the catalog entry
                ' added below still takes its data from the newly loaded control.
                My.Computer.FileSystem.CopyFile(CurrGUI_Filename, vTempPath & "\" & GetFile(CurrGUI_Filename), True)
            End If

            'add new GUI to list
            ReDim Preserve DeviceGUIs(DeviceGUIs.Length)
            ' Appended without checking for an existing entry with the same Name.
            DeviceGUIs(DeviceGUIs.Length - 1) = New clsDeviceGUI
            DeviceGUIs(DeviceGUIs.Length - 1).Name = GetFile(CurrGUI_Filename)
            DeviceGUIs(DeviceGUIs.Length - 1).DllRevisionInfo = NewGUIControl.DllRevisionInfo
            DeviceGUIs(DeviceGUIs.Length - 1).DeviceInfo = NewGUIControl.SupportedDevices
            DeviceGUIs(DeviceGUIs.Length - 1).InterfaceRevision = NewGUIControl.InterfaceRevision

            Return eGUIImportError.ok
        Else
            ' Clears the output so the caller is not left holding a path from a candidate that was
            ' not newer.
            DeviceGUI_FileName = ""
            Return eGUIImportError.noGui
        End If

    End Function

    ''' <summary>
    ''' Mid(filename, Length - 21) keeps the last 22 characters; the first 8 of those sit just
    ''' before the 14-character "-IODGUI1.0.dll" suffix. For a name ending "YYYYMMDD-IODGUI1.0.dll",
    ''' YYYY is compared with ReleaseDate characters 1 to 4, MM with 6 to 7 and DD with 9 to 10,
    ''' skipping the separators at 5 and 8. Names of 21 characters or fewer, or a ReleaseDate not
    ''' exactly 10 long, fail.
    ''' </summary>
    Private Function CheckDate(ByVal filename As String, ByVal ReleaseDate As String) As Boolean
        If filename.Length > 21 Then
            Dim Content As String
            Content = Mid(filename, filename.Length - 21)
            Content = Mid(Content, 1, 8)

            If ReleaseDate.Length = 10 Then
                If Mid(Content, 1, 4) <> Mid(ReleaseDate, 1, 4) Then Return False
                If Mid(Content, 5, 2) <> Mid(ReleaseDate, 6, 2) Then Return False
                If Mid(Content, 7, 2) <> Mid(ReleaseDate, 9, 2) Then Return False
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns every catalog entry listing the triple, in catalog order. An entry whose DeviceInfo
    ''' names the triple twice is added twice.
    ''' </summary>
    Public Function GetAllGUIs(ByVal VendorId As Integer, ByVal DeviceId As Integer, ByVal IOLRevisionId As iIODI.eIOLRevision) As clsDeviceGUI()
        Dim GUIs As clsDeviceGUI() = New clsDeviceGUI(-1) {}

        For CurrGUI As Integer = 0 To DeviceGUIs.Length - 1
            For CurrDev As Integer = 0 To DeviceGUIs(CurrGUI).DeviceInfo.Length - 1
                If DeviceGUIs(CurrGUI).DeviceInfo(CurrDev).VendorId = VendorId And DeviceGUIs(CurrGUI).DeviceInfo(CurrDev).DeviceId = DeviceId And DeviceGUIs(CurrGUI).DeviceInfo(CurrDev).IOLRevisionId = IOLRevisionId Then
                    ReDim Preserve GUIs(GUIs.Length)
                    GUIs(GUIs.Length - 1) = DeviceGUIs(CurrGUI)
                End If
            Next
        Next
        Return GUIs
    End Function

    ''' <summary>
    ''' Same newest-date selection as in Import; on equal dates the first entry found is kept. If
    ''' nothing matches, Nothing is returned and DeviceGUI_FileName is left unchanged.
    ''' </summary>
    Public Function GetGUIControl(ByVal VendorId As Integer, ByVal DeviceId As Integer, ByVal IOLRevisionId As iIODI.eIOLRevision, ByRef DeviceGUI_FileName As String) As iIODI_ID

        'get the GUI control with the youngest release date
        Dim CurrGUI_Filename As String = ""
        Dim CurrGUI_ReleaseDate As String = ""

        For CurrGUI As Integer = 0 To DeviceGUIs.Length - 1
            For CurrDev As Integer = 0 To DeviceGUIs(CurrGUI).DeviceInfo.Length - 1
                If DeviceGUIs(CurrGUI).DeviceInfo(CurrDev).VendorId = VendorId And DeviceGUIs(CurrGUI).DeviceInfo(CurrDev).DeviceId = DeviceId And DeviceGUIs(CurrGUI).DeviceInfo(CurrDev).IOLRevisionId = IOLRevisionId Then
                    If DeviceGUIs(CurrGUI).DllRevisionInfo.ReleaseDate > CurrGUI_ReleaseDate Then
                        CurrGUI_ReleaseDate = DeviceGUIs(CurrGUI).DllRevisionInfo.ReleaseDate
                        CurrGUI_Filename = DeviceGUIs(CurrGUI).Name
                    End If
                End If
            Next
        Next


        If CurrGUI_Filename <> "" Then
            DeviceGUI_FileName = CurrGUI_Filename
            ' Loads from the Temp copy, so this still yields Nothing if that copy has been removed
            ' since the catalog was built.
            GetGUIControl = GetGUIControl(vTempPath & "\" & CurrGUI_Filename)
        Else
            GetGUIControl = Nothing
        End If

    End Function

    ''' <summary>
    ''' Dir returns an empty string when the path does not exist. Every call creates a fresh
    ''' instance of the plug-in type.
    ''' </summary>
    Public Function GetGUIControl(ByVal DLL As String) As iIODI_ID

        If Dir(DLL) <> "" Then
            Dim objdll As Assembly = Assembly.LoadFrom(DLL)
            Dim GUI As iIODI_ID
            GUI = Nothing
            GUI = ExamineAssembly(objdll)
            Return GUI
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns an instance of the first public, non-abstract type in GetTypes order that implements
    ''' an interface named iIODI_ID, created through its parameterless constructor.
    ''' </summary>
    Private Function ExamineAssembly(ByVal objdll As Assembly) As iIODI_ID

        Dim t As Type
        Dim ti As Type
        Dim obj As Object

        '   try to find the requested iDD
        For Each t In objdll.GetTypes
            If t.IsPublic Then
                If (t.Attributes And TypeAttributes.Abstract) <> TypeAttributes.Abstract Then
                    ti = t.GetInterface("iIODI_ID")
                    If Not IsNothing(ti) Then
                        obj = objdll.CreateInstance(t.FullName)
                        ExamineAssembly = CType(obj, iIODI_ID)
                        Exit Function
                    End If
                End If
            End If
        Next

        'return nothing if iDD interface not found
        Return Nothing

    End Function

    ''' <summary>
    ''' Deletes only the file in the devices folder; the Temp copy is removed by the next
    ''' ReadDeviceGUIs. Returns True only if a catalog entry with exactly this Name (case-sensitive)
    ''' was removed, even when a file was deleted.
    ''' </summary>
    Public Function DeleteGUI(ByVal fileName As String) As Boolean
        If My.Computer.FileSystem.FileExists(vPathToDevices & "\" & fileName) Then
            My.Computer.FileSystem.DeleteFile(vPathToDevices & "\" & fileName)
        End If
        For i = 0 To DeviceGUIs.Length - 1
            If DeviceGUIs(i).Name = fileName Then
                If i < DeviceGUIs.Length - 1 Then
                    ' Shifts the later entries one slot left over the removed one. With 4 entries
                    ' and i = 1, entries 2 and 3 move to 1 and 2, and the ReDim to upper bound 2
                    ' leaves 3 entries.
                    Array.ConstrainedCopy(DeviceGUIs, i + 1, DeviceGUIs, i, DeviceGUIs.Length - i - 1)
                End If
                ReDim Preserve DeviceGUIs(DeviceGUIs.Length - 2)
                Return True
            End If
        Next
        Return False
    End Function

End Class
