' Loads IODD device description XML files into the public structures of this partial class.
' GetIODDType reads only the root element and its xmlns to classify a file. ReadIODD,
' ReadIODDCatalog and ReadIODDForImport share one sequence: existence check, CRC check through
' Checker, namespace and version fields, a partial-class reader for the body, then the Stamp
' element. ReadIODDLang appends a language to ExternalTextCollection.Language, and
' ReadIODDProcessDataUI fills the UserInterface process data references. No method here resets the
' shared fields, so each read overwrites or extends what earlier calls left.
Imports System.Xml
Imports System.Xml.XPath
Imports JalvoLix.clsIODD.eIODDType
Imports System.IO


Partial Public Class clsIODD

    ''' <summary>
    ''' Set by the three file readers after the CRC check passes, from modCommon.GetFile of the
    ''' given path.
    ''' </summary>
    Public IODDFilename As String
    ''' <summary>
    ''' Holds "1.0", "1.0.1" or an empty string for an unrecognised namespace. ReadIODD uses it to
    ''' decide whether to look for a ProcessDataUI companion file.
    ''' </summary>
    Public IODDVersion As String

    ''' <summary>
    ''' Only ReadIODDForCheck assigns this, through XmlGetAttribute with the "xmlns:" prefix.
    ''' </summary>
    Public xmlNameSpace As String
    Public xmlnsxsi As String
    Public xmlns As String
    ''' <summary>
    ''' These come from attributes of the IODevice root. ReadIODDForImport updates only xmlns and
    ''' leaves the other two as they were.
    ''' </summary>
    Public xsischemaLocation As String

    ''' <summary>
    ''' These structures are filled partly by readers in other parts of the class and partly by the
    ''' methods below.
    ''' </summary>
    Public DocumentInfo As s_DocumentInfo
    Public ProfileHeader As s_ProfileHeader
    Public ProfileBody As s_ProfileBody
    Public CommNetworkProfile As s_CommNetworkProfile
    Public ExternalTextCollection As s_ExternalTextCollection
    Public Stamp As s_Stamp

    ''' <summary>
    ''' Created once in the constructor. Every CRC check in this class goes through this instance.
    ''' </summary>
    Dim Checker As clsCRC

    Public Sub New()
        Checker = New clsCRC
    End Sub

    ''' <summary>
    ''' Reads the whole file, moves an XmlTextReader to the first element node and classifies the
    ''' file by that element's name. GetIODDType1 then sets the version from the namespace. Example:
    ''' a root ExternalTextDocument with the 2009 namespace yields type ExternalTextDocument,
    ''' version "1.0.1" and code ok.
    ''' </summary>
    Public Function GetIODDType(ByVal Filename As String) As sIODDType

        Dim sr As IO.TextReader
        Dim xmlReader As XmlReader
        Dim Text As String

        Try
            ' Dir returns an empty string when nothing matches. Either condition reports
            ' fileNotFound with type invalid.
            If Dir(Filename) = "" Or Filename = "" Then
                GetIODDType.ErrCode = clsErr.Code.fileNotFound
                GetIODDType.IODDType = eIODDType.invalid
                GetIODDType.Version = ""
                Exit Function
            End If

            ' Any exception while reading is also reported as fileNotFound, so callers cannot tell
            ' a missing file from an unreadable one.
            Text = My.Computer.FileSystem.ReadAllText(Filename)
        Catch
            GetIODDType.ErrCode = clsErr.Code.fileNotFound
            GetIODDType.IODDType = eIODDType.invalid
            GetIODDType.Version = ""
            Exit Function
        End Try

        sr = New System.IO.StringReader(Text)
        xmlReader = New XmlTextReader(sr)

        ' Skips the XML declaration, comments and whitespace until the first element. An exception
        ' from malformed XML becomes fileTypeError.
        Do
            Try
                xmlReader.Read()
            Catch
                GetIODDType.ErrCode = clsErr.Code.fileTypeError
                GetIODDType.IODDType = eIODDType.invalid
                GetIODDType.Version = ""
                Exit Function
            End Try

        Loop While xmlReader.NodeType <> System.Xml.XmlNodeType.Element

        ' The root element name both selects the type and serves as the path for the namespace
        ' lookup in GetIODDType1.
        Select Case xmlReader.Name
            Case "IODevice"
                GetIODDType = GetIODDType1(Text, xmlReader.Name, eIODDType.IODevice)
            Case "ExternalTextDocument"
                GetIODDType = GetIODDType1(Text, xmlReader.Name, eIODDType.ExternalTextDocument)
            Case "IODDStandardDefinitions"
                GetIODDType = GetIODDType1(Text, xmlReader.Name, eIODDType.StandardDefinitions)
            Case "IODDStandardUnitDefinitions"
                GetIODDType = GetIODDType1(Text, xmlReader.Name, eIODDType.StandardUnitDefinitions)
            Case Else
                ' Any other root element is treated as not an IODD file.
                GetIODDType.IODDType = eIODDType.invalid
                GetIODDType.ErrCode = clsErr.Code.fileTypeError
                GetIODDType.Version = ""
        End Select

        xmlReader.Close()
        sr.Close()
        Exit Function

    End Function

    ''' <summary>
    ''' Reads the root's xmlns and compares it case-insensitively against the two known namespaces.
    ''' An unknown namespace overrides the type passed in with invalid and sets fileTypeError.
    ''' </summary>
    Private Function GetIODDType1(ByRef sIODD As String, ByVal Path As String, ByVal IODDType As eIODDType) As sIODDType

        Dim sXmlns As String
        Dim sXmlnsTemp As String
        GetIODDType1.IODDType = IODDType
        GetIODDType1.ErrCode = clsErr.Code.ok

        sXmlns = xLib.XmlGetValue(sIODD, Path, "xmlns")
        sXmlnsTemp = LCase(sXmlns)

        Select Case sXmlnsTemp
            Case LCase("http://www.io-link.com/IODD/2008/03")
                GetIODDType1.Version = "1.0"
            Case LCase("http://www.io-link.com/IODD/2009/11")
                GetIODDType1.Version = "1.0.1"
            Case Else
                GetIODDType1.ErrCode = clsErr.Code.fileTypeError
                GetIODDType1.IODDType = eIODDType.invalid
                GetIODDType1.Version = ""
        End Select

    End Function

    ''' <summary>
    ''' Reads a device IODD in a fixed order: existence, CRC, namespace fields, body, optional
    ''' ProcessDataUI file, Stamp. Returning early on a CRC failure leaves every field unchanged.
    ''' </summary>
    Public Function ReadIODD(ByVal IODD_File As String) As clsErr.Code

        Dim Text As String
        Dim Path As String
        Dim ErrCode As clsErr.Code
        Dim AssociatedFiles() As s_AssociatedFiles = Nothing
        Dim PtD_File As String
        Dim crc As UInteger

        'prüfen, ob Datei existiert
        If Dir(IODD_File) = "" Or IODD_File = "" Then
            Return clsErr.Code.fileNotFound
        End If

        ' Any code other than ok is passed back to the caller as is.
        ErrCode = Checker.CheckCRC(IODD_File, crc)
        If ErrCode <> clsErr.Code.ok Then
            Return ErrCode
        End If

        IODDFilename = modCommon.GetFile(IODD_File)

        Text = My.Computer.FileSystem.ReadAllText(IODD_File)

        Path = "IODevice"
        xmlnsxsi = xLib.XmlGetValue(Text, Path, "xmlns:xsi")
        xmlns = xLib.XmlGetValue(Text, Path, "xmlns")

        ' Unlike GetIODDType, an unknown namespace does not stop the read. The version just stays
        ' empty.
        Select Case LCase(xmlns)
            Case LCase("http://www.io-link.com/IODD/2008/03")
                IODDVersion = "1.0"
            Case LCase("http://www.io-link.com/IODD/2009/11")
                IODDVersion = "1.0.1"
            Case Else
                IODDVersion = ""
        End Select

        xsischemaLocation = xLib.XmlGetValue(Text, Path, "xsi:schemaLocation")

        ' ReDim to -1 gives an empty array that is not Nothing for the body reader. The local
        ' array is discarded after the call.
        ReDim AssociatedFiles(-1)

        ReadIODDAsElement(Text, AssociatedFiles)

        If IODDVersion = "1.0.1" Then
            ' Drops the last four characters, which are taken to be the extension, and appends the
            ' suffix. Example: "Dev-IODD1.0.1.xml" becomes "Dev-IODD1.0.1-ProcessDataUI.xml". This
            ' lookup is only done for version 1.0.1.
            PtD_File = Mid(IODD_File, 1, IODD_File.Length - 4) & "-ProcessDataUI.xml"
            If Dir(PtD_File) <> "" Then
                ' A CRC of 0 makes ReadIODDProcessDataUI skip its check. Its result is ignored, so
                ' a failure here does not change ReadIODD's return value.
                If ReadIODDProcessDataUI(PtD_File, 0) = clsErr.Code.ok Then
                    'alles ok
                End If
            End If
        End If

        Path = "IODevice\Stamp"
        ' Val takes the leading numeric part of the attribute. A missing or non-numeric crc gives
        ' 0.
        Stamp.crc = Val(xLib.XmlGetValue(Text, Path, "crc"))

        Path = "IODevice\Stamp\Checker"
        Stamp.Checker.Name = xLib.XmlGetValue(Text, Path, "name")
        Stamp.Checker.version = xLib.XmlGetValue(Text, Path, "version")

        Return clsErr.Code.ok

    End Function

    ''' <summary>
    ''' Same sequence as ReadIODD, but the body goes through ReadIODDAsElementCatalog and no
    ''' ProcessDataUI file is looked for.
    ''' </summary>
    Public Function ReadIODDCatalog(ByVal IODD_File As String) As clsErr.Code

        Dim Text As String
        Dim Path As String
        Dim ErrCode As clsErr.Code
        Dim AssociatedFiles() As s_AssociatedFiles = Nothing
        Dim crc As UInteger

        'prüfen, ob Datei existiert
        If Dir(IODD_File) = "" Or IODD_File = "" Then
            Return clsErr.Code.fileNotFound
        End If

        ErrCode = Checker.CheckCRC(IODD_File, crc)
        If ErrCode <> clsErr.Code.ok Then
            Return ErrCode
        End If

        IODDFilename = modCommon.GetFile(IODD_File)

        Text = My.Computer.FileSystem.ReadAllText(IODD_File)

        Path = "IODevice"
        xmlnsxsi = xLib.XmlGetValue(Text, Path, "xmlns:xsi")
        xmlns = xLib.XmlGetValue(Text, Path, "xmlns")

        Select Case LCase(xmlns)
            Case LCase("http://www.io-link.com/IODD/2008/03")
                IODDVersion = "1.0"
            Case LCase("http://www.io-link.com/IODD/2009/11")
                IODDVersion = "1.0.1"
            Case Else
                IODDVersion = ""
        End Select

        xsischemaLocation = xLib.XmlGetValue(Text, Path, "xsi:schemaLocation")

        ReDim AssociatedFiles(-1)

        ReadIODDAsElementCatalog(Text, AssociatedFiles)

        Path = "IODevice\Stamp"
        Stamp.crc = Val(xLib.XmlGetValue(Text, Path, "crc"))

        Path = "IODevice\Stamp\Checker"
        Stamp.Checker.Name = xLib.XmlGetValue(Text, Path, "name")
        Stamp.Checker.version = xLib.XmlGetValue(Text, Path, "version")

        Return clsErr.Code.ok

    End Function

    ''' <summary>
    ''' Same sequence as ReadIODD with ReadIODDAsElementForImport. Only xmlns is refreshed, so
    ''' xmlnsxsi and xsischemaLocation keep the values from any earlier read.
    ''' </summary>
    Public Function ReadIODDForImport(ByVal IODD_File As String) As clsErr.Code

        Dim Text As String
        Dim Path As String
        Dim ErrCode As clsErr.Code
        Dim AssociatedFiles() As s_AssociatedFiles = Nothing
        Dim crc As UInteger

        'prüfen, ob Datei existiert
        If Dir(IODD_File) = "" Or IODD_File = "" Then
            Return clsErr.Code.fileNotFound
        End If

        ErrCode = Checker.CheckCRC(IODD_File, crc)
        If ErrCode <> clsErr.Code.ok Then
            Return ErrCode
        End If

        IODDFilename = modCommon.GetFile(IODD_File)

        Text = My.Computer.FileSystem.ReadAllText(IODD_File)

        Path = "IODevice"
        xmlns = xLib.XmlGetValue(Text, Path, "xmlns")

        Select Case LCase(xmlns)
            Case LCase("http://www.io-link.com/IODD/2008/03")
                IODDVersion = "1.0"
            Case LCase("http://www.io-link.com/IODD/2009/11")
                IODDVersion = "1.0.1"
            Case Else
                IODDVersion = ""
        End Select

        ReDim AssociatedFiles(-1)

        ReadIODDAsElementForImport(Text, AssociatedFiles)

        Path = "IODevice\Stamp"
        Stamp.crc = Val(xLib.XmlGetValue(Text, Path, "crc"))

        Path = "IODevice\Stamp\Checker"
        Stamp.Checker.Name = xLib.XmlGetValue(Text, Path, "name")
        Stamp.Checker.version = xLib.XmlGetValue(Text, Path, "version")

        Return clsErr.Code.ok

    End Function

    ''' <summary>
    ''' Loads a built-in device description from an embedded resource chosen by SPDU, so no file or
    ''' CRC check is involved. The version is fixed to "1.0.1". Stamp, IODDFilename and the
    ''' namespace fields are not touched.
    ''' </summary>
    Public Function ReadIODDGenericDevice(ByVal SPDU As Boolean) As clsErr.Code
        Dim Text As String
        Dim Path As String
        Dim AssociatedFiles() As s_AssociatedFiles = Nothing

        If SPDU Then
            Text = My.Resources.ELNERO_GenericDevice_SPDU_20000101_IODD1_0_1
        Else
            Text = My.Resources.ELNERO_GenericDevice_20000101_IODD1_0_1
        End If

        Path = "IODevice"
        IODDVersion = "1.0.1"

        ReDim AssociatedFiles(-1)
        ReadIODDAsElement(Text, AssociatedFiles)

        Return clsErr.Code.ok
    End Function

    ''' <summary>
    ''' Dispatches on GetIODDType, so the file is read once to classify it and again to parse it. No
    ''' CRC check is done here. AssociatedFiles is the caller's array, passed through to
    ''' ReadIODDAsElement. IODDVersion is not updated.
    ''' </summary>
    Public Function ReadIODDForCheck(ByVal IODD_File As String, ByRef AssociatedFiles() As s_AssociatedFiles) As clsErr.Code

        'prüfen, ob Datei existiert
        If Dir(IODD_File) = "" Or IODD_File = "" Then
            Return clsErr.Code.fileNotFound
        End If

        Select Case GetIODDType(IODD_File).IODDType
            Case eIODDType.IODevice
                Dim Text As String
                Dim Path As String

                Text = My.Computer.FileSystem.ReadAllText(IODD_File)

                Path = "IODevice"
                ' This is the only place that fills xmlNameSpace.
                xmlNameSpace = xLib.XmlGetAttribute(Text, Path, "xmlns:")
                xmlnsxsi = xLib.XmlGetValue(Text, Path, "xmlns:xsi")
                xmlns = xLib.XmlGetValue(Text, Path, "xmlns")
                xsischemaLocation = xLib.XmlGetValue(Text, Path, "xsi:schemaLocation")

                ReadIODDAsElement(Text, AssociatedFiles)

                Path = "IODevice\Stamp"
                ' CUInt throws OverflowException when Val yields a negative number or one above
                ' the UInteger range.
                Stamp.crc = CUInt(Val(xLib.XmlGetValue(Text, Path, "crc")))

                Path = "IODevice\Stamp\Checker"
                Stamp.Checker.Name = xLib.XmlGetValue(Text, Path, "name")
                Stamp.Checker.version = xLib.XmlGetValue(Text, Path, "version")

                Return clsErr.Code.ok

            Case eIODDType.StandardDefinitions
                Dim Text As String

                Text = My.Computer.FileSystem.ReadAllText(IODD_File)

                ' For standard definition files only the external text collection is read, under
                ' the file's own root element name.
                GetExternalTextDocument(Text, "IODDStandardDefinitions")

                Return clsErr.Code.ok

            Case eIODDType.StandardUnitDefinitions
                Dim Text As String

                Text = My.Computer.FileSystem.ReadAllText(IODD_File)

                GetExternalTextDocument(Text, "IODDStandardUnitDefinitions")

                Return clsErr.Code.ok
            ' ExternalTextDocument files also land here and get fileTypeError.
            Case Else
                Return clsErr.Code.fileTypeError
        End Select

    End Function

    ''' <summary>
    ''' Fills ExternalTextCollection.Language with PrimaryLanguage in slot 0 and each Language
    ''' element in the slot after it. Example: with two Language elements, XML Language(0) goes to
    ''' slot 1 and Language(1) to slot 2.
    ''' </summary>
    Private Sub GetExternalTextDocument(ByRef sIODD As String, ByVal ExTCpath As String)

        'ExternalTextCollection
        Dim Path As String
        Dim nInstances As Integer
        Dim i, j As Integer

        'lesen primaryLanguage 
        Path = ExTCpath & "\ExternalTextCollection\PrimaryLanguage"
        ' Trims or creates the array to exactly one entry, dropping any languages stored before.
        ReDim Preserve ExternalTextCollection.Language(0)
        ExternalTextCollection.Language(0).xmllang = xLib.XmlGetValue(sIODD, Path, "xml:lang")

        Path = ExTCpath & "\ExternalTextCollection\PrimaryLanguage\Text"
        nInstances = xLib.XmlGetNumberOfElements(sIODD, Path)

        ' Grows Text by one entry per element. With no Text elements the loop does not run and
        ' slot 0 keeps its previous texts.
        For i = 0 To nInstances - 1
            ReDim Preserve ExternalTextCollection.Language(0).Text(i)

            Path = ExTCpath & "\ExternalTextCollection\PrimaryLanguage\Text(" & i & ")"
            ExternalTextCollection.Language(0).Text(i).id = xLib.XmlGetValue(sIODD, Path, "id")
            ExternalTextCollection.Language(0).Text(i).value = xLib.XmlGetValue(sIODD, Path, "value")
        Next

        'lesen language 
        Path = ExTCpath & "\ExternalTextCollection\Language"
        nInstances = xLib.XmlGetNumberOfElements(sIODD, Path)

        ' Counting starts at 1 because slot 0 holds the primary language, so the XML index is i -
        ' 1.
        For i = 1 To nInstances
            ReDim Preserve ExternalTextCollection.Language(i)
            Path = ExTCpath & "\ExternalTextCollection\Language(" & i - 1 & ")"
            ExternalTextCollection.Language(i).xmllang = xLib.XmlGetValue(sIODD, Path, "xml:lang")

            Path = ExTCpath & "\ExternalTextCollection\Language(" & i - 1 & ")\Text"
            Dim nInstancesSub As Integer = xLib.XmlGetNumberOfElements(sIODD, Path)

            For j = 0 To nInstancesSub - 1
                ReDim Preserve ExternalTextCollection.Language(i).Text(j)

                Path = ExTCpath & "\ExternalTextCollection\Language(" & i - 1 & ")\Text(" & j & ")"
                ExternalTextCollection.Language(i).Text(j).id = xLib.XmlGetValue(sIODD, Path, "id")
                ExternalTextCollection.Language(i).Text(j).value = xLib.XmlGetValue(sIODD, Path, "value")
            Next
        Next


    End Sub

    ''' <summary>
    ''' Adds the texts of one language file as a new entry at the end of
    ''' ExternalTextCollection.Language. A CRC of 0 skips the check. The same file loaded twice
    ''' yields two entries with the same xml:lang, because existing languages are not checked.
    ''' </summary>
    Public Function ReadIODDLang(ByVal LangFile As String, ByVal CRC As UInteger) As clsErr.Code

        Dim Text As String
        Dim Path As String
        Dim ErrCode As clsErr.Code

        If CRC <> 0 Then
            ErrCode = Checker.CheckCRC(LangFile, CRC)
            If ErrCode <> clsErr.Code.ok Then
                Return ErrCode
            End If
        End If

        Text = My.Computer.FileSystem.ReadAllText(LangFile)

        Path = "ExternalTextDocument\Language"
        Dim att As String = xLib.XmlGetValue(Text, Path, "xml:lang")

        'wenn neue Sprache, dann ExternalTextCollection erweitern
        If IsNothing(ExternalTextCollection.Language) Then
            ' An empty array is created first so that the ReDim below yields exactly one entry, at
            ' index 0.
            ReDim ExternalTextCollection.Language(-1)
        End If
        ' Grows the array by one. Example: with 2 entries the new one is at index 2 and the length
        ' becomes 3.
        ReDim Preserve ExternalTextCollection.Language(ExternalTextCollection.Language.Length)

        With ExternalTextCollection.Language(ExternalTextCollection.Language.Length - 1)
            .xmllang = att

            'lese alle texte der neuen Sprache
            Path &= "\Text"
            Dim nInstances As Integer = xLib.XmlGetNumberOfElements(Text, Path)
            For i As Integer = 0 To nInstances - 1

                ' The new entry's Text array starts as Nothing, and ReDim Preserve creates it on
                ' the first pass.
                ReDim Preserve .Text(i)

                Path = "ExternalTextDocument\Language\Text(" & i & ")"

                .Text(i).id = xLib.XmlGetValue(Text, Path, "id")
                .Text(i).value = xLib.XmlGetValue(Text, Path, "value")
            Next

        End With

        Return clsErr.Code.ok

    End Function

    ''' <summary>
    ''' Only verifies the CRC of the language file. No text is read into ExternalTextCollection.
    ''' </summary>
    Public Function ReadIODDLangForImport(ByVal LangFile As String, ByVal CRC As UInteger) As clsErr.Code

        Dim ErrCode As clsErr.Code

        If CRC <> 0 Then
            ErrCode = Checker.CheckCRC(LangFile, CRC)
            If ErrCode <> clsErr.Code.ok Then
                Return ErrCode
            End If
        End If

        Return clsErr.Code.ok

    End Function

    ''' <summary>
    ''' Builds one ProcessDataRefCollection entry per ProcessDataRef element, each with at least one
    ''' ProcessDataRecordItemInfo entry. A CRC of 0 skips the check, which is how ReadIODD calls it.
    ''' </summary>
    Public Function ReadIODDProcessDataUI(ByVal PDUIFile As String, ByVal CRC As UInteger) As clsErr.Code
        Dim Text As String
        Dim Path As String
        Dim ErrCode As clsErr.Code

        If CRC <> 0 Then
            ErrCode = Checker.CheckCRC(PDUIFile, CRC)
            If ErrCode <> clsErr.Code.ok Then
                Return ErrCode
            End If
        End If

        Text = My.Computer.FileSystem.ReadAllText(PDUIFile)

        Path = "ProcessDataUI\ProcessDataRefCollection\ProcessDataRef"
        Dim nInstancesRef As Integer = xLib.XmlGetNumberOfElements(Text, Path)

        For i As Integer = 0 To nInstancesRef - 1
            ' The collection grows one entry at a time. With no ProcessDataRef elements it keeps
            ' whatever it held before.
            ReDim Preserve ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i)
            Dim strPath As String = Path & "(" & i & ")"

            'Mindestens 1x ProcessDataRef muss es geben
            ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataInOutId = xLib.XmlGetValue(Text, strPath, "ProcessDataInOutId")

            'Anzahl ProcessDataRecordItemInfo holen. Kann sein, dass leer
            Dim nInstancesRI As Integer = xLib.XmlGetNumberOfElements(Text, strPath & "\ProcessDataRecordItemInfo")

            ' With no record item children, the single ProcessDataInfo element is stored in slot 0
            ' with subindex 0. This way every reference still has one entry to read formatting
            ' from.
            If nInstancesRI = 0 Then
                'leer
                ReDim Preserve ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(0)
                ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(0).subindex = 0
                ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(0).displayFormat = xLib.XmlGetValue(Text, strPath & "\ProcessDataInfo", "displayFormat")
                ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(0).offset = xLib.XmlGetValue(Text, strPath & "\ProcessDataInfo", "offset")
                ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(0).gradient = xLib.XmlGetValue(Text, strPath & "\ProcessDataInfo", "gradient")
                ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(0).unitCode = xLib.XmlGetValue(Text, strPath & "\ProcessDataInfo", "unitCode")
            Else
                For j As Integer = 0 To nInstancesRI - 1
                    ReDim Preserve ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(j)
                    ' CByte throws when subindex is missing or non-numeric, or when it lies
                    ' outside 0 to 255. The other attributes are stored as read.
                    ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(j).subindex = CByte(xLib.XmlGetValue(Text, strPath & "\ProcessDataRecordItemInfo(" & j & ")", "subindex"))
                    ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(j).displayFormat = xLib.XmlGetValue(Text, strPath & "\ProcessDataRecordItemInfo(" & j & ")", "displayFormat")
                    ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(j).offset = xLib.XmlGetValue(Text, strPath & "\ProcessDataRecordItemInfo(" & j & ")", "offset")
                    ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(j).gradient = xLib.XmlGetValue(Text, strPath & "\ProcessDataRecordItemInfo(" & j & ")", "gradient")
                    ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).ProcessDataRecordItemInfo(j).unitCode = xLib.XmlGetValue(Text, strPath & "\ProcessDataRecordItemInfo(" & j & ")", "unitCode")
                Next
            End If

        Next

        ' Returns ok however many elements were found, including none.
        Return clsErr.Code.ok
    End Function

End Class
