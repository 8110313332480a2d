' Keeps an in-memory catalog of master description files whose names end in "-iolm1.3.xml", read
' from one devices folder, and serves it to a catalog UI and to business logic. The constructor
' loads the folder and then sorts the array. Loading checks each file with Checker.CheckCRC,
' parses it into a clsMasterType, deletes files that fail in certain ways, drops unsupported
' masters and keeps one entry per vendor and device ID. Catalog keys take the form "M_<index>" and
' index straight into vMasterTypes, so any sort, import or delete changes which entry a key names.
' Import passes each candidate through LoadMasterType, which appends a trial entry and then keeps
' or trims it, copies the accepted files into the folder and sorts again.
Imports IOLDT_C
Imports IOLDT_C.clsText

Public Class clsMasterCatalog
    Implements IOLDT_C.CatalogUIInterface
    Implements IOLDT_MC.MasterCatalogBLInterface

    ''' <summary>
    ''' Chooses how LoadMasterType handles a failed parse: import shows a message, readFromDatabase
    ''' also deletes the file, and reloadFromProject only logs. Only readFromDatabase requires the
    ''' file to sit directly in the devices folder.
    ''' </summary>
    Private Enum eLoadType
        readFromDatabase
        import
        reloadFromProject
    End Enum
    Private Const C2 As UInt32 = 78194083UI
    ''' <summary>
    ''' Works out to 1478194083 (78194083 + 1400000000), still inside UInt32. Both CRC checks in
    ''' this class pass this same offset, so loading and importing accept the same files.
    ''' </summary>
    Private Const CRCOffset = C2 + 1400000000UI

    ''' <summary>
    ''' The path and language are stored first because LoadMasterTypes reads vPathToDevices and the
    ''' sort reads vLanguage. A missing or unreadable folder makes GetFiles throw out of the
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal PathToDevices As String, ByVal Language As IOLDT_C.clsText.e_Language)
        Dim vLoaded As Boolean

        vPathToDevices = PathToDevices
        vLanguage = Language

        vLoaded = LoadMasterTypes()
        If Not vLoaded Then
            ' LoadMasterTypes already leaves an empty array when it keeps nothing, so this only
            ' makes sure the array is empty and not Nothing.
            ReDim vMasterTypes(-1)
        End If

        ' Sorting has to follow loading because keys are array positions, and the catalog order
        ' shown to the UI is this sort order.
        SortMasterTypes()
    End Sub


    Public ReadOnly Property MasterTypes() As clsMasterType() Implements MasterCatalogBLInterface.MasterTypes
        Get
            Return vMasterTypes
        End Get
    End Property

    ''' <summary>
    ''' Linear search that returns the first match. When VendorID is empty and DeviceID starts with
    ''' "0x01", only the device ID is compared. For example, ("", "0x01AB") returns the first entry
    ''' whose deviceId is "0x01AB", whatever its vendor. Any other input needs both IDs to be equal.
    ''' Returns Nothing when nothing matches.
    ''' </summary>
    Public Function GetMasterType(ByVal VendorID As String, ByVal DeviceID As String) As clsMasterType Implements MasterCatalogBLInterface.GetMasterType
        If Not IsNothing(vMasterTypes) Then
            Dim i As Integer
            For i = 0 To vMasterTypes.Length - 1
                If (VendorID = "" And Mid(DeviceID, 1, 4) = "0x01") Then
                    If vMasterTypes(i).DeviceIdentity.deviceId = DeviceID Then
                        Return vMasterTypes(i)
                    End If
                Else
                    If vMasterTypes(i).DeviceIdentity.vendorId = VendorID And _
                    vMasterTypes(i).DeviceIdentity.deviceId = DeviceID Then
                        Return vMasterTypes(i)
                    End If
                End If
            Next i
        End If
        Return Nothing
    End Function

    Public Function GetMasterType(ByVal CatalogKey As String) As clsMasterType Implements MasterCatalogBLInterface.GetMasterType
        If Not IsNothing(vMasterTypes) Then
            ' Mid from character 3 skips the "M_" prefix and Val reads the leading number, so
            ' "M_5" gives 5. A key of two characters or fewer, or one with a non-numeric tail,
            ' gives 0, which is the first entry whenever the array isn't empty.
            Dim index As Integer = Val(Mid(CatalogKey, 3))
            If index > vMasterTypes.Length - 1 Then
                Return Nothing
            ElseIf index < 0 Then
                Return Nothing
            Else
                Return vMasterTypes(index)
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Rebuilds vMasterTypes from the top level of the devices folder and throws away the previous
    ''' array. It doesn't sort; the constructor and ImportDeviceTypes call SortMasterTypes
    ''' afterwards. Returns True when at least one entry is kept.
    ''' </summary>
    Friend Function LoadMasterTypes() As Boolean

        Dim DirectoryList As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        DirectoryList = My.Computer.FileSystem.GetFiles(vPathToDevices)
        ' Each candidate is appended at the end. A rejected one is cut off again with ReDim
        ' Preserve to Length - 2, which drops the last slot: length 3 becomes upper bound 1, that
        ' is, length 2.
        Dim vTempMasters(-1) As clsMasterType
        Dim file As String
        For Each file In DirectoryList
            ' The match ignores case because of LCase, and the suffix is exactly 12 characters
            ' long. Other files in the folder are skipped.
            If LCase(Right(file, 12)) = "-iolm1.3.xml" Then
                Dim FileContent() As Byte
                FileContent = My.Computer.FileSystem.ReadAllBytes(file)
                ' A file that fails the CRC check is reported and deleted. If the delete fails,
                ' the file is skipped anyway, so it isn't parsed and is checked again on the next
                ' load.
                If Checker.CheckCRC(FileContent, CRCOffset) <> IOLDT_C.clsErr.Code.OK Then
                    MsgBox(msg("MASTERIOLMCRC", "IO-Link Master IOLM File is corrupted and will be deleted: " & GetFile(file)), MsgBoxStyle.Critical, cTitel)
                    Try
                        My.Computer.FileSystem.DeleteFile(file)
                        Continue For
                    Catch ex As Exception
                        Continue For
                    End Try
                End If


                Dim MasterDD As String
                ' The file is read twice, once as bytes for the CRC check and once as text for
                ' parsing.
                MasterDD = My.Computer.FileSystem.ReadAllText(file)
                ReDim Preserve vTempMasters(vTempMasters.Length)
                vTempMasters(vTempMasters.Length - 1) = New clsMasterType
                ' ok keeps the entry only if CheckMasterSupported accepts it. FileNotFound drops
                ' the entry but leaves the file. PicturesNotFound, DD_error and StampNotOk drop
                ' the entry and also try to delete the file, and delete errors are ignored.
                Select Case vTempMasters(vTempMasters.Length - 1).LoadMasterDD(MasterDD, file)
                    Case IOLDT_MC.clsMasterType.eLoadMasterDD_result.ok
                        If CheckMasterSupported(vTempMasters(vTempMasters.Length - 1).DeviceIdentity.vendorId, vTempMasters(vTempMasters.Length - 1).DeviceIdentity.deviceId) Then
                            ' Only the bare file name is stored. Other methods rebuild the path as
                            ' vPathToDevices & "\" & fileName.
                            vTempMasters(vTempMasters.Length - 1).DocumentInfo.fileName = GetFile(file)
                        Else
                            ReDim Preserve vTempMasters(vTempMasters.Length - 2)
                        End If
                    Case IOLDT_MC.clsMasterType.eLoadMasterDD_result.FileNotFound
                        ReDim Preserve vTempMasters(vTempMasters.Length - 2)
                    Case IOLDT_MC.clsMasterType.eLoadMasterDD_result.PicturesNotFound
                        Try
                            My.Computer.FileSystem.DeleteFile(file)
                        Catch ex As Exception
                        End Try
                        ReDim Preserve vTempMasters(vTempMasters.Length - 2)
                    Case IOLDT_MC.clsMasterType.eLoadMasterDD_result.DD_error
                        Try
                            My.Computer.FileSystem.DeleteFile(file)
                        Catch ex As Exception
                        End Try
                        ReDim Preserve vTempMasters(vTempMasters.Length - 2)
                    Case IOLDT_MC.clsMasterType.eLoadMasterDD_result.StampNotOk
                        Try
                            My.Computer.FileSystem.DeleteFile(file)
                        Catch ex As Exception
                        End Try
                        ReDim Preserve vTempMasters(vTempMasters.Length - 2)
                End Select
            End If
        Next file

        'Check double IODDs
        Dim n As Integer
        Dim m As Integer
        ' Every pair with equal vendor and device IDs marks the entry with the lower index, so the
        ' last one in listing order survives. For example, A(v1,d1), B(v2,d2), C(v1,d1) marks A
        ' and keeps B and C. Marked files stay on disk.
        For n = vTempMasters.Length - 1 To 0 Step -1
            For m = 0 To n - 1
                If vTempMasters(n).DeviceIdentity.vendorId = vTempMasters(m).DeviceIdentity.vendorId AndAlso vTempMasters(n).DeviceIdentity.deviceId = vTempMasters(m).DeviceIdentity.deviceId _
                Then
                    vTempMasters(m).tempDelete = True
                End If
            Next m
        Next n

        ' The kept entries are copied in their original order, skipping the ones marked
        ' tempDelete.
        ReDim vMasterTypes(-1)
        For m = 0 To vTempMasters.Length - 1
            If Not vTempMasters(m).tempDelete Then
                ReDim Preserve vMasterTypes(vMasterTypes.Length)
                vMasterTypes(vMasterTypes.Length - 1) = vTempMasters(m)
            End If
        Next m
        Return vMasterTypes.Length > 0
    End Function

    ''' <summary>
    ''' Scans the list from Custom.AddIn.C9 and stops at the first entry that fits. An empty
    ''' VendorID accepts every master. A matching VendorID with an empty DeviceID accepts every
    ''' device of that vendor. Otherwise both IDs must be equal. An empty list returns False.
    ''' </summary>
    Private Function CheckMasterSupported(ByVal sVID As String, ByVal sDID As String) As Boolean
        Dim Result As Boolean = False
        Dim Liste() As IOLDT_C.cls1.clsSupportedMaster
        Dim wDeviceType As IOLDT_C.cls1.clsSupportedMaster
        Dim x As Integer

        Liste = Custom.AddIn.C9()

        For x = 0 To (Liste.Length - 1)
            wDeviceType = Liste(x)
            If wDeviceType.VendorID = "" Then
                Result = True
                Exit For
            Else
                If wDeviceType.VendorID = sVID Then
                    If wDeviceType.DeviceID = "" Then
                        Result = True
                        Exit For
                    ElseIf wDeviceType.DeviceID = sDID Then
                        Result = True
                        Exit For
                    End If
                End If
            End If
        Next x

        Return Result
    End Function

    ''' <summary>
    ''' Appends the candidate at the end of vMasterTypes and returns a code. The ByRef index is the
    ''' entry whose names ImportDeviceTypes will use, or -1. On SameVersionDeviceType the candidate
    ''' is removed and index points at the existing entry with the same file name.
    ''' </summary>
    Private Function LoadMasterType(ByVal file As String, ByVal opt As eLoadType, ByRef index As Integer) As IOLDT_C.clsErr.Code
        Dim FileContent() As Byte
        Dim vError As IOLDT_C.clsErr.Code = 0

        ' And evaluates both sides. GetPath is compared with the folder string exactly as stored.
        If opt = eLoadType.readFromDatabase And vPathToDevices <> GetPath(file) Then
            vError = IOLDT_C.clsErr.Code.InvalidPath
            MsgBox(msg("", "system error with Import IOLM") & ": " & vError.ToString, MsgBoxStyle.Critical, cTitel)
            index = -1
            Return vError
        End If


        FileContent = My.Computer.FileSystem.ReadAllBytes(file)
        ' Returns before anything is appended and leaves index as the caller set it.
        ' ImportDeviceTypes then takes its Case Else branch and returns SystemError.
        If Checker.CheckCRC(FileContent, CRCOffset) <> IOLDT_C.clsErr.Code.OK Then
            Return IOLDT_C.clsErr.Code.CRCNotOK
        End If

        Dim MasterDD As String
        MasterDD = My.Computer.FileSystem.ReadAllText(file)
        ' From here on, every early return has to trim this trial entry again so the array goes
        ' back to its earlier length.
        ReDim Preserve vMasterTypes(vMasterTypes.Length)
        vMasterTypes(vMasterTypes.Length - 1) = New clsMasterType
        Dim LoadResult As IOLDT_MC.clsMasterType.eLoadMasterDD_result
        LoadResult = vMasterTypes(vMasterTypes.Length - 1).LoadMasterDD(MasterDD, file)
        Select Case LoadResult
            ' An unsupported master is logged, trimmed and reported as deviceNotSupported. A
            ' supported one falls through to the file-name checks below, while any result other
            ' than ok is handled per load type in Case Else.
            Case IOLDT_MC.clsMasterType.eLoadMasterDD_result.ok
                If Not CheckMasterSupported(vMasterTypes(vMasterTypes.Length - 1).DeviceIdentity.vendorId, vMasterTypes(vMasterTypes.Length - 1).DeviceIdentity.deviceId) Then
                    WriteLog("Master with Vendor ID = " & vMasterTypes(vMasterTypes.Length - 1).DeviceIdentity.vendorId & " Device ID = " & vMasterTypes(vMasterTypes.Length - 1).DeviceIdentity.deviceId & " is not supported", eWriteLog.withTimestamp)
                    ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                    index = -1
                    Return IOLDT_C.clsErr.Code.deviceNotSupported
                End If


            Case Else
                Select Case opt
                    Case eLoadType.import
                        WriteLog("IOLM " & file & " is defect", eWriteLog.withTimestamp)
                        MsgBox(msg("ErrorImportIOLM", "Import IOLM failed. May be the IOLM was changed unauthorized.") & ": " & LoadResult.ToString, MsgBoxStyle.Critical, cTitel)
                        ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                        index = -1
                        Return IOLDT_C.clsErr.Code.SystemError

                    Case eLoadType.readFromDatabase
                        WriteLog("IOLM " & file & " is defect", eWriteLog.withTimestamp)
                        ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                        index = -1
                        Try
                            My.Computer.FileSystem.DeleteFile(file)

                        Catch ex As Exception
                            WriteLog("IOLM " & file & " can't be deleted", eWriteLog.withTimestamp)
                        End Try

                        Return IOLDT_C.clsErr.Code.SystemError
                    Case eLoadType.reloadFromProject
                        WriteLog("IOLM " & file & " is defect", eWriteLog.withTimestamp)
                        ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                        index = -1

                        Return IOLDT_C.clsErr.Code.SystemError

                    Case Else
                        WriteLog("IOLM " & file & " is defect", eWriteLog.withTimestamp)
                        ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                        index = -1

                        My.Computer.FileSystem.DeleteFile(file)

                        Return IOLDT_C.clsErr.Code.SystemError

                End Select
        End Select


        ' For import and reloadFromProject, the outcome depends on whether a file with the same
        ' bare name already sits in the devices folder.
        If opt <> eLoadType.readFromDatabase Then
            If Not My.Computer.FileSystem.FileExists(vPathToDevices & "\" & GetFile(file)) Then 'DD does not exists
                'search DD (deviceID)
                Dim deleteIndex As Integer = -1
                Dim y1 As Integer
                y1 = vMasterTypes.Length - 1
                For x = 0 To vMasterTypes.Length - 2
                    If vMasterTypes(x).DeviceIdentity.vendorId = vMasterTypes(y1).DeviceIdentity.vendorId And vMasterTypes(x).DeviceIdentity.deviceId = vMasterTypes(y1).DeviceIdentity.deviceId And deleteIndex = x Then
                        Exit For
                    End If
                Next x

                ' Both branches keep the candidate as the last entry and return NewDeviceType with
                ' its index.
                If deleteIndex = -1 Then 'deviceID is new       
                    index = vMasterTypes.Length - 1
                    Return IOLDT_C.clsErr.Code.NewDeviceType
                Else 'deviceID already exits
                    index = vMasterTypes.Length - 1
                    Return IOLDT_C.clsErr.Code.NewDeviceType
                End If

            Else 'DD exists
                'searchIODD (filename)
                Dim x1 As Integer
                Dim deleteIndex As Integer = -1
                Dim y1 As Integer
                y1 = vMasterTypes.Length - 1
                ' The search excludes the candidate at y1 and compares the stored bare file names.
                For x1 = 0 To vMasterTypes.Length - 2
                    If vMasterTypes(x1).DocumentInfo.fileName = GetFile(file) Then
                        deleteIndex = x1
                        Exit For
                    End If
                Next x1

                ' The name is on disk but no catalog entry uses it. The candidate is dropped and
                ' nothing gets copied for it.
                If deleteIndex = -1 Then 'filename is new
                    ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                    index = -1
                    Return IOLDT_C.clsErr.Code.NewFileName
                Else 'file with filename exists
                    ' Equal Checker_CRC values mean the same content. The candidate is dropped,
                    ' but ImportDeviceTypes still copies the source files over the stored ones,
                    ' using the existing entry's names.
                    If vMasterTypes(deleteIndex).Checker_CRC = vMasterTypes(y1).Checker_CRC Then
                        ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                        index = deleteIndex
                        Return IOLDT_C.clsErr.Code.SameVersionDeviceType
                    Else
                        Dim infoExist As IO.FileInfo
                        Dim infoNew As IO.FileInfo
                        infoNew = My.Computer.FileSystem.GetFileInfo(file)
                        infoExist = My.Computer.FileSystem.GetFileInfo(vPathToDevices & "\" & GetFile(file))
                        ' With import, the candidate is kept unless the installed file was written
                        ' later than the source. Equal times keep it. With reloadFromProject it is
                        ' always kept. A kept candidate sits in the array beside the older entry
                        ' with the same file name until the next LoadMasterTypes.
                        Select Case opt
                            Case eLoadType.import
                                If infoExist.LastWriteTime > infoNew.LastWriteTime Then
                                    ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                                    index = -1
                                    Return IOLDT_C.clsErr.Code.NewFileExitsChecker_CRC
                                Else
                                    index = vMasterTypes.Length - 1
                                    Return IOLDT_C.clsErr.Code.NewDeviceType
                                End If
                            Case eLoadType.reloadFromProject
                                index = vMasterTypes.Length - 1
                                Return IOLDT_C.clsErr.Code.NewDeviceType

                            Case Else
                                ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                                MsgBox("system error 1004: Error Import IODD: " & vError.ToString, MsgBoxStyle.Critical, cTitel)
                                index = -1
                                Return IOLDT_C.clsErr.Code.NewFileName

                        End Select
                    End If
                End If
            End If
        Else
            ' A readFromDatabase load that parsed and passed the support check reaches this point.
            ' The entry stays appended, index is -1 and vError is still 0.
            index = -1
            Return vError
        End If


    End Function

    ''' <summary>
    ''' ArrKeyData starts as all Nothing, and VB treats Nothing = "" as True, so the first level
    ''' sees the whole array as one group. The result is ordered by fieldbus type, then vendor name,
    ''' then device name in vLanguage.
    ''' </summary>
    Friend Sub SortMasterTypes()
        If vMasterTypes.Length > 0 Then
            Dim ArrKeyData(vMasterTypes.Length - 1) As String
            SortMasterTypes1(ArrKeyData, 0, 0, vMasterTypes.Length - 1)
        End If
    End Sub

    ''' <summary>
    ''' Works on the inclusive range Pos1..Pos2. It finds runs whose key from the previous level is
    ''' equal, writes this level's key for each run, sorts the run and recurses on it. ArrKey must
    ''' be as long as vMasterTypes. There are at most three levels (0 to 2).
    ''' </summary>
    Private Sub SortMasterTypes1(ByRef ArrKey() As String, ByVal SortLevel As Integer, _
                                 ByVal Pos1 As Integer, ByVal Pos2 As Integer)
        Dim KeyData As String
        Dim i As Integer
        Dim Q As Integer
        Dim P As Integer

        Do While True
            KeyData = ArrKey(Pos1)
            For i = Pos1 + 1 To Pos2 + 1
                Dim FlagSortArray As Boolean = False
                'Wenn Keydata = Blank ist dann auch so weiterschreiben > sonst kommt das in die Komponentenliste und kann sich nicht mehr löschen lassen, da als leerer String angezeigt
                If KeyData = "" Then
                    ' An empty first key makes the rest of the range one group, even if later keys
                    ' differ. For example, sorted level-0 keys "", "X", "Y" give one level-1 group
                    ' over all three, which is then ordered by vendor name alone.
                    Q = Pos2
                    FlagSortArray = True
                ElseIf i = Pos2 + 1 Then
                    Q = Pos2
                    FlagSortArray = True
                ElseIf ArrKey(i) <> KeyData Then
                    Q = i - 1
                    FlagSortArray = True
                ElseIf i = Pos2 Then
                    Q = Pos2
                    FlagSortArray = True
                End If

                If FlagSortArray = True Then
                    For P = Pos1 To Q
                        Select Case SortLevel
                            Case 0 'eigentlich nur für Device interessant, beim Master wird das eindeutig , weil nur ein Typ
                                ArrKey(P) = vMasterTypes(P).FieldbusInterface.type.ToString
                            Case 1
                                ArrKey(P) = vMasterTypes(P).DeviceIdentity.vendorName
                            Case 2
                                ArrKey(P) = (xlib.GetInternationalText(vMasterTypes(P).DeviceIdentity.deviceNameId, vLanguage, vMasterTypes(P).ExternalTextCollection))

                        End Select
                    Next P
                    ' Array.Sort with a key array and an items array moves the entries of
                    ' vMasterTypes together with their keys, only within this run.
                    Array.Sort(ArrKey, vMasterTypes, Pos1, Q - Pos1 + 1)
                    If SortLevel < 2 Then SortMasterTypes1(ArrKey, SortLevel + 1, Pos1, Q)

                    ' If entries remain after the run, Exit For restarts the Do loop with KeyData
                    ' taken from the new Pos1. Once Pos1 passes Pos2, the loop ends.
                    Pos1 = Q + 1
                    If Pos1 <> Pos2 + 1 Then
                        Exit For
                    Else
                        Exit Do
                    End If
                End If
            Next i
        Loop
    End Sub

    ''' <summary>
    ''' Works as an iterator over the catalog. NextKey names the entry to describe and comes back as
    ''' the following key, or "" after the last one. For example, with 3 entries, "M_0" becomes
    ''' "M_1", then "M_2", then "". An empty or non-numeric key reads as index 0.
    ''' </summary>
    Public Function GetCatalogInfoDeviceType(ByRef NextKey As String) As CatalogUIInterface.clsCatalogInfo Implements CatalogUIInterface.GetCatalogInfoDeviceType
        Dim ci As New IOLDT_C.CatalogUIInterface.clsCatalogInfo

        Dim MT As clsMasterType
        MT = GetMasterT(NextKey)
        ' On a single-line If, both statements after Then run only when MT is Nothing.
        If IsNothing(MT) Then NextKey = "" : Return Nothing
        ci.FBCommNetworkProfile = New IOLDT_C.modCommNetProfile.clsFBCommNetProfile(MT.FieldbusInterface.type)
        ci.VendorName = MT.DeviceIdentity.vendorName

        'Master immer "" oder nothing
        ci.DeviceFamily = ""
        ci.DeviceName = ""
        ' A master always gets exactly one variant. Its name and description are looked up by text
        ' ID in vLanguage.
        ReDim ci.DeviceVariant(0)
        ci.DeviceVariant(0) = New CatalogUIInterface.clsVariant
        ci.DeviceVariant(0).Name = xlib.GetInternationalText(MT.DeviceIdentity.deviceNameId, vLanguage, MT.ExternalTextCollection)
        ci.DeviceVariant(0).Description = xlib.GetInternationalText(MT.DeviceIdentity.deviceTextId, vLanguage, MT.ExternalTextCollection)
        ci.DeviceVariant(0).Picture = MT.DeviceIdentity.devicePicture

        ' True unless the master-tool communication type is CS.
        ci.StandAloneModeSupported = (MT.FieldbusInterface.MasterToolCommunication.type <> clsMasterType.eMasterToolCommunicationType.CS)

        ' The index is parsed again from the incoming key before NextKey is overwritten below.
        Dim index As Integer = Val(Mid(NextKey, 3))
        If index < MasterTypes.Length - 1 Then
            index += 1
            NextKey = "M_" & index.ToString
        Else
            index = -1
            NextKey = ""
        End If


        Return ci
    End Function

    Private Function GetMasterT(ByVal Key As String) As clsMasterType
        ' Uses the same "M_<n>" parsing as GetMasterType(key), and an empty array returns Nothing.
        ' Or evaluates both comparisons, which does no harm here.
        If IsNothing(vMasterTypes) OrElse vMasterTypes.Length = 0 Then
            Return Nothing
        End If
        Dim index As Integer = Val(Mid(Key, 3))
        If index < 0 Or index > vMasterTypes.Length - 1 Then
            Return Nothing
        End If

        Return vMasterTypes(index)
    End Function

    ''' <summary>
    ''' Removes every catalog entry that shares vendor and device ID with the keyed master, one per
    ''' pass, and reloads from disk after each removal. The loop ends with a pass that removes none,
    ''' or at a description file that can't be deleted.
    ''' The return value tells whether the keyed master had a TCI device ID, decided before anything
    ''' is deleted, and says nothing about whether deletion worked.
    ''' </summary>
    Public Function DeleteDeviceType(ByVal Key As String) As Boolean Implements CatalogUIInterface.DeleteDeviceType
        Dim DD_in_TypeLibrary As Boolean = False
        Dim MD As clsMasterType

        MD = GetMasterT(Key)
        If Not IsNothing(MD) AndAlso MD.FieldbusInterface.TCIInterface.deviceId <> "" Then
            DD_in_TypeLibrary = True
        End If
        ' This is the index GetMasterT just accepted, so when MD isn't Nothing,
        ' vMasterTypes(index) is MD.
        Dim index As Integer = Val(Mid(Key, 3))
        If Not IsNothing(MD) Then
            ' The IDs are copied because entries are removed and the array is rebuilt during the
            ' loop.
            Dim vendorId As String = vMasterTypes(index).DeviceIdentity.vendorId
            Dim deviceId As String = vMasterTypes(index).DeviceIdentity.deviceId
            Dim fileDeleted As Boolean = False

            Do
                fileDeleted = False
                Dim x As Integer
                ' Each pass removes at most the first matching entry and then leaves the For.
                For x = 0 To vMasterTypes.Length - 1
                    If vMasterTypes(x).DeviceIdentity.vendorId = vendorId And vMasterTypes(x).DeviceIdentity.deviceId = deviceId Then
                        fileDeleted = True
                        Dim FileNameIODD As String = vMasterTypes(x).DocumentInfo.fileName
                        Dim FileNameLogo As String = vMasterTypes(x).DocumentInfo.fileNameLogo
                        Dim FileNamePicture As String = vMasterTypes(x).DocumentInfo.fileNamePicture
                        ' A description file that can't be deleted ends the deletion and leaves the
                        ' entry, its logo and picture. Errors deleting the logo and picture are not
                        ' caught here. Xor clears the read-only bit only because the If has just
                        ' found it set.
                        Try
                            Dim infoIODD As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(vPathToDevices & "\" & FileNameIODD)
                            If (infoIODD.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
                                infoIODD.Attributes = infoIODD.Attributes Xor IO.FileAttributes.ReadOnly
                            End If

                            My.Computer.FileSystem.DeleteFile(vPathToDevices & "\" & FileNameIODD)
                        Catch ex As Exception
                            If My.Computer.FileSystem.FileExists(vPathToDevices & "\" & FileNameIODD) Then Exit Do
                        End Try

                        ' The logo is deleted only if no other entry names the same logo file and
                        ' IsInsideDevicesFolder accepts the name. An empty name is always refused
                        ' by that check.
                        Dim y As Integer
                        Dim exits As Boolean = False
                        For y = 0 To vMasterTypes.Length - 1
                            If y <> x Then
                                If FileNameLogo = vMasterTypes(y).DocumentInfo.fileNameLogo Then
                                    exits = True
                                    Exit For
                                End If
                            End If
                            If exits Then Exit For
                        Next y
                        If Not exits AndAlso IsInsideDevicesFolder(FileNameLogo) Then
                            If My.Computer.FileSystem.FileExists(vPathToDevices & "\" & FileNameLogo) Then
                                Dim infoLogo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(vPathToDevices & "\" & FileNameLogo)
                                If (infoLogo.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
                                    infoLogo.Attributes = infoLogo.Attributes Xor IO.FileAttributes.ReadOnly
                                End If
                                My.Computer.FileSystem.DeleteFile(vPathToDevices & "\" & FileNameLogo)
                            End If
                        End If

                        'picture
                        exits = False
                        ' Same rule as for the logo: a picture shared with another entry, or one
                        ' whose name resolves outside the folder, stays on disk.
                        For y = 0 To vMasterTypes.Length - 1
                            If y <> x Then
                                If FileNamePicture = vMasterTypes(y).DocumentInfo.fileNamePicture Then
                                    exits = True
                                    Exit For
                                End If
                            End If
                            If exits Then Exit For
                        Next y
                        If Not exits AndAlso IsInsideDevicesFolder(FileNamePicture) Then
                            If My.Computer.FileSystem.FileExists(vPathToDevices & "\" & FileNamePicture) Then
                                Dim infoPicture As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(vPathToDevices & "\" & FileNamePicture)
                                If (infoPicture.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
                                    infoPicture.Attributes = infoPicture.Attributes Xor IO.FileAttributes.ReadOnly
                                End If
                                My.Computer.FileSystem.DeleteFile(vPathToDevices & "\" & FileNamePicture)
                            End If
                        End If

                        Dim i As Integer
                        ' Shifting left and then cutting the last slot removes entry x and keeps
                        ' the order of the others.
                        For i = x To vMasterTypes.Length - 2
                            vMasterTypes(i) = vMasterTypes(i + 1)
                        Next i

                        ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)

                        Exit For
                    End If
                Next x
                If fileDeleted Then
                    ' LoadMasterTypes keeps one entry per vendor and device ID. Other files with
                    ' these IDs that are still on disk come back after the reload, and the next
                    ' pass deletes them, until a pass finds none.
                    LoadMasterTypes()
                End If
            Loop While fileDeleted
        End If

        Return DD_in_TypeLibrary
    End Function

    Public Function ImportDeviceTypes(ByVal Path As String, ByVal Range As CatalogUIInterface.eRange, Optional ByVal DDFile As String = "") As IOLDT_C.clsErr.Code Implements CatalogUIInterface.ImportDeviceTypes
        Dim vError As IOLDT_C.clsErr.Code = 0
        Dim newDD_Imported As Boolean = False

        Dim DD() As String
        ' An empty DD makes the file loop do nothing, and the method then sorts and returns 0.
        ReDim DD(-1)

        Dim DirectoryList As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Select Case Range
            Case CatalogUIInterface.eRange.FromFile
                If DDFile = "" Then
                    Return IOLDT_C.clsErr.Code.NoFileSpecified
                Else
                    ReDim DD(0)
                    DD(0) = Path & "\" & DDFile
                End If

            ' The folder is listed twice, first to size DD and then to copy into it. A listing
            ' error is swallowed. The pattern differs from the "-iolm1.3.xml" suffix that
            ' LoadMasterTypes reads later.
            Case CatalogUIInterface.eRange.FromDir
                Try
                    DirectoryList = My.Computer.FileSystem.GetFiles( _
                        Path, _
                        Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, _
                        "*IOLM?.??.xml" _
                        )
                    ReDim DD(DirectoryList.Count - 1)
                    My.Computer.FileSystem.GetFiles( _
                        Path, _
                        Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, _
                        "*IOLM?.??.xml" _
                        ).CopyTo(DD, 0)
                Catch ex As Exception
                End Try

            Case CatalogUIInterface.eRange.FromDirAndSubDir
                Try
                    DirectoryList = My.Computer.FileSystem.GetFiles( _
                        Path, _
                        Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, _
                        "*IOLM?.??.xml" _
                        )
                    ReDim DD(DirectoryList.Count - 1)
                    My.Computer.FileSystem.GetFiles( _
                        Path, _
                        Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, _
                        "*IOLM?.??.xml" _
                        ).CopyTo(DD, 0)
                Catch ex As Exception
                End Try

        End Select

        Dim file As String
        For Each file In DD
            Dim TempDeviceNumber As Integer = 0
            ' LoadMasterType sets TempDeviceNumber on every path except a CRC failure.
            vError = LoadMasterType(file, eLoadType.import, TempDeviceNumber)
            Dim go As Boolean = True
            If vError = clsErr.Code.SameVersionDeviceType Or vError = clsErr.Code.NewDeviceType Then
                ' A missing logo or picture, or a name outside the devices folder, ends the whole
                ' import loop. Files copied for earlier entries stay in place. A new candidate is
                ' the last entry and is dropped; one of the same version was dropped already.
                If Not My.Computer.FileSystem.FileExists(GetPathWithSlash(file) & vMasterTypes(TempDeviceNumber).DocumentInfo.fileNameLogo) Then
                    'Fehler > Logo nicht vorhanden
                    MsgBox(msg("ImportFileNotFound", "Required file not found: ") & vMasterTypes(TempDeviceNumber).DocumentInfo.fileNameLogo, MsgBoxStyle.Critical, cTitel)
                    If vError = clsErr.Code.NewDeviceType Then ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                    go = False
                    Exit For
                End If
            End If

            If vError = clsErr.Code.SameVersionDeviceType Or vError = clsErr.Code.NewDeviceType Then
                If Not My.Computer.FileSystem.FileExists(GetPathWithSlash(file) & vMasterTypes(TempDeviceNumber).DocumentInfo.fileNamePicture) Then
                    'Fehler > Picture nicht vorhanden
                    MsgBox(msg("ImportFileNotFound", "Required file not found: ") & vMasterTypes(TempDeviceNumber).DocumentInfo.fileNamePicture, MsgBoxStyle.Critical, cTitel)
                    If vError = clsErr.Code.NewDeviceType Then ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                    go = False
                    Exit For
                End If
            End If

            ' All three stored names must resolve inside the devices folder before any copy, so no
            ' CopyFile target below can leave vPathToDevices.
            If vError = clsErr.Code.SameVersionDeviceType Or vError = clsErr.Code.NewDeviceType Then
                If Not (IsInsideDevicesFolder(vMasterTypes(TempDeviceNumber).DocumentInfo.fileName) AndAlso _
                        IsInsideDevicesFolder(vMasterTypes(TempDeviceNumber).DocumentInfo.fileNamePicture) AndAlso _
                        IsInsideDevicesFolder(vMasterTypes(TempDeviceNumber).DocumentInfo.fileNameLogo)) Then
                    MsgBox(msg("ErrorImportIOLM", "System Error with Import IOLM") & ": '" & GetFile(file) & "'", MsgBoxStyle.Critical, cTitel)
                    If vError = clsErr.Code.NewDeviceType Then ReDim Preserve vMasterTypes(vMasterTypes.Length - 2)
                    go = False
                    Exit For
                End If
            End If

            Select Case vError
                ' The description, picture and logo are copied from the source folder, overwriting
                ' files of the same name. The read-only bit is cleared on each copy.
                Case clsErr.Code.NewDeviceType, clsErr.Code.SameVersionDeviceType
                    If go Then
                        Dim fileName As String
                        Dim file_info As IO.FileInfo

                        fileName = vMasterTypes(TempDeviceNumber).DocumentInfo.fileName
                        My.Computer.FileSystem.CopyFile(GetPathWithSlash(file) & fileName, vPathToDevices & "\" & fileName, True)
                        file_info = My.Computer.FileSystem.GetFileInfo(vPathToDevices & "\" & fileName)
                        If (file_info.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
                            file_info.Attributes = file_info.Attributes Xor IO.FileAttributes.ReadOnly
                        End If

                        fileName = vMasterTypes(TempDeviceNumber).DocumentInfo.fileNamePicture
                        My.Computer.FileSystem.CopyFile(GetPathWithSlash(file) & fileName, vPathToDevices & "\" & fileName, True)
                        file_info = My.Computer.FileSystem.GetFileInfo(vPathToDevices & "\" & fileName)
                        If (file_info.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
                            file_info.Attributes = file_info.Attributes Xor IO.FileAttributes.ReadOnly
                        End If

                        fileName = vMasterTypes(TempDeviceNumber).DocumentInfo.fileNameLogo
                        My.Computer.FileSystem.CopyFile(GetPathWithSlash(file) & fileName, vPathToDevices & "\" & fileName, True)
                        file_info = My.Computer.FileSystem.GetFileInfo(vPathToDevices & "\" & fileName)
                        If (file_info.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
                            file_info.Attributes = file_info.Attributes Xor IO.FileAttributes.ReadOnly
                        End If

                        ' A TCI device ID on any copied entry changes the final code. This is the
                        ' same test DeleteDeviceType uses for its return value.
                        If vMasterTypes(TempDeviceNumber).FieldbusInterface.TCIInterface.deviceId <> "" Then
                            newDD_Imported = True
                        End If
                    End If

                ' No files are copied and the import goes on with the next file.
                Case clsErr.Code.NewFileName

                Case clsErr.Code.deviceNotSupported
                    ' Ends the import at once. Entries kept for earlier files stay appended and
                    ' unsorted, because the sort below is skipped.
                    MsgBox(msg("ErrorImportIOLMNotSupported", "System Error with Import IOLM : Master not supported"), MsgBoxStyle.Critical, cTitel)
                    Return clsErr.Code.SystemError

                ' Also covers CRCNotOK and NewFileExitsChecker_CRC, so the switch after the loop
                ' sees only NewFileName, NewDeviceType, SameVersionDeviceType or 0.
                Case Else
                    MsgBox(msg("ErrorImportIOLM", "System Error with Import IOLM") & ": '" & GetFile(file) & "' " & vError.ToString, MsgBoxStyle.Critical, cTitel)
                    Return clsErr.Code.SystemError

            End Select
        Next file

        ' After this sort, keys handed out before the import can name different entries.
        SortMasterTypes()

        ' Only the last file's code decides the result. For example, A gives NewDeviceType with a
        ' TCI ID and B then gives NewFileName, which returns ReplacementDeviceTypes. After an
        ' early Exit For, vError still holds the code of the file that stopped the loop.
        Select Case vError

            Case clsErr.Code.NewFileName
                If newDD_Imported Then
                    vError = clsErr.Code.ReplacementDeviceTypes
                End If

            Case clsErr.Code.NewDeviceType
                If newDD_Imported Then
                    vError = clsErr.Code.ReplacementVersionDeviceTypes
                End If

            Case clsErr.Code.SameVersionDeviceType
                If newDD_Imported Then
                    vError = clsErr.Code.ReplacementDeviceTypes
                End If
        End Select

        Return vError

    End Function

    ''' <summary>
    ''' GetFullPath collapses ".." segments before a prefix test that ignores case, and the folder
    ''' itself is refused because the result must be longer. With folder C:\D, "sub\a.png" passes
    ''' and "..\x.xml" fails. Null, empty names and names GetFullPath rejects all give False.
    ''' </summary>
    Private Function IsInsideDevicesFolder(ByVal fileName As String) As Boolean
        If String.IsNullOrEmpty(fileName) Then Return False
        Try
            Dim basePath As String = IO.Path.GetFullPath(vPathToDevices & "\")
            Dim fullPath As String = IO.Path.GetFullPath(vPathToDevices & "\" & fileName)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) AndAlso fullPath.Length > basePath.Length
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Body is empty and Key is ignored.
    ''' </summary>
    Public Sub LoadDDComplete(ByVal Key As Integer) Implements MasterCatalogBLInterface.LoadDDComplete


    End Sub


    ''' <summary>
    ''' A new language affects later sorts and catalog texts. The current order stays until
    ''' SortMasterTypes runs again.
    ''' </summary>
    Public Property Language() As e_Language Implements CatalogUIInterface.Language
        Get
            Return vLanguage
        End Get
        Set(ByVal Value As e_Language)
            vLanguage = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts empty, never Nothing. Keys "M_&lt;n&gt;" index into it directly, and LoadMasterTypes,
    ''' LoadMasterType, DeleteDeviceType and SortMasterTypes all replace or reorder it in place.
    ''' </summary>
    Friend vMasterTypes(-1) As clsMasterType
End Class
