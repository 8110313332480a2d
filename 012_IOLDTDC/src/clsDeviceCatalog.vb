' Keeps an in-memory catalog of IO device description files held in one repository folder. At
' construction it loads every top-level "*.1.xml" file and sorts the result into a fixed
' multi-level order. Entries live in the vDeviceT array and are addressed by keys of the form
' "D_n", where n is the array position, so import, delete and sort all change what a key refers
' to. Entries are first loaded partially; LoadDDComplete, reached through the DeviceType
' properties, re-reads an entry in full on first use. Importing copies a description and its
' associated files into the repository and passes the matching GUI package to DeviceGUICatalog,
' while deleting removes files, GUI packages and every entry that shares vendor, device and
' revision. Standard definitions for the two supported protocol revisions are read once in the
' constructor and shared by all entries of that revision.
Imports System.IO
Imports System.Collections.ObjectModel
Imports IOLDT_C.clsText
Imports IOLDT_IODI
Imports IOLDT_C

''' <summary>
''' The DeviceCatalog manage the catalog of all imported devices
''' As the DeviceCatalog is located in a business layer the programmers interface is define by DeviceCatalogBLInterface.
''' The administration of the lookdown UI is defined by the CatalogUIInterface interface
''' </summary>
''' <remarks>FormLookdown is a subclass of CatalogUIInterface.
''' The Manager of the catalog is responsible to instance the UI handler as well so they operate with the same Range.</remarks>
Public Class clsDeviceCatalog
    Implements CatalogUIInterface
    Implements DeviceCatalogBLInterface

#Region "Definitions"
    ''' <summary>
    ''' In this Structure the devices will be managed
    ''' </summary>
    ''' <remarks>As the catalog is used in different threads it is not advised to implement the catalog as generic list()
    ''' The catalog contains 3 different sortings ordered after the 3 internal arrays. The index represents all 3 arrays. When deleting one
    ''' entry you need to take care in all 3 arrays.
    ''' The device is the entity tomaintain and may contain different DeviceVariants. Each DeviceVariant is delivered with its own IODD instance.
    '''Though each device knows if it is completely imported. In the beginning only the minimum of needed information is imported (e.g. for a quick
    ''' comming process) After a while the rest of the information will be imported once needed for the "Longimport".
    ''' </remarks>
    Public Class clsDeviceT
        ''' <summary> The IO Description of one device </summary>
        Public IODD As New clsIODD
        ''' <summary> One Open GUI package for device </summary>
        Public DeviceGUI As IOLDT_IODI.iIODI_ID
        ''' <summary> Filename of the Open GUI as managed in Catalog </summary>
        Public DeviceGUI_FileName As String = ""
        ''' <summary> Standard Definitions used in this </summary>
        Public StdDef As clsIODDStdDefinitions
        ''' <summary> Standard UnitDefinitions </summary>
        Public StdUnitDef As clsIODDStdUnitDefinitions
        ''' <summary> Is imporing of this IODD completely done?</summary>
        Public complete As Boolean = False

        ''' <summary>
        ''' GetDataType from Standard UnitDef but lookup in allDatatype
        ''' Return String instead of index
        ''' </summary>
        ''' <param name="Id">Must be exact  Finddex</param>
        ''' <returns>Datatype with Id as string, index of unit table as integer</returns>
        ''' <remarks></remarks>
        Public Function GetDataType(ByVal Id As String) As clsIODD.s_Datatype
            ' Searches the device's own datatype collection first and the revision's standard
            ' definitions second, so an id defined in both resolves to the device's own version.
            ' When neither collection holds the id, the function ends without a Return and yields
            ' the default value of clsIODD.s_Datatype.
            Dim i As Integer
            Dim l As Integer
            'Lookup in IODD
            If Not IsNothing(IODD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                For i = 0 To IODD.ProfileBody.DeviceFunction.DatatypeCollection.Length - 1
                    If Id = IODD.ProfileBody.DeviceFunction.DatatypeCollection(i).id Then
                        Return IODD.ProfileBody.DeviceFunction.DatatypeCollection(i)
                    End If
                Next i
            End If
            'Lookup Standard Definitions
            If Not IsNothing(StdDef.DatatypeCollection) Then
                For l = 0 To StdDef.DatatypeCollection.Length - 1
                    If Id = StdDef.DatatypeCollection(l).id Then
                        Return StdDef.DatatypeCollection(l)
                    End If
                Next l
            End If
        End Function


        ''' <summary>
        ''' Translate a textid with an external textId in the UI language
        ''' </summary>
        ''' <param name="textId">Simple textId not translated</param>
        ''' <returns>internationalized String/null</returns>
        ''' <remarks>The encoding is assumed to be UTF8 (as describe in the later versions of ISO 22900-1)</remarks>
        Public Function GetInternationalText(ByVal textId As String) As String
            ' Looks the text up in a fixed order (device description, then standard definitions,
            ' then standard unit definitions) using the catalog's current vLanguage. The first
            ' non-empty result wins, and an empty string from xLib counts as not found, so an
            ' empty translation and a missing one give the same result.
            Dim sText As String

            'Defined in IODD?
            sText = xLib.GetInternationalText(textId, vLanguage, IODD.ExternalTextCollection)
            If (sText <> "") Then
                Return sText
            End If

            'Defined in standard text definitions?
            sText = xLib.GetInternationalText(textId, vLanguage, StdDef.ExternalTextCollection)
            If (sText <> "") Then
                Return sText
            End If

            'Defined in standard unit text definitions?
            sText = xLib.GetInternationalText(textId, vLanguage, StdUnitDef.ExternalTextCollection)
            If (sText <> "") Then
                Return sText
            End If

            'Not defined anywhere!
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Catalog entries; the array starts empty with upper bound -1 and grows or shrinks by ReDim
    ''' Preserve one element at a time. An entry's position is its key ("D_" &amp; position), so
    ''' sorting, importing and deleting change which entry a key names. LoadDeviceType always works
    ''' on the last element while it decides whether to keep it.
    ''' </summary>
    Public vDeviceT(-1) As clsDeviceT

    ''' <summary>
    ''' Type of load command handed over as option.
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum eLoadType
        ''' <summary>read from database (Default)</summary>
        readFromDatabase
        ''' <summary>Import new IODD</summary>
        import
        ''' <summary>read from project reloaded</summary>
        reloadFromProject
    End Enum

    ''' <summary>
    ''' There is one standard definition object and one unit definition object per protocol
    ''' revision, and LoadDeviceType hands the same instance to every entry of that revision. The
    ''' objects exist from field initialisation, so entries loaded in the constructor before the
    ''' Read calls still point at the objects that are filled afterwards.
    ''' </summary>
    Private StdDef_101 As New clsIODDStdDefinitions
    Private StdDef_11 As New clsIODDStdDefinitions
    Private StdUnitDef_101 As New clsIODDStdUnitDefinitions
    Private StdUnitDef_11 As New clsIODDStdUnitDefinitions
    ''' <summary>
    ''' Created last in the constructor, so it is Nothing while LoadDeviceTypes and SortDeviceTypes
    ''' run; LoadDDComplete, ImportDeviceTypes and DeleteDeviceType all call into it.
    ''' </summary>
    Private DeviceGUICatalog As clsDeviceGUICatalog
    ''' <summary>
    ''' Standard events and error types, built once in the constructor from the 1.1 standard
    ''' definitions and returned by StdEventCollection and StdErrorCollection.
    ''' </summary>
    Private vStdEventCollection(-1) As clsDeviceType.clsEvent
    Private vStdErrorCollection(-1) As clsDeviceType.clsErrorType
#End Region

    ''' <summary>
    ''' Constructor reload catalog
    ''' </summary>
    ''' <param name="PathToDevices">Physical path to repository</param>
    ''' <param name="Language">Language used for the UI</param>
    ''' <remarks>The standard text definitions and other similar functions can be done with OnChange events but are assumed to 
    ''' be out of performance focus. Therefore they will be created when creating the catalog (opening the project).</remarks>
    Public Sub New(ByVal PathToDevices As String, ByVal Language As clsText.e_Language)
        ' vPathToDevices and vLanguage must be set before loading, because LoadDeviceTypes lists
        ' files in that folder and the sort builds language-dependent text keys.
        Dim lal As clsLocalEvents
        Dim i As Integer
        vPathToDevices = PathToDevices
        vLanguage = Language
        LoadDeviceTypes()           'Load the catalog with the devicetypes
        SortDeviceTypes()           'Sort the DeviceTypes
        'Read Standard Text
        StdDef_101.ReadIODDStdDef(New String() {My.Resources.IODD_StandardDefinitions1_0_1, _
                                                My.Resources.IODD_StandardDefinitions1_0_1_de})
        StdDef_11.ReadIODDStdDef(New String() {My.Resources.IODD_StandardDefinitions1_1, _
                                               My.Resources.IODD_StandardDefinitions1_1_de, _
                                               My.Resources.IODD_StandardDefinitions1_1_fr})
        ' The event list starts with the events of a new clsLocalEvents, and then one clsEventT is
        ' appended per standard 1.1 event. Each ReDim Preserve grows the array by exactly one
        ' element, so the new item goes into the last slot.
        lal = New clsLocalEvents
        vStdEventCollection = lal.Events
        If Not IsNothing(StdDef_11.EventCollection._Event) Then
            For i = 0 To StdDef_11.EventCollection._Event.Length - 1
                ReDim Preserve vStdEventCollection(vStdEventCollection.Length)
                vStdEventCollection(vStdEventCollection.Length - 1) = New clsDeviceType.clsEventT(StdDef_11.ExternalTextCollection, StdDef_11.EventCollection._Event(i))
            Next i
        End If
        ' Error types come from the 1.1 standard definitions only; if there is no ErrorType array,
        ' the collection stays empty.
        If Not IsNothing(StdDef_11.ErrorTypeCollection.ErrorType) Then
            For i = 0 To StdDef_11.ErrorTypeCollection.ErrorType.Length - 1
                ReDim Preserve vStdErrorCollection(vStdErrorCollection.Length)
                vStdErrorCollection(vStdErrorCollection.Length - 1) = New clsDeviceType.clsStdError(StdDef_11, StdDef_11.ErrorTypeCollection.ErrorType(i))
            Next i
        End If
        'Read Standard Unit and text
        StdUnitDef_101.ReadIODDUnitDef(New String() {My.Resources.IODD_StandardUnitDefinitions1_0_1, _
                                                     My.Resources.IODD_StandardUnitDefinitions1_0_1_de})
        StdUnitDef_11.ReadIODDUnitDef(New String() {My.Resources.IODD_StandardUnitDefinitions1_1, _
                                                    My.Resources.IODD_StandardUnitDefinitions1_1_de, _
                                                    My.Resources.IODD_StandardUnitDefinitions1_1_fr})

        'Save the Open GUI packages in the IODDCatalog
        DeviceGUICatalog = New clsDeviceGUICatalog(Me, PathToDevices)
    End Sub


#Region "CatalogAccess for business logic"

    ''' <summary>
    ''' Rebuilds vDeviceT from the top level of the repository folder only; subfolders are not
    ''' searched. Each file goes through LoadDeviceType as readFromDatabase, which deletes files it
    ''' cannot read. The result is False if any single file failed, while every good file stays
    ''' loaded.
    ''' </summary>
    Private Function LoadDeviceTypes() As Boolean
        Dim files As ReadOnlyCollection(Of String)
        Dim file As String
        Dim ok As Boolean = True
        Dim index As Integer

        ' Clearing the array first means a repeated call does not duplicate entries.
        ReDim vDeviceT(-1)
        files = My.Computer.FileSystem.GetFiles(vPathToDevices, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.1.xml"})
        For Each file In files
            If LoadDeviceType(file, eLoadType.readFromDatabase, index) <> clsErr.Code.ERR_CODE_NO_ERROR Then
                ok = False
            End If
        Next
        Return ok
    End Function


    ''' <summary>
    ''' Load a device to the catalog. In this routine all stuff to maintain the catalog can be found (Check for import or existing etc.)
    ''' </summary>
    ''' <param name="file">Filename to be loaded or imported</param>
    ''' <param name="opt">eLoadType.. </param>
    ''' <param name="index">Reference to the new loaded device index (vDeviceT)</param>
    ''' <returns>Index in vDevicdeT</returns>
    ''' <remarks>reloadFromProject has been implemented because the Open Project with sorting order was crashed</remarks>
    Private Function LoadDeviceType(ByVal file As String, opt As eLoadType, ByRef index As Integer) As clsErr.Code
        Dim files As ReadOnlyCollection(Of String)
        Dim FileNoXML As String
        Dim FilesAssigned As String
        Dim FilePath As String
        Dim ErrCode As clsErr.Code = clsErr.Code.ERR_CODE_NO_ERROR
        Dim ErrCodeExt As clsErr.Code
        Dim buffer() As Byte
        Dim ExternalTextFile As String
        Dim i As Integer
        Dim ii As Integer
        Dim KeyProductLen As Integer
        Dim KeyProductId As Integer
        Dim DateTime1 As FileInfo
        Dim DateTime2 As FileInfo
        Dim KeySortCase As Integer
        Dim KeySortLen As Integer

        ' A database load must come from the repository folder itself. Both paths are compared
        ' after turning every backslash into a forward slash, so either separator style matches. A
        ' file from elsewhere is reported and rejected without touching vDeviceT.
        If opt = eLoadType.readFromDatabase And Not vPathToDevices.Replace("\", "/") = GetPath(file).Replace("\", "/") Then
            ErrCode = clsErr.Code.ERR_CODE_NEW_DEVICE_IMPORTED
            MsgBox(msg("", "system error with Import IODD") & ": " & ErrCode.ToString(), MsgBoxStyle.Critical, cTitel)
            index = -1
            Return ErrCode
        End If
        ' The new entry is appended first and parsed in place. Every later rejection path undoes
        ' this with ReDim Preserve to Length - 2, which drops exactly that last element.
        ReDim Preserve vDeviceT(vDeviceT.Length)
        vDeviceT(vDeviceT.Length - 1) = New clsDeviceT
        ' The second argument is False here and True in LoadDDComplete, the full re-read that sets
        ' complete.
        ErrCode = vDeviceT(vDeviceT.Length - 1).IODD.ReadIODD(file, False)

        If ErrCode = clsErr.Code.ERR_CODE_NO_ERROR Then
            ' Picks the shared standard definitions that match the protocol revision. Any revision
            ' other than V10 or V11 removes the entry and returns
            ' ERR_CODE_UNKNOWN_IO_LINK_VERSION.
            Select Case vDeviceT(vDeviceT.Length - 1).IODD.IOLCommNetProfile.IOLRevision
                Case iIODI.eIOLRevision.V10
                    vDeviceT(vDeviceT.Length - 1).StdDef = StdDef_101
                    vDeviceT(vDeviceT.Length - 1).StdUnitDef = StdUnitDef_101
                Case iIODI.eIOLRevision.V11
                    vDeviceT(vDeviceT.Length - 1).StdDef = StdDef_11
                    vDeviceT(vDeviceT.Length - 1).StdUnitDef = StdUnitDef_11
                Case Else
                    ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                    index = -1
                    Return clsErr.Code.ERR_CODE_UNKNOWN_IO_LINK_VERSION
            End Select
            FileNoXML = GetFile(file)
            FilePath = GetPath(file)
            ' Language files are found by name: the last four characters are cut from the name
            ' GetFile returns and "-*.xml" is appended. For example, "abc.1.xml" gives the pattern
            ' "abc.1-*.xml", which matches "abc.1-de.xml" in the same folder.
            FilesAssigned = Mid(FileNoXML, 1, FileNoXML.Length - 4) & "-*.xml"
            files = My.Computer.FileSystem.GetFiles(FilePath, FileIO.SearchOption.SearchTopLevelOnly, New String() {FilesAssigned})
            ErrCodeExt = clsErr.Code.ERR_CODE_NO_ERROR
            For Each ExternalTextFile In files
                buffer = My.Computer.FileSystem.ReadAllBytes(ExternalTextFile)
                ' Each language file is read against the CRC stamp of the main description. Only
                ' files read without error are recorded as associated files, so a failed one is
                ' neither copied on import nor deleted with the entry.
                ErrCodeExt = vDeviceT(vDeviceT.Length - 1).IODD.ReadExternalTextDocument(buffer, vDeviceT(vDeviceT.Length - 1).IODD.Stamp.crc)
                If ErrCodeExt = clsErr.Code.ERR_CODE_NO_ERROR Then
                    'as the error check is done before test here if the error part really is no error
                    vDeviceT(vDeviceT.Length - 1).IODD.AddToAssociatedFiles(GetFile(ExternalTextFile), vDeviceT(vDeviceT.Length - 1).IODD.AssociatedFiles, clsErr.Code.ERR_CODE_NO_ERROR)
                End If
            Next

        Else
            ' A main file that cannot be read is never kept. For readFromDatabase the file is also
            ' deleted from the repository, and reloadFromProject shows a message before dropping
            ' the entry.
            Select Case opt
                Case eLoadType.import
                    ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                    index = -1
                    Return ErrCode
                Case eLoadType.readFromDatabase
                    ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                    index = -1
                    My.Computer.FileSystem.DeleteFile(file)
                    Return ErrCode
                Case eLoadType.reloadFromProject
                    MsgBox(msg("ErrorImportIODD_Prj", "System Error Load IODD from Project") & ": " & ErrCode.ToString(), MsgBoxStyle.Critical, cTitel)
                    ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                    index = -1
                    Return ErrCode
            End Select
        End If
        ' Import and project reload continue here to decide between a new, unchanged, older or
        ' name-conflicting description. Database loads skip this block even on success.
        If ErrCode = clsErr.Code.ERR_CODE_NO_ERROR And Not opt = eLoadType.readFromDatabase Then
            'Check for duplicate
            If Not My.Computer.FileSystem.FileExists(vPathToDevices & "\" & GetFile(file)) Then
                'File allready exist but not the same name.
                'Check for identical product id
                KeyProductId = -1
                ' No file of this name is in the repository yet. The vendorId, deviceId and
                ' revision search covers every earlier entry, excluding the new one at
                ' KeyProductLen.
                KeyProductLen = vDeviceT.Length - 1
                For i = 0 To vDeviceT.Length - 2
                    If vDeviceT(i).IODD.ProfileBody.DeviceIdentity.vendorId = vDeviceT(KeyProductLen).IODD.ProfileBody.DeviceIdentity.vendorId _
                            And vDeviceT(i).IODD.ProfileBody.DeviceIdentity.deviceId = vDeviceT(KeyProductLen).IODD.ProfileBody.DeviceIdentity.deviceId _
                            And vDeviceT(i).IODD.IOLCommNetProfile.IOLRevision = vDeviceT(KeyProductLen).IODD.IOLCommNetProfile.IOLRevision Then
                        KeyProductId = i
                        Exit For
                    End If
                Next
                ' Both branches keep the new entry as the last element and return its index with
                ' WARN_CODE_NEW_IODD_VERSION, which makes ImportDeviceTypes copy its files.
                If KeyProductId = -1 Then
                    index = vDeviceT.Length - 1
                    Return clsErr.Code.WARN_CODE_NEW_IODD_VERSION
                Else
                    index = vDeviceT.Length - 1
                    Return clsErr.Code.WARN_CODE_NEW_IODD_VERSION
                End If

            End If


            ' The file name already exists in the repository, so the code looks for an entry with
            ' the same main file name among all elements except the new last one.
            KeySortCase = -1
            KeySortLen = vDeviceT.Length - 1
            For ii = 0 To vDeviceT.Length - 2
                ' Only the first associated file is compared; LoadDDComplete also uses that name
                ' as the main description file in the repository.
                If vDeviceT(ii).IODD.AssociatedFiles(0).Name = GetFile(file) Then
                    KeySortCase = ii
                    Exit For
                End If
            Next
            ' A repository file without a catalog entry cannot be compared, so the new entry is
            ' dropped. WARN_CODE_DEVICE_NAME_CHANGE then makes ImportDeviceTypes move on without
            ' another message.
            If KeySortCase = -1 Then
                MsgBox("system error 1004: Error Import IODD", MsgBoxStyle.Critical, cTitel)
                ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                index = -1
                Return clsErr.Code.WARN_CODE_DEVICE_NAME_CHANGE
            End If
            ' Equal CRC stamps count as the same content: the duplicate is dropped and index
            ' points at the existing entry. ImportDeviceTypes then uses that entry to copy files
            ' and the GUI package again.
            If vDeviceT(KeySortCase).IODD.Stamp.crc = vDeviceT(KeySortLen).IODD.Stamp.crc Then
                'All the same
                ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                index = KeySortCase
                Return clsErr.Code.WARN_CODE_IODD_NOT_CHANGED
            End If

            ' DateTime2 is the incoming file and DateTime1 the copy already in the repository;
            ' only their last-write times are compared.
            DateTime2 = My.Computer.FileSystem.GetFileInfo(file)
            DateTime1 = My.Computer.FileSystem.GetFileInfo(IO.Path.Combine(vPathToDevices, GetFile(file)))

            Select Case opt
                Case eLoadType.import
                    ' For an import, the repository copy wins only when its last-write time is
                    ' strictly later: the code drops the new entry, returns
                    ' WARN_CODE_OLD_IODD_VERSION and sets index to -1. With equal times the
                    ' incoming file is kept as a new version.
                    If DateTime1.LastWriteTime > DateTime2.LastWriteTime Then
                        ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                        index = -1
                        Return clsErr.Code.WARN_CODE_OLD_IODD_VERSION
                    Else
                        index = vDeviceT.Length - 1
                        Return clsErr.Code.WARN_CODE_NEW_IODD_VERSION
                    End If
                ' A project reload keeps the new entry whatever the file times are.
                Case eLoadType.reloadFromProject
                    index = vDeviceT.Length - 1
                    Return clsErr.Code.WARN_CODE_NEW_IODD_VERSION
                ' Any other load type is reported, and the new entry is removed.
                Case Else
                    ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                    MsgBox("system error 1004: Error Import IODD: " & ErrCode.ToString(), MsgBoxStyle.Critical, cTitel)
                    index = -1
                    Return clsErr.Code.WARN_CODE_DEVICE_NAME_CHANGE
            End Select
        End If
        ' Only a successful database load reaches this point (every read error returns earlier).
        ' index is -1 here, although the new entry stays as the last element of vDeviceT.
        index = -1
        Return ErrCode
    End Function

#Region "Sort section"

    ''' <summary>
    ''' Sorts the whole catalog in place. ArrKey starts with every element Nothing, which VB
    ''' compares equal to "", so level 0 treats the entire array as one group. Keys are array
    ''' positions, so any key handed out before the call may name a different entry afterwards.
    ''' </summary>
    Friend Sub SortDeviceTypes()
        If vDeviceT.Length > 0 Then
            Dim ArrKey(vDeviceT.Length - 1) As String
            SortDeviceTypes1(ArrKey, 0, 0, vDeviceT.Length - 1)
        End If
    End Sub


    ''' <summary>
    ''' Recursive multi-level sort over vDeviceT(Pos1..Pos2). On entry ArrKey holds the previous
    ''' level's keys, and the range is split into runs of equal keys. For each run, this level's
    ''' keys are written, the run is sorted, and the next level sorts inside it. The levels are: 0
    ''' xsitype, 1 vendor name, 2 device family text, 3 device name text, 4 IODD revision text
    ''' (descending), 5 release date.
    ''' </summary>
    Private Sub SortDeviceTypes1(ByRef ArrKey() As String, ByVal SortLevel As Integer, ByVal Pos1 As Integer, ByVal Pos2 As Integer)
        Dim item As String
        Dim i As Integer
        Dim POS3 As Integer
        Dim IsDifferent As Boolean
        Dim ii As Integer
        Dim IdentityFound As Boolean
        Dim IsTopRevison As Boolean
        Dim ii2 As Integer

        ' Each pass of the Do loop handles one run starting at Pos1. When a run is finished, Pos1
        ' moves past it and the For loop is left, so the next pass starts a fresh scan.
        Do
            item = ArrKey(Pos1)
            ' i runs one past Pos2 so the last run is closed even when all keys are equal. Example
            ' with previous keys A, A, B at positions 0..2: at i = 2 the key differs, so the run
            ' is 0..1. The next pass starts at 2 and closes at i = 3 with POS3 = 2.
            For i = Pos1 + 1 To Pos2 + 1
                IsDifferent = False
                ' At level 0 the keys are still empty, so the whole range forms a single run.
                If item = "" And SortLevel = 0 Then
                    POS3 = Pos2
                    IsDifferent = True
                Else
                    If i = Pos2 + 1 Then
                        POS3 = Pos2
                        IsDifferent = True
                    Else
                        If Not ArrKey(i) = item Then
                            POS3 = i - 1
                            IsDifferent = True
                        ElseIf i = Pos2 Then
                            POS3 = Pos2
                            IsDifferent = True
                        End If
                    End If
                End If
                If IsDifferent Then

                    IsTopRevison = False

                    ' Keys of the new level overwrite the previous keys only inside the run. The
                    ' previous-level keys to the right are therefore still intact when the scan
                    ' resumes after the recursive call.
                    For ii = Pos1 To POS3
                        Select Case SortLevel
                            Case 0
                                ArrKey(ii) = vDeviceT(ii).IODD.CommNetworkProfile.xsitype
                            Case 1
                                ArrKey(ii) = vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.vendorName
                            Case 2
                                ArrKey(ii) = xLib.GetInternationalText(vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.DeviceFamily.textId, _
                                vLanguage, _
                                vDeviceT(ii).IODD.ExternalTextCollection)
                            Case 3
                                'Special procedure that for the device name that where not defined in 1.1 one will
                                'be able to find a similar device in 1.1 of same vendorId and deviceId
                                If vDeviceT(ii).IODD.IOLCommNetProfile.IOLRevision = iIODI.eIOLRevision.V10 Then
                                    ' The search covers the whole catalog, not just the current
                                    ' run, and takes the first 1.1 match. The display text it
                                    ' finds is also written into the 1.0.1 entry's
                                    ' DeviceName.textId, which LoadDDComplete later replaces when
                                    ' it builds a new clsIODD.
                                    IdentityFound = False
                                    For ii2 = 0 To vDeviceT.Length - 1
                                        If vDeviceT(ii2).IODD.IOLCommNetProfile.IOLRevision = iIODI.eIOLRevision.V11 Then
                                            If vDeviceT(ii2).IODD.ProfileBody.DeviceIdentity.vendorId = vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.vendorId Then
                                                If vDeviceT(ii2).IODD.ProfileBody.DeviceIdentity.deviceId = vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.deviceId Then
                                                    ArrKey(ii) = xLib.GetInternationalText(vDeviceT(ii2).IODD.ProfileBody.DeviceIdentity.DeviceName.textId, _
                                                                                                       vLanguage, _
                                                                                                       vDeviceT(ii2).IODD.ExternalTextCollection)
                                                    vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.DeviceName.textId = ArrKey(ii)
                                                    IdentityFound = True
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next ii2
                                    If Not IdentityFound Then
                                        ' Without a 1.1 counterpart, the key is "zzzzzzzzzz"
                                        ' followed by the first six characters of "00000" joined
                                        ' with the deviceId. For example, deviceId 7 gives
                                        ' "zzzzzzzzzz000007", so unnamed entries share one prefix
                                        ' and are ordered by that text.
                                        ArrKey(ii) = "zzzzzzzzzz" & Mid("00000" & vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.deviceId.ToString(), 1, 6)
                                    End If
                                Else
                                    ArrKey(ii) = xLib.GetInternationalText(vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.DeviceName.textId, _
                                        vLanguage, _
                                        vDeviceT(ii).IODD.ExternalTextCollection)
                                End If
                            Case 4
                                ' IsTopRevison makes the run reverse after sorting, so the highest
                                ' revision text comes first.
                                ArrKey(ii) = vDeviceT(ii).IODD.IOLCommNetProfile.IODDRevTxt
                                IsTopRevison = True
                            Case 5
                                ' Release dates are compared as text, so the order follows the
                                ' string form of releaseDate.
                                ArrKey(ii) = vDeviceT(ii).IODD.DocumentInfo.releaseDate
                        End Select
                    Next ii
                    ' Array.Sort with a key array and an item array moves each vDeviceT element
                    ' together with its key, keeping both arrays aligned for the next level.
                    Array.Sort(Of String, clsDeviceT)(ArrKey, vDeviceT, Pos1, POS3 - Pos1 + 1)
                    If IsTopRevison Then
                        ' Both arrays are reversed over the same range, so keys and entries stay
                        ' paired.
                        Array.Reverse(vDeviceT, Pos1, POS3 - Pos1 + 1)
                        Array.Reverse(ArrKey, Pos1, POS3 - Pos1 + 1)
                    End If

                    ' Deeper levels refine only inside the run just sorted, and level 5 is the
                    ' last one compared.
                    If SortLevel < 5 Then
                        SortDeviceTypes1(ArrKey, SortLevel + 1, Pos1, POS3)
                    End If
                    Pos1 = POS3 + 1
                    ' Pos1 equal to Pos2 + 1 means the range is used up and the routine returns;
                    ' otherwise the scan restarts at the next run.
                    If Pos1 <> Pos2 + 1 Then
                        Exit For
                    End If
                    Exit Sub
                End If
            Next
        Loop
    End Sub
#End Region 'Sort routine

    ''' <summary>
    ''' Completes a partially loaded entry. The index comes from key "D_n" (Mid from the third
    ''' character, then Val, so "D_12" gives 12). Keys outside vDeviceT are ignored, and an entry
    ''' already marked complete is left as it is.
    ''' </summary>
    Public Sub LoadDDComplete(ByVal Key As String) Implements DeviceCatalogBLInterface.LoadDDComplete
        Dim idx As Integer
        Dim FileNoXML As String
        Dim file_name As String
        Dim FilesAssigned As String
        Dim files As ReadOnlyCollection(Of String)
        Dim file As String
        Dim buffer() As Byte
        Dim errCode As clsErr.Code
        Dim iolrev As iIODI.eIOLRevision


        'Make Key after item and test for its range
        idx = CInt(Val(Mid(Key, 3)))
        If idx < 0 Or idx > vDeviceT.Length - 1 Then
            Exit Sub
        End If
        'If Not complete then process
        If Not vDeviceT(idx).complete Then
            ' The full description is re-read from the repository copy named by the first
            ' associated file, not from the import source. It goes into a new clsIODD that
            ' replaces the partial one, while other fields such as StdDef and StdUnitDef stay
            ' unchanged.
            file_name = vPathToDevices & "\" & vDeviceT(idx).IODD.AssociatedFiles(0).Name
            vDeviceT(idx).IODD = New clsIODD 'get garbage 
            errCode = vDeviceT(idx).IODD.ReadIODD(file_name, True)
            If errCode <> clsErr.Code.ERR_CODE_NO_ERROR Then
                MsgBox(msg("ErrorReadIODD", "System Error: Reading IODD Complete"), MsgBoxStyle.Critical, cTitel)
            End If
            ' complete is set even when the read failed (after the error message), so the entry is
            ' not re-read on later access.
            vDeviceT(idx).complete = True
            FileNoXML = GetFile(file_name)
            ' Language files are matched with the same "-*.xml" pattern as in LoadDeviceType but
            ' in the repository folder. Every match is read and added to the new object's
            ' associated files.
            FilesAssigned = Mid(FileNoXML, 1, FileNoXML.Length - 4) & "-*.xml"
            files = My.Computer.FileSystem.GetFiles(vPathToDevices, FileIO.SearchOption.SearchTopLevelOnly, New String() {FilesAssigned})

            'access
            For Each file In files
                buffer = My.Computer.FileSystem.ReadAllBytes(file)
                vDeviceT(idx).IODD.ReadExternalTextDocument(buffer, vDeviceT(idx).IODD.Stamp.crc)
                vDeviceT(idx).IODD.AddToAssociatedFiles(GetFile(file), vDeviceT(idx).IODD.AssociatedFiles, clsErr.Code.ERR_CODE_NO_ERROR)
            Next file
            ' The GUI package is looked up by the vendorId, deviceId and revision of the freshly
            ' read description, with DeviceGUI_FileName passed along. The result is stored on the
            ' entry.
            iolrev = vDeviceT(idx).IODD.IOLCommNetProfile.IOLRevision
            'GUI verwalten
            vDeviceT(idx).DeviceGUI = DeviceGUICatalog.GetGUIControl(vDeviceT(idx).IODD.ProfileBody.DeviceIdentity.vendorId, vDeviceT(idx).IODD.ProfileBody.DeviceIdentity.deviceId, iolrev, vDeviceT(idx).DeviceGUI_FileName)
        End If
    End Sub

    ''' <summary>
    ''' Imports one file, or every "*.1.xml" in a folder (optionally with subfolders), one file at a
    ''' time through LoadDeviceType, then re-sorts the catalog. It returns the code of the last file
    ''' handled. If a file gives a code not handled below, it returns ERR_INTERNAL_IMPORT_FAILED at
    ''' once, leaving the remaining files unimported and the catalog unsorted.
    ''' </summary>
    Public Function ImportDeviceTypes(ByVal Path As String, ByVal Range As CatalogUIInterface.eRange, Optional ByVal DDFile As String = "") As clsErr.Code Implements CatalogUIInterface.ImportDeviceTypes
        Dim files() As String
        Dim file As String
        Dim ErrCode As clsErr.Code = clsErr.Code.ERR_CODE_NO_ERROR
        Dim deviceFile As clsIODD.s_AssociatedFiles
        Dim DateTime1 As FileInfo
        Dim pathLoc As String
        Dim Result As clsDeviceGUICatalog.eGUIImportError
        Dim DateTime2 As FileInfo
        ReDim files(-1)
        'Preparing all files
        Select Case Range
            Case CatalogUIInterface.eRange.FromFile
                ' FromFile needs a file name; without one nothing is imported and
                ' ERR_INTERNAL_NO_ERROR is returned.
                If DDFile = "" Then
                    Return clsErr.Code.ERR_INTERNAL_NO_ERROR
                End If
                ReDim files(0)
                files(0) = Path & "\" & DDFile
            Case CatalogUIInterface.eRange.FromDir
                Dim fileC As ReadOnlyCollection(Of String)
                ' The listing is copied into a plain string array, so all three ranges feed the
                ' same loop below.
                fileC = My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.1.xml"})
                ReDim files(fileC.Count - 1)
                My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.1.xml"}).CopyTo(files, 0)
            Case CatalogUIInterface.eRange.FromDirAndSubDir
                Dim fileC As ReadOnlyCollection(Of String)
                fileC = My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchAllSubDirectories, New String() {"*.1.xml"})
                ReDim files(fileC.Count - 1)
                My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchAllSubDirectories, New String() {"*.1.xml"}).CopyTo(files, 0)
        End Select

        'Run for all devices
        For Each file In files
            Dim index As Integer
            ' index is reset for each file. LoadDeviceType sets it to the new last entry for a new
            ' version, to the existing entry when the file is unchanged, and to -1 otherwise.
            index = 0
            ErrCode = LoadDeviceType(file, eLoadType.import, index)
            ' A Dim with an initialiser inside the loop runs on every pass, so each file starts
            ' with ImportAllowed True.
            Dim ImportAllowed As Boolean = True
            'If device with verion known and an other ProductId checxk for new file
            If ErrCode = clsErr.Code.WARN_CODE_IODD_NOT_CHANGED Or ErrCode = clsErr.Code.WARN_CODE_NEW_IODD_VERSION Then
                For Each deviceFile In vDeviceT(index).IODD.AssociatedFiles
                    If Not IsPlainFileName(deviceFile.Name) OrElse Not My.Computer.FileSystem.FileExists(GetPathWithSlash(file) & deviceFile.Name) Then
                        MsgBox(msg("ImportFileNotFound", "Required file not found: ") & deviceFile.Name, MsgBoxStyle.Critical, cTitel)
                        If ErrCode = clsErr.Code.WARN_CODE_NEW_IODD_VERSION Then
                            ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                        End If

                        ImportAllowed = False
                        Exit For

                    End If
                Next
            End If
            Select Case ErrCode
                Case clsErr.Code.WARN_CODE_NEW_IODD_VERSION
                    If ImportAllowed Then
                        'Copy all associated files
                        For Each deviceFile In vDeviceT(vDeviceT.Length - 1).IODD.AssociatedFiles
                            ' Each file is copied from the source folder into the repository,
                            ' overwriting any existing copy. The read-only flag is removed with
                            ' Xor, but only after checking that it is set, since Xor on a clear
                            ' flag would set it.
                            My.Computer.FileSystem.CopyFile(GetPathWithSlash(file) & deviceFile.Name, vPathToDevices & "\" & deviceFile.Name, True)
                            DateTime1 = My.Computer.FileSystem.GetFileInfo(IO.Path.Combine(vPathToDevices, deviceFile.Name))
                            If (DateTime1.Attributes And System.IO.FileAttributes.ReadOnly) > 0 Then
                                DateTime1.Attributes = DateTime1.Attributes Xor System.IO.FileAttributes.ReadOnly
                            End If
                        Next
                        'Remove older entries with the same main file name, the new entry stays last
                        For iOld As Integer = vDeviceT.Length - 2 To 0 Step -1
                            If vDeviceT(iOld).IODD.AssociatedFiles(0).Name = vDeviceT(vDeviceT.Length - 1).IODD.AssociatedFiles(0).Name Then
                                For iShift As Integer = iOld To vDeviceT.Length - 2
                                    vDeviceT(iShift) = vDeviceT(iShift + 1)
                                Next
                                ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                            End If
                        Next
                        ' pathLoc is cleared before each GUI import and shown in the date-error
                        ' message afterwards. A date error is only reported; it does not undo the
                        ' IODD import.
                        pathLoc = ""
                        Result = DeviceGUICatalog.Import(GetPath(file), _
                                                         vDeviceT(vDeviceT.Length - 1).IODD.ProfileBody.DeviceIdentity.vendorId, _
                                                         vDeviceT(vDeviceT.Length - 1).IODD.ProfileBody.DeviceIdentity.deviceId, _
                                                         vDeviceT(vDeviceT.Length - 1).IODD.IOLCommNetProfile.IOLRevision, pathLoc)


                        If Result = clsDeviceGUICatalog.eGUIImportError.DateError Then
                            MsgBox(msg("GUIImportErrorDateError", _
                               "Open IO Device GUI Error: Release Date and Filename not consistent. The Open IO Device GUI has not been imported.") & vbCrLf & pathLoc, MsgBoxStyle.Exclamation, cTitel)
                        End If
                    End If


                ' Unchanged description: the existing entry at index is kept, but its files are
                ' copied over the repository copies again and its GUI package is imported again.
                Case clsErr.Code.WARN_CODE_IODD_NOT_CHANGED
                    If ImportAllowed Then
                        For Each deviceFile In vDeviceT(index).IODD.AssociatedFiles
                            My.Computer.FileSystem.CopyFile(GetPathWithSlash(file) & deviceFile.Name, vPathToDevices & "\" & deviceFile.Name, True)
                            DateTime2 = My.Computer.FileSystem.GetFileInfo(IO.Path.Combine(vPathToDevices, deviceFile.Name))
                            If (DateTime2.Attributes And System.IO.FileAttributes.ReadOnly) > 0 Then
                                DateTime2.Attributes = DateTime2.Attributes Xor System.IO.FileAttributes.ReadOnly
                            End If
                        Next
                        pathLoc = ""
                        Result = DeviceGUICatalog.Import(GetPath(file), _
                                                         vDeviceT(index).IODD.ProfileBody.DeviceIdentity.vendorId, _
                                                         vDeviceT(index).IODD.ProfileBody.DeviceIdentity.deviceId, _
                                                         vDeviceT(index).IODD.IOLCommNetProfile.IOLRevision, pathLoc)


                        If Result = clsDeviceGUICatalog.eGUIImportError.DateError Then
                            MsgBox(msg("GUIImportErrorDateError", _
                               "Open IO Device GUI Error: Release Date and Filename not consistent. The Open IO Device GUI has not been imported.") & vbCrLf & pathLoc, MsgBoxStyle.Exclamation, cTitel)
                        End If
                    End If

                ' The name conflict was already reported inside LoadDeviceType, so nothing more
                ' happens and the loop continues with the next file.
                Case clsErr.Code.WARN_CODE_DEVICE_NAME_CHANGE

                ' Every other code, including WARN_CODE_OLD_IODD_VERSION and read errors, ends the
                ' whole import here.
                Case Else
                    MsgBox(msg("ErrorImportIODD", "System Error with Import IODD") & ": '" & GetFile(file) & "' " & ErrCode.ToString(), MsgBoxStyle.Critical, cTitel)
                    Return clsErr.Code.ERR_INTERNAL_IMPORT_FAILED
            End Select
        Next
        ' Sorting at the end renumbers entries, so an index or key obtained inside the loop is
        ' stale afterwards.
        SortDeviceTypes()
        Return ErrCode
    End Function

    ''' <summary>
    ''' Removes the entry named by Key together with every entry of the same vendorId, deviceId and
    ''' revision, their repository files, and the GUI packages no remaining entry needs. It returns
    ''' True even when the key names no entry, and False only when an ".xml" file could not be
    ''' deleted; in that case entries handled earlier in this call are already gone.
    ''' </summary>
    Public Function DeleteDeviceType(ByVal Key As String) As Boolean Implements CatalogUIInterface.DeleteDeviceType
        Dim l_decviceT As clsDeviceT
        Dim idx2 As Integer
        Dim PrtId As Integer
        Dim VndId As Integer
        Dim Rev As iIODI.eIOLRevision
        Dim ModifyList As Boolean
        Dim ii As Integer
        Dim iii As Integer
        Dim FoundInOtherDevice As Boolean

        Dim GUIs() As clsDeviceGUICatalog.clsDeviceGUI
        Dim i As Integer
        Dim GuiDevice As iIODI_ID.clsDeviceInfo
        Dim IODDDevice As clsDeviceT
        Dim iiiii As Integer

        l_decviceT = GetDeviceT(Key)
        ' idx2 is parsed the same way GetDeviceT parses the key, so it is in range whenever
        ' l_decviceT is not Nothing.
        idx2 = CInt(Val(Mid(Key, 3)))
        If IsNothing(l_decviceT) Then
            'Error
            Return True
        End If

        'delete all devices with same vendor, device and revision
        'Get vendorId and deviceId of device with known revision
        VndId = vDeviceT(idx2).IODD.ProfileBody.DeviceIdentity.vendorId
        PrtId = vDeviceT(idx2).IODD.ProfileBody.DeviceIdentity.deviceId
        ' Matching here uses CommNetworkProfile.iolinkRevision, the same field
        ' GetCatalogInfoDeviceType compares when it skips entries.
        Rev = vDeviceT(idx2).IODD.CommNetworkProfile.iolinkRevision


        'delete selected device (for-loop)

        ModifyList = False

        ' Each pass removes the first matching entry and restarts the scan, because the removal
        ' shifts later elements down. The loop ends after a pass that finds no match.
        Do
            ModifyList = False

            For ii = 0 To vDeviceT.Length - 1
                If vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.vendorId = VndId And vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.deviceId = PrtId And vDeviceT(ii).IODD.CommNetworkProfile.iolinkRevision = Rev Then
                    ModifyList = True
                    'Delete associated files
                    For i = 0 To vDeviceT(ii).IODD.AssociatedFiles.Length - 1
                        ' Description and language files (".xml") are deleted directly; a failed
                        ' delete that leaves the file in place returns False. Other files, such as
                        ' images, are deleted only when no other entry lists the same name.
                        If InStr(LCase(vDeviceT(ii).IODD.AssociatedFiles(i).Name), ".xml") > 0 Then
                            Try
                                If IsPlainFileName(vDeviceT(ii).IODD.AssociatedFiles(i).Name) Then
                                    Dim DateTime1 As FileInfo
                                    DateTime1 = My.Computer.FileSystem.GetFileInfo(IO.Path.Combine(vPathToDevices, vDeviceT(ii).IODD.AssociatedFiles(i).Name))
                                    If (DateTime1.Attributes And System.IO.FileAttributes.ReadOnly) > 0 Then
                                        DateTime1.Attributes = DateTime1.Attributes Xor System.IO.FileAttributes.ReadOnly
                                    End If
                                    My.Computer.FileSystem.DeleteFile(vPathToDevices & "\" & vDeviceT(ii).IODD.AssociatedFiles(i).Name)
                                End If
                            Catch ex As Exception
                                ' A delete that throws but leaves no file behind is treated as
                                ' done, and the loop continues.
                                If My.Computer.FileSystem.FileExists(vPathToDevices & "\" & vDeviceT(ii).IODD.AssociatedFiles(i).Name) Then Return False
                            End Try
                        Else
                            ' A non-xml file is kept while any other entry lists the same name,
                            ' including other matches still waiting for removal. Example: two
                            ' matching entries share a picture; the first pass keeps it, and the
                            ' second pass deletes it because the first entry is already gone.
                            FoundInOtherDevice = False
                            'Check for associate file in other Device
                            For iii = 0 To vDeviceT.Length - 1
                                If Not iii = ii Then
                                    For iiiii = 0 To vDeviceT(iii).IODD.AssociatedFiles.Length - 1
                                        'check for identical filename
                                        If vDeviceT(iii).IODD.AssociatedFiles(iiiii).Name = vDeviceT(ii).IODD.AssociatedFiles(i).Name Then
                                            FoundInOtherDevice = True
                                            Exit For
                                        End If
                                    Next
                                    If FoundInOtherDevice Then
                                        Exit For
                                    End If
                                End If
                                If FoundInOtherDevice Then
                                    Exit For
                                End If
                            Next
                            ' A name that fails IsPlainFileName is not joined to the repository
                            ' path, and its file is left in place.
                            If Not FoundInOtherDevice AndAlso IsPlainFileName(vDeviceT(ii).IODD.AssociatedFiles(i).Name) Then
                                If My.Computer.FileSystem.FileExists(vPathToDevices & "\" & vDeviceT(ii).IODD.AssociatedFiles(i).Name) Then
                                    Dim DateTime1 As FileInfo
                                    DateTime1 = My.Computer.FileSystem.GetFileInfo(IO.Path.Combine(vPathToDevices, vDeviceT(ii).IODD.AssociatedFiles(i).Name))
                                    If (DateTime1.Attributes And System.IO.FileAttributes.ReadOnly) > 0 Then
                                        DateTime1.Attributes = DateTime1.Attributes Xor System.IO.FileAttributes.ReadOnly
                                    End If
                                    My.Computer.FileSystem.DeleteFile(vPathToDevices & "\" & vDeviceT(ii).IODD.AssociatedFiles(i).Name)
                                End If
                            End If
                        End If
                    Next
                    'Delete vendor dependent graphics
                    GUIs = DeviceGUICatalog.GetAllGUIs(VndId, PrtId, Rev)

                    'Delete all GuiDeviceInfo not anymore available an IODD

                    For i = 0 To GUIs.Length - 1
                        ' A package survives if at least one of its DeviceInfo records names a
                        ' different vendor, device or revision that still has an entry in
                        ' vDeviceT. Records of the deleted triple are skipped, and deviceFound is
                        ' reset once per package, so a single match is enough to keep it.
                        Dim deviceFound As Boolean
                        deviceFound = False
                        For Each GuiDevice In GUIs(i).DeviceInfo
                            If GuiDevice.DeviceId = PrtId And GuiDevice.VendorId = VndId And GuiDevice.IOLRevisionId = Rev Then

                            Else
                                'check for existing IODD
                                For Each IODDDevice In vDeviceT
                                    If IODDDevice.IODD.ProfileBody.DeviceIdentity.deviceId = GuiDevice.DeviceId Then
                                        If IODDDevice.IODD.ProfileBody.DeviceIdentity.vendorId = GuiDevice.VendorId Then
                                            If IODDDevice.IODD.IOLCommNetProfile.IOLRevision = GuiDevice.IOLRevisionId Then

                                                deviceFound = True
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        If Not deviceFound Then
                            DeviceGUICatalog.DeleteGUI(GUIs(i).Name)
                        End If
                    Next

                    ' Shifts the later entries down over position ii and drops the last slot. The
                    ' For loop is then left because its bound no longer fits the shorter array.
                    For iii = ii To vDeviceT.Length - 2
                        vDeviceT(iii) = vDeviceT(iii + 1)
                    Next
                    ReDim Preserve vDeviceT(vDeviceT.Length - 2)
                    Exit For
                End If
            Next

        Loop While ModifyList
        Return True
    End Function

    ''' <summary>
    ''' Builds the display data for the entry named by NextKey and, through the same ByRef argument,
    ''' returns the key of the next entry to show. An unknown key gives Nothing and sets NextKey to
    ''' "".
    ''' </summary>
    Public Function GetCatalogInfoDeviceType(ByRef NextKey As String) As CatalogUIInterface.clsCatalogInfo Implements CatalogUIInterface.GetCatalogInfoDeviceType
        Dim cci As New CatalogUIInterface.clsCatalogInfo
        Dim ii As Integer
        Dim i As Integer
        Dim l_devicet As clsDeviceT
        Dim idx As Integer
        Dim ReturnValue As Boolean

        l_devicet = GetDeviceT(NextKey)
        If IsNothing(l_devicet) Then
            NextKey = ""
            Return Nothing
        End If
        cci.IOLCommNetworkProfile = l_devicet.IODD.IOLCommNetProfile
        cci.VendorName = l_devicet.IODD.ProfileBody.DeviceIdentity.vendorName
        cci.DeviceFamily = xLib.GetInternationalText(l_devicet.IODD.ProfileBody.DeviceIdentity.DeviceFamily.textId, _
                                                         vLanguage, _
                                                         l_devicet.IODD.ExternalTextCollection)
        If l_devicet.IODD.IOLCommNetProfile.IOLRevision = iIODI.eIOLRevision.V10 Then
            ' For 1.0.1 entries the textId may already hold display text written by sort level 3
            ' (the 1.1.1 name). It is looked up first and used as it is when no text is found.
            cci.DeviceName = xLib.GetInternationalText(l_devicet.IODD.ProfileBody.DeviceIdentity.DeviceName.textId, _
                                                       vLanguage, _
                                                       l_devicet.IODD.ExternalTextCollection)
            If cci.DeviceName = "" Then
                cci.DeviceName = l_devicet.IODD.ProfileBody.DeviceIdentity.DeviceName.textId
            End If
        Else
            cci.DeviceName = xLib.GetInternationalText(l_devicet.IODD.ProfileBody.DeviceIdentity.DeviceName.textId, _
                                                       vLanguage, _
                                                       l_devicet.IODD.ExternalTextCollection)

        End If

        ' Adds one clsVariant per device variant, with name and description translated into
        ' vLanguage; an empty variant collection gives an empty array.
        ReDim cci.DeviceVariant(l_devicet.IODD.ProfileBody.DeviceIdentity.DeviceVariantCollection.Length - 1)
        For ii = 0 To cci.DeviceVariant.Length - 1
            cci.DeviceVariant(ii) = New CatalogUIInterface.clsVariant
            cci.DeviceVariant(ii).Name = xLib.GetInternationalText(l_devicet.IODD.ProfileBody.DeviceIdentity.DeviceVariantCollection(ii).Name.textId, _
                                                                   vLanguage, l_devicet.IODD.ExternalTextCollection)
            cci.DeviceVariant(ii).Description = xLib.GetInternationalText(l_devicet.IODD.ProfileBody.DeviceIdentity.DeviceVariantCollection(ii).Description.textId, _
                                                                          vLanguage, l_devicet.IODD.ExternalTextCollection)
            cci.DeviceVariant(ii).Picture = l_devicet.IODD.ProfileBody.DeviceIdentity.DeviceVariantCollection(ii).deviceSymbolImg
        Next

        'Prepare NextKey for next Device, needed when u select more than one device
        idx = CInt(Val(Mid(NextKey, 3))) 'Shows actual device
        ReturnValue = False

        ' The next key skips entries whose vendorId, deviceId and revision equal those of the
        ' entry just before them, so a run of adjacent entries of one device is shown once.
        ' Example: entries 0 and 1 share all three values and entry 2 differs; from "D_0" the loop
        ' passes 1 and returns "D_2". If no such entry follows, NextKey becomes "".
        For i = idx + 1 To vDeviceT.Length - 1
            If (vDeviceT(i).IODD.ProfileBody.DeviceIdentity.vendorId <> vDeviceT(i - 1).IODD.ProfileBody.DeviceIdentity.vendorId) Or _
               (vDeviceT(i).IODD.ProfileBody.DeviceIdentity.deviceId <> vDeviceT(i - 1).IODD.ProfileBody.DeviceIdentity.deviceId) Or _
               (vDeviceT(i).IODD.CommNetworkProfile.iolinkRevision <> vDeviceT(i - 1).IODD.CommNetworkProfile.iolinkRevision) Then
                ReturnValue = True
                idx = i
                NextKey = "D_" & idx.ToString
                Exit For
            End If
        Next

        If Not ReturnValue Then
            NextKey = ""
        End If


        Return cci
    End Function

    ''' <summary>
    ''' Turns "D_n" into vDeviceT(n) by taking Mid from the third character and applying Val, so
    ''' "D_5" gives 5; text that Val cannot read gives 0 and thus the first entry. It returns
    ''' Nothing for an empty catalog or an out-of-range index.
    ''' </summary>
    Private Function GetDeviceT(ByVal Key As String) As clsDeviceT
        Dim index As Integer
        If IsNothing(vDeviceT) Then
            Return Nothing
        End If
        If vDeviceT.Length = 0 Then
            Return Nothing
        End If

        index = CInt(Val(Mid(Key, 3)))
        'Test Range
        If index < 0 Or index > vDeviceT.Length - 1 Then
            Return Nothing
        End If
        Return vDeviceT(index)
    End Function

    ''' <summary>
    ''' Accepts only a single file name: not null or empty, free of every character
    ''' GetInvalidFileNameChars reports (these include the directory separators), and not "." or
    ''' "..". Callers check it before joining a listed name to a folder path.
    ''' </summary>
    Private Shared Function IsPlainFileName(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then
            Return False
        End If
        If name.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
            Return False
        End If
        Return name <> "." AndAlso name <> ".."
    End Function

    ''' <summary>
    ''' Returns a new clsDeviceType wrapper around the entry on every call. Unless withoutLoading is
    ''' True, a partially loaded entry is first completed through LoadDDComplete with the same key.
    ''' An unknown key gives Nothing.
    ''' </summary>
    Public ReadOnly Property DeviceType(ByVal Key As String, Optional ByVal withoutLoading As Boolean = False) As clsDeviceType Implements DeviceCatalogBLInterface.DeviceType
        Get
            'Item vom tye device 
            Dim devicet As clsDeviceT
            Dim l_Device As clsDeviceType
            l_Device = Nothing
            devicet = GetDeviceT(Key)

            If Not IsNothing(devicet) Then
                If Not devicet.complete And Not withoutLoading Then
                    LoadDDComplete(Key)
                End If

                l_Device = New clsDeviceType(devicet)
            End If
            Return l_Device
        End Get
    End Property

    ''' <summary>
    ''' Finds the first entry in the current sort order whose main file name matches and whose CRC
    ''' stamp equals IODD_CRC read as a number. An empty IODD_CRC matches on the name alone. VB
    ''' evaluates And before Or, so the test is (name and CRC) or (name and empty CRC).
    ''' </summary>
    Public ReadOnly Property DeviceType(ByVal IODD_Name As String, ByVal IODD_CRC As String) As clsDeviceType Implements DeviceCatalogBLInterface.DeviceType
        Get
            Dim ii As Integer
            Dim l_devicet As clsDeviceT
            l_devicet = Nothing
            If Not IsNothing(vDeviceT) Then
                For ii = 0 To vDeviceT.Length - 1
                    If vDeviceT(ii).IODD.AssociatedFiles(0).Name = IODD_Name And vDeviceT(ii).IODD.Stamp.crc = CUInt(Val(IODD_CRC)) _
                        Or (vDeviceT(ii).IODD.AssociatedFiles(0).Name = IODD_Name And IODD_CRC = "") Then
                        l_devicet = vDeviceT(ii)
                        If Not l_devicet.complete Then
                            LoadDDComplete("D_" & ii.ToString())
                        End If
                        Dim l_Device As New clsDeviceType(l_devicet)

                        Return l_Device
                    End If
                Next
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' V10 and V11 are looked up exactly. For any other revision value, vendor and device both 0
    ''' yield Nothing; otherwise a 1.1 entry is preferred and a 1.0.1 entry is the fallback.
    ''' </summary>
    Public ReadOnly Property DeviceType(ByVal VendorId As UShort, ByVal DeviceId As UInteger, ByVal IOLRevision As iIODI.eIOLRevision) As clsDeviceType Implements DeviceCatalogBLInterface.DeviceType
        Get
            Select Case IOLRevision
                Case iIODI.eIOLRevision.V10, iIODI.eIOLRevision.V11
                    Return GetDeviceType(VendorId, DeviceId, IOLRevision)
                Case Else
                    'Not known/initial IODD also return if non-initial IODD is online
                    If VendorId = 0 And DeviceId = 0 Then
                        Return Nothing
                    End If
                    Dim l_device As clsDeviceType = GetDeviceType(VendorId, DeviceId, iIODI.eIOLRevision.V11)
                    If Not IsNothing(l_device) Then
                        Return l_device
                    End If
                    Return GetDeviceType(VendorId, DeviceId, iIODI.eIOLRevision.V10)

            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns the first entry in the current sort order that matches vendorId, deviceId and the
    ''' IOLCommNetProfile revision, completing it on demand. Among matches whose earlier sort keys
    ''' agree, level 4 has put the highest IODD revision text first.
    ''' </summary>
    Private Function GetDeviceType(ByVal VendorId As UShort, ByVal DeviceId As UInteger, ByVal IOLRevision As iIODI.eIOLRevision) As clsDeviceType

        Dim ii As Integer
        Dim l_devicet As clsDeviceT
        l_devicet = Nothing

        If Not IsNothing(vDeviceT) Then
            For ii = 0 To vDeviceT.Length - 1
                If vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.vendorId = VendorId _
                    And vDeviceT(ii).IODD.ProfileBody.DeviceIdentity.deviceId = DeviceId _
                    And vDeviceT(ii).IODD.IOLCommNetProfile.IOLRevision = IOLRevision Then
                    l_devicet = vDeviceT(ii)
                    If Not l_devicet.complete Then
                        LoadDDComplete("D_" & ii.ToString())
                    End If
                    Dim l_Device As New clsDeviceType(l_devicet)

                    Return l_Device
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the general Event collection
    ''' </summary>
    ''' <value>All Events</value>
    ''' <remark> only defined in standard text
    ''' </remark>
    Public ReadOnly Property StdEventCollection() As clsDeviceType.clsEvent() Implements DeviceCatalogBLInterface.StdEventCollection
        Get
            ' The array itself is returned, so callers share the catalog's instance rather than a
            ' copy.
            Return vStdEventCollection
        End Get
    End Property

    ''' <summary>
    ''' Returns the general Error collection
    ''' </summary>
    ''' <value>All error types</value>
    ''' <remark> only defined in standard text 1.1
    ''' </remark>
    Public ReadOnly Property StdErrorCollection() As clsDeviceType.clsErrorType() Implements DeviceCatalogBLInterface.StdErrorCollection
        Get
            Return vStdErrorCollection
        End Get
    End Property

    Public Property Language() As clsText.e_Language Implements CatalogUIInterface.Language
        Get
            Return vLanguage
        End Get
        Set(ByVal value As clsText.e_Language)
            ' The new language affects later text lookups and the keys built by later sorts; the
            ' setter does not re-sort the catalog.
            vLanguage = value
        End Set
    End Property

#End Region 'Routine CatalogAccess
End Class
