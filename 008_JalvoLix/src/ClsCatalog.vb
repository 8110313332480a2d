' Holds the tool's device catalog in memory as one array of device entries per bus system, each
' carrying a CatalogInfo record, and keeps it in an XML catalog file under the application's
' Devices folder. LoadCatalogData parses that file through xLib path strings, LoadCatalogTreeView
' sorts the arrays and builds a vendor/family/device tree, and WriteCatalog serializes everything
' back. ActuateCatalog brings the IO-Link entries in line with the IODD files in Devices\IO-Link.
' Import_IODD and DeleteElement change those files and then the catalog, closing an edited project
' first and reopening it afterwards.
Imports System.Xml

Public Class ClsCatalog


    ' The catalog's own namespaces, also written when no catalog file was there to read them from.
    Public xmlnsxsi As String = "http://www.w3.org/2001/XMLSchema-instance"
    Public xmlns As String = "urn:IO-Link-Device-Tool:Catalog"
    Public xsischemaLocation As String = "urn:IO-Link-Device-Tool:Catalog IO-Link Device Tool Catalog.xsd"

    Public DocumentInfo As New s_DocumentInfo
    Class s_DocumentInfo
        Public version As String = ""
        Public releaseDate As Date = GetDateAndTimeFromString("1.1.2000")
        Public copyright As String = ""
    End Class

    ''' <summary>
    ''' One array per bus system. LoadCatalogData resets each one to an empty array before filling
    ''' it, so after a successful load they are empty rather than Nothing when a section has no
    ''' elements.
    ''' </summary>
    Public PC_Interfaces() As s_Device
    Public DP_Devices() As s_Device
    Public PN_Devices() As s_Device
    Public IOL_Devices() As s_Device

    Public PC_Menus() As s_menu
    Public DP_Menus() As s_menu
    Public PN_Menus() As s_menu
    Public IOL_Menus() As s_menu
    Class s_menu
        Public DeviceName As String = ""
        Public Path() As String
    End Class

    ''' <summary>
    ''' Name is the key for lookups and tree nodes. The Get* methods match DP entries on "DP_" &amp;
    ''' DeviceID and PN entries on "PN_" &amp; VendorID &amp; "_" &amp; DeviceID. IO-Link entries
    ''' are named "IOL_" &amp; vendorId &amp; "_" &amp; deviceId &amp; "_" &amp; productId, one
    ''' entry per device variant.
    ''' </summary>
    Class s_Device
        Public Name As String = ""
        Public CatalogInfo As New s_CatalogInfo
        Public Instances() As s_Instance
    End Class

    ''' <summary>
    ''' ID and Text are written as attributes of an Instance element, and IOD_Instance writes its
    ''' own content inside it; ActuateCatalogIOL drops all instances of an entry when its IODD file
    ''' time changes.
    ''' </summary>
    Class s_Instance
        Public ID As Integer = 0
        Public Text As String = ""
        Public IOD_Instance As New clsDevice
    End Class

    ''' <summary>
    ''' IODD holds a bare file name inside the Devices\IO-Link folder; DateOfIODD is that file's
    ''' last write time when the entry was made, compared with the file on disk to detect changes.
    ''' </summary>
    Class s_IODD_File
        Public IODD As String = ""
        Public DateOfIODD As Date = GetDateAndTimeFromString("1.1.2000")
    End Class

    ''' <summary>
    ''' Plain fields map one-to-one onto attributes of the CatalogInfo element. The four text
    ''' properties resolve stored text IDs against the entry's own ExternalTextCollection, where
    ''' Language(0) is the primary language and later slots hold further languages. LoadAsElement
    ''' and WriteAsElement read and write the same layout; LoadFromDevice fills it from a parsed
    ''' IODD instead.
    ''' </summary>
    Class s_CatalogInfo
        Public VendorId As String
        Public VendorName As String
        Public VendorLogo As String
        Public DeviceId As String
        Public ProductId As String
        Public ModulIdMask As String
        Public deviceIcon As String
        Public deviceSymbol As String
        Public GSD As String
        Public Bitmap As String
        Public DateOfGSD As Date
        Public IODD_Files() As s_IODD_File
        ''' <summary>
        ''' Held as numbers: LoadAsElement parses them with Val, so a missing or non-numeric
        ''' attribute becomes 0, and LoadFromDevice sets all four to 0.
        ''' </summary>
        Public SupportsPN As Integer
        Public SupportsDP As Integer
        Public SupportsIOL As Integer
        Public SupportsLBS As Integer

        ''' <summary>
        ''' Only these IDs are stored as attributes; the visible strings live in
        ''' ExternalTextCollection under these IDs, one Text per language.
        ''' </summary>
        Private DeviceFamilyTid As String
        Private ProductNameTid As String
        Private ProductTextTid As String
        Private VendorTextTid As String
        Private ExternalTextCollection As clsIODD.s_ExternalTextCollection = New clsIODD.s_ExternalTextCollection
        ''' <summary>
        ''' Used only for its GetInternationalText and SetInternationalText helpers, which work on
        ''' the collection passed in.
        ''' </summary>
        Private IOD As New clsIODD
        Public Property DeviceFamily() As String
            Get
                DeviceFamily = IOD.GetInternationalText(DeviceFamilyTid, ExternalTextCollection)
            End Get
            Set(ByVal value As String)
                IOD.SetInternationalText(DeviceFamilyTid, value, ExternalTextCollection)
            End Set
        End Property
        ''' <summary>
        ''' Unlike the other three properties, an empty ID returns "" without a lookup. Setting a
        ''' name on an entry that has no ID first creates one as "TID_" plus StrToName of the value,
        ''' so the text has a key before it is stored.
        ''' </summary>
        Public Property ProductName() As String
            Get
                If ProductNameTid = "" Then
                    ProductName = ""
                Else
                    ProductName = IOD.GetInternationalText(ProductNameTid, ExternalTextCollection)
                End If
            End Get
            Set(ByVal value As String)
                If ProductNameTid = "" Then ProductNameTid = "TID_" & StrToName(value)
                IOD.SetInternationalText(ProductNameTid, value, ExternalTextCollection)
            End Set
        End Property
        Public Property ProductText() As String
            Get
                ProductText = IOD.GetInternationalText(ProductTextTid, ExternalTextCollection)
            End Get
            Set(ByVal value As String)
                IOD.SetInternationalText(ProductTextTid, value, ExternalTextCollection)
            End Set
        End Property
        Public Property VendorText() As String
            Get
                VendorText = IOD.GetInternationalText(VendorTextTid, ExternalTextCollection)
            End Get
            Set(ByVal value As String)
                IOD.SetInternationalText(VendorTextTid, value, ExternalTextCollection)
            End Set
        End Property

        Public Icon_sel As String
        Public Icon_nsel As String

        ''' <summary>
        ''' Reads one CatalogInfo element, located by Path such as
        ''' "Catalog\IOL_Devices\IOL_Device(0)\CatalogInfo", out of the whole catalog text.
        ''' Attributes go straight into fields, IODD_File children into IODD_Files, and the
        ''' ExternalTextCollection children into the entry's text collection.
        ''' </summary>
        Function LoadAsElement(ByRef sCTG As String, ByVal Path As String) As Boolean
            VendorId = xLib.XmlGetValue(sCTG, Path, "VendorId")
            VendorName = xLib.XmlGetValue(sCTG, Path, "VendorName")
            DeviceId = xLib.XmlGetValue(sCTG, Path, "DeviceId")
            ProductId = xLib.XmlGetValue(sCTG, Path, "ProductId")
            ModulIdMask = xLib.XmlGetValue(sCTG, Path, "ModulIdMask")
            VendorLogo = xLib.XmlGetValue(sCTG, Path, "VendorLogo")
            deviceIcon = xLib.XmlGetValue(sCTG, Path, "deviceIcon")
            deviceSymbol = xLib.XmlGetValue(sCTG, Path, "deviceSymbol")
            GSD = xLib.XmlGetValue(sCTG, Path, "GSD")
            Bitmap = xLib.XmlGetValue(sCTG, Path, "Bitmap")
            ' An empty DateOfGSD falls back to the fixed 1.1.2000 date instead of being parsed.
            Dim sDate As String = xLib.XmlGetValue(sCTG, Path, "DateOfGSD")
            If sDate = "" Then
                DateOfGSD = GetDateAndTimeFromString("1.1.2000")
            Else
                DateOfGSD = GetDateAndTimeFromString(sDate)
            End If
            DeviceFamilyTid = xLib.XmlGetValue(sCTG, Path, "DeviceFamilyTid")
            ProductNameTid = xLib.XmlGetValue(sCTG, Path, "ProductNameTid")
            ProductTextTid = xLib.XmlGetValue(sCTG, Path, "ProductTextTid")
            VendorTextTid = xLib.XmlGetValue(sCTG, Path, "VendorTextTid")
            Icon_sel = xLib.XmlGetValue(sCTG, Path, "Icon_sel")
            Icon_nsel = xLib.XmlGetValue(sCTG, Path, "Icon_nsel")
            ' Val reads the leading number, so "1" gives 1 and an empty attribute gives 0.
            SupportsDP = Val(xLib.XmlGetValue(sCTG, Path, "SupportsDP"))
            SupportsIOL = Val(xLib.XmlGetValue(sCTG, Path, "SupportsIOL"))
            SupportsLBS = Val(xLib.XmlGetValue(sCTG, Path, "SupportsLBS"))
            SupportsPN = Val(xLib.XmlGetValue(sCTG, Path, "SupportsPN"))

            Dim Num As Integer
            Dim Ret As Boolean
            ' Indexed elements are addressed by appending "(i)" to the element name; the unindexed
            ' path is used only to count them.
            Dim Pfad As String = Path & "\IODD_Files\IODD_File"
            Num = xLib.XmlGetNumberOfElements(sCTG, Pfad)
            ' Reset to an empty array, so an element without IODD_File children leaves Length 0
            ' rather than Nothing or old files; it then grows by one slot per child.
            ReDim IODD_Files(-1)
            Dim i As Integer
            For i = 0 To Num - 1
                ReDim Preserve IODD_Files(i)
                IODD_Files(i) = New s_IODD_File
                Pfad = Path & "\IODD_Files\IODD_File(" & CStr(i) & ")"
                IODD_Files(i).IODD = xLib.XmlGetValue(sCTG, Pfad, "IODD")
                Dim sDate1 As String = xLib.XmlGetValue(sCTG, Pfad, "DateOfIODD")
                IODD_Files(i).DateOfIODD = GetDateAndTimeFromString(sDate1)
            Next i


            ' Texts are read only when the primary language has a non-empty xml:lang. Without it,
            ' nothing from this ExternalTextCollection is loaded, including the further Language
            ' elements.
            Pfad = Path & "\ExternalTextCollection\PrimaryLanguage"
            Dim lang As String = xLib.XmlGetValue(sCTG, Pfad, "xml:lang")
            If lang <> "" Then
                ReDim ExternalTextCollection.Language(0)
                ExternalTextCollection.Language(0).xmllang = lang

                Dim i1 As Integer
                Dim Pfad0, Pfad1 As String
                Pfad0 = Pfad & "\Text"
                Num = xLib.XmlGetNumberOfElements(sCTG, Pfad0)
                ' Language(0).Text starts empty for the same reason as IODD_Files above.
                ReDim Preserve ExternalTextCollection.Language(0).Text(-1)
                For i1 = 0 To Num - 1
                    ReDim Preserve ExternalTextCollection.Language(0).Text(i1)
                    Pfad1 = Pfad0 & "(" & CStr(i1) & ")"
                    ExternalTextCollection.Language(0).Text(i1).id = xLib.XmlGetValue(sCTG, Pfad1, "id")
                    ExternalTextCollection.Language(0).Text(i1).value = xLib.XmlGetValue(sCTG, Pfad1, "value")
                Next i1

                Pfad = Path & "\ExternalTextCollection\Language"
                Num = xLib.XmlGetNumberOfElements(sCTG, Pfad)
                ' The Language element at 0-based position i-1 lands in slot i because slot 0
                ' holds the primary language; with two Language elements the slots end up 0, 1 and
                ' 2.
                For i = 1 To Num
                    ReDim Preserve ExternalTextCollection.Language(i)
                    Dim i2 As Integer
                    Dim Pfad2 As String
                    Dim Pfad3 As Object
                    Pfad0 = Pfad & "(" & CStr(i - 1) & ")"
                    ExternalTextCollection.Language(i).xmllang = xLib.XmlGetValue(sCTG, Pfad0, "xml:lang")

                    Pfad2 = Pfad0 & "\Text"
                    Dim Num1 As Integer
                    Num1 = xLib.XmlGetNumberOfElements(sCTG, Pfad2)
                    For i2 = 0 To Num1 - 1
                        ReDim Preserve ExternalTextCollection.Language(i).Text(i2)
                        Pfad3 = Pfad2 & "(" & CStr(i2) & ")"
                        ExternalTextCollection.Language(i).Text(i2).id = xLib.XmlGetValue(sCTG, Pfad3, "id")
                        ExternalTextCollection.Language(i).Text(i2).value = xLib.XmlGetValue(sCTG, Pfad3, "value")
                    Next i2

                Next i
            End If

            Return Ret
        End Function

        ''' <summary>
        ''' Writes the entry as a CatalogInfo element in the shape LoadAsElement reads. That is the
        ''' identity and flag attributes, an IODD_Files list, then an ExternalTextCollection with a
        ''' PrimaryLanguage element for Language(0) and a Language element for each further slot.
        ''' The caller has already opened the parent device element and closes it afterwards.
        ''' </summary>
        Sub WriteAsElement(ByRef XMLobj As XmlTextWriter)
            With XMLobj
                .WriteStartElement("CatalogInfo")
                .WriteAttributeString("VendorId", VendorId)
                .WriteAttributeString("VendorName", VendorName)
                .WriteAttributeString("DeviceId", DeviceId)
                .WriteAttributeString("ProductId", ProductId)
                ' From here on, string attributes are left out when their field is Nothing; the
                ' four identity attributes above are always written.
                If Not IsNothing(ModulIdMask) Then .WriteAttributeString("ModulIdMask", ModulIdMask)
                If Not IsNothing(VendorLogo) Then .WriteAttributeString("VendorLogo", VendorLogo)
                If Not IsNothing(deviceIcon) Then .WriteAttributeString("deviceIcon", deviceIcon)
                If Not IsNothing(deviceSymbol) Then .WriteAttributeString("deviceSymbol", deviceSymbol)
                If Not IsNothing(GSD) Then .WriteAttributeString("GSD", GSD)
                If Not IsNothing(Bitmap) Then .WriteAttributeString("Bitmap", Bitmap)
                ' Dates are turned into text with CStr, so the format follows the current culture;
                ' they are read back through GetDateAndTimeFromString.
                If Not IsNothing(DateOfGSD) Then .WriteAttributeString("DateOfGSD", CStr(DateOfGSD))
                If Not IsNothing(SupportsDP) Then .WriteAttributeString("SupportsDP", CStr(SupportsDP))
                If Not IsNothing(SupportsPN) Then .WriteAttributeString("SupportsPN", CStr(SupportsPN))
                If Not IsNothing(SupportsIOL) Then .WriteAttributeString("SupportsIOL", CStr(SupportsIOL))
                If Not IsNothing(SupportsLBS) Then .WriteAttributeString("SupportsLBS", CStr(SupportsLBS))
                .WriteAttributeString("DeviceFamilyTid", DeviceFamilyTid)
                .WriteAttributeString("ProductNameTid", ProductNameTid)
                .WriteAttributeString("ProductTextTid", ProductTextTid)
                .WriteAttributeString("VendorTextTid", VendorTextTid)
                .WriteAttributeString("Icon_sel", Icon_sel)
                .WriteAttributeString("Icon_nsel", Icon_nsel)

                If Not IsNothing(IODD_Files) Then
                    .WriteStartElement("IODD_Files")
                    Dim F As s_IODD_File
                    For Each F In IODD_Files
                        .WriteStartElement("IODD_File")
                        .WriteAttributeString("IODD", F.IODD)
                        .WriteAttributeString("DateOfIODD", CStr(F.DateOfIODD))
                        .WriteEndElement()
                    Next F
                    .WriteEndElement()
                End If

                Dim ii As Integer

                .WriteStartElement("ExternalTextCollection")

                ' Languages are written only when the collection has a Language array; the
                ' ExternalTextCollection element itself is always written, possibly empty.
                If Not IsNothing(ExternalTextCollection.Language) Then
                    .WriteStartElement("PrimaryLanguage")
                    .WriteAttributeString("xml:lang", ExternalTextCollection.Language(0).xmllang)
                    For ii = 0 To ExternalTextCollection.Language(0).Text.Length - 1
                        .WriteStartElement("Text")
                        .WriteAttributeString("id", ExternalTextCollection.Language(0).Text(ii).id)
                        .WriteAttributeString("value", ExternalTextCollection.Language(0).Text(ii).value)
                        .WriteEndElement()
                    Next ii
                    .WriteEndElement()
                End If


                If Not IsNothing(ExternalTextCollection.Language) Then
                    Dim i As Integer
                    ' Starts at 1 because slot 0 was already written as PrimaryLanguage.
                    For i = 1 To ExternalTextCollection.Language.Length - 1
                        .WriteStartElement("Language")
                        .WriteAttributeString("xml:lang", ExternalTextCollection.Language(i).xmllang)
                        For ii = 0 To ExternalTextCollection.Language(i).Text.Length - 1
                            .WriteStartElement("Text")
                            .WriteAttributeString("id", ExternalTextCollection.Language(i).Text(ii).id)
                            .WriteAttributeString("value", ExternalTextCollection.Language(i).Text(ii).value)
                            .WriteEndElement()
                        Next ii
                        .WriteEndElement()
                    Next i
                End If

                .WriteEndElement() 'ExternalTextCollection
                .WriteEndElement() 'CatalogInfo
            End With
        End Sub

        ''' <summary>
        ''' Fills the record from a parsed IODD for one device variant. Identity comes from
        ''' DeviceIdentity and product data from DeviceVariantCollection(VariantIndex), and the
        ''' texts for the four text IDs are copied into this entry's own collection. Datei is the
        ''' main IODD file, whose name and last write time become IODD_Files(0).
        ''' </summary>
        Public Sub LoadFromDevice(ByRef IOD As clsDevice, ByVal VariantIndex As Integer, ByVal Datei As System.IO.FileInfo)
            With Me
                .VendorId = CStr(IOD.DeviceIdentity.vendorId)
                .VendorName = IOD.DeviceIdentity.vendorName
                .DeviceId = CStr(IOD.DeviceIdentity.deviceId)
                .VendorLogo = IOD.DeviceIdentity.VendorLogo
                .ProductId = IOD.DeviceIdentity.DeviceVariantCollection(VariantIndex).productId
                .deviceIcon = IOD.DeviceIdentity.DeviceVariantCollection(VariantIndex).deviceIcon
                .deviceSymbol = IOD.DeviceIdentity.DeviceVariantCollection(VariantIndex).deviceSymbol
                ' Each ID is stored before GetTextsFromDevice copies its translations, so the
                ' stored ID and the copied texts belong together.
                .VendorTextTid = IOD.DeviceIdentity.VendorText.textId
                GetTextsFromDevice(.VendorTextTid, IOD)
                .DeviceFamilyTid = IOD.DeviceIdentity.DeviceFamily.textId
                GetTextsFromDevice(.DeviceFamilyTid, IOD)
                .ProductNameTid = IOD.DeviceIdentity.DeviceVariantCollection(VariantIndex).ProductName.textId
                GetTextsFromDevice(.ProductNameTid, IOD)
                .ProductTextTid = IOD.DeviceIdentity.DeviceVariantCollection(VariantIndex).ProductText.textId
                GetTextsFromDevice(.ProductTextTid, IOD)

                ' One slot for the main file plus one per language file: with two language files
                ' the array gets three entries, and language file k goes to slot k+1.
                ReDim IODD_Files(IOD.LanguageFiles.Length)
                IODD_Files(0) = New s_IODD_File
                IODD_Files(0).IODD = Datei.Name
                IODD_Files(0).DateOfIODD = Datei.LastWriteTime
                Dim i As Integer
                For i = 1 To IODD_Files.Length - 1
                    IODD_Files(i) = New s_IODD_File
                    IODD_Files(i).IODD = IOD.LanguageFiles(i - 1).Name
                    IODD_Files(i).DateOfIODD = IOD.LanguageFiles(i - 1).LastWriteTime
                Next i

                ' Fixed image keys shared by every IO-Link entry; LoadCatalogTreeView passes them
                ' as the node's normal and selected image.
                Icon_nsel = "IOL"
                Icon_sel = "IOLsel"
                GSD = ""
                Bitmap = ""
                DateOfGSD = GetDateAndTimeFromString("1.1.2000")
                ModulIdMask = ""
                ' The string "0" converts to 0 in the Integer fields.
                SupportsDP = "0"
                SupportsIOL = "0"
                SupportsLBS = "0"
                SupportsPN = "0"

            End With
        End Sub

        ''' <summary>
        ''' Copies every translation of one text ID from the device's text collection into this
        ''' entry's collection, merging by language. When the entry has no texts yet, the first
        ''' language found becomes Language(0), the primary one; later matches go to the slot with
        ''' the same xml:lang or to a new slot. Example: a device with texts for TID in en and de,
        ''' on an empty entry, yields Language(0)=en and Language(1)=de, each with one Text.
        ''' </summary>
        Private Sub GetTextsFromDevice(ByVal TID As String, ByRef IOD As clsDevice)
            With Me
                Dim Lng As clsIODD.s_Language
                Dim Txt As clsIODD.s_Text
                Dim i As Integer
                Dim Found As Boolean

                For Each Lng In IOD.ExternalTextCollection.Language
                    Found = False
                    ' Found, not Txt, decides whether this language holds the ID; Txt is read only
                    ' when Found is True.
                    Txt = Nothing
                    If Not IsNothing(Lng.Text) Then
                        For Each Txt In Lng.Text
                            If TID = Txt.id Then
                                Found = True
                                Exit For
                            End If
                        Next Txt
                    End If
                    If Found Then
                        If IsNothing(.ExternalTextCollection.Language) Then
                            ReDim ExternalTextCollection.Language(0)
                            .ExternalTextCollection.Language(0).xmllang = Lng.xmllang
                            ReDim .ExternalTextCollection.Language(0).Text(0)
                            .ExternalTextCollection.Language(0).Text(0).id = TID
                            .ExternalTextCollection.Language(0).Text(0).value = Txt.value
                        Else
                            ' Found is reused here to mean the language already has a slot; i
                            ' keeps that slot's index after Exit For.
                            Found = False
                            For i = 0 To .ExternalTextCollection.Language.Length - 1
                                If .ExternalTextCollection.Language(i).xmllang = Lng.xmllang Then
                                    Found = True
                                    Exit For
                                End If
                            Next i
                            If Found Then
                                Dim UB As Integer
                                ' The current Length is the next free index, so Preserve grows the
                                ' Text array by exactly one.
                                UB = .ExternalTextCollection.Language(i).Text.Length
                                ReDim Preserve .ExternalTextCollection.Language(i).Text(UB)
                                .ExternalTextCollection.Language(i).Text(UB).id = TID
                                .ExternalTextCollection.Language(i).Text(UB).value = Txt.value
                            Else
                                Dim UB As Integer
                                UB = .ExternalTextCollection.Language.Length
                                ReDim Preserve .ExternalTextCollection.Language(UB)
                                .ExternalTextCollection.Language(UB).xmllang = Lng.xmllang
                                ReDim .ExternalTextCollection.Language(UB).Text(0)
                                .ExternalTextCollection.Language(UB).Text(0).id = TID
                                .ExternalTextCollection.Language(UB).Text(0).value = Txt.value
                            End If
                        End If
                    End If
                Next Lng
            End With
        End Sub


    End Class

    ''' <summary>
    ''' Order matters: the tree is built from the arrays, so the file is read first; if the file is
    ''' missing, the tree shows whatever the arrays already held.
    ''' </summary>
    Sub Init(ByVal TV As TreeView)
        LoadCatalogData()
        LoadCatalogTreeView(TV)
    End Sub

    ''' <summary>
    ''' Reads the whole catalog file into one string and pulls every value out of it through xLib
    ''' path queries. In these paths "\" separates element names and "(n)" selects the n-th of
    ''' several equal elements. Returns False and changes nothing when the file does not exist, so
    ''' the namespace defaults stay; otherwise returns True whatever the entries contained.
    ''' </summary>
    Public Function LoadCatalogData() As Boolean
        Dim CtgPath As String = My.Application.Info.DirectoryPath & "\Devices\IO-Link Device Tool Catalog.xml"
        If Dir(CtgPath) = "" Then Return False

        Dim sCTG, Path As String

        sCTG = My.Computer.FileSystem.ReadAllText(CtgPath)

#Region "Catalog"
        Path = "Catalog"
        xmlnsxsi = xLib.XmlGetValue(sCTG, Path, "xmlns:xsi")
        xmlns = xLib.XmlGetValue(sCTG, Path, "xmlns")
        xsischemaLocation = xLib.XmlGetValue(sCTG, Path, "xsi:schemaLocation")

#End Region

#Region "Catalog\DocumentInfo"
        ' A fresh DocumentInfo keeps values from an earlier load from surviving a missing
        ' attribute.
        DocumentInfo = New s_DocumentInfo
        Path = "Catalog\DocumentInfo"
        With DocumentInfo
            .version = xLib.XmlGetValue(sCTG, Path, "version")
            Dim sDate As String = xLib.XmlGetValue(sCTG, Path, "releaseDate")
            ' A missing releaseDate falls back to the same fixed date used as the field default.
            If sDate <> "" Then
                .releaseDate = GetDateAndTimeFromString(sDate)
            Else
                .releaseDate = GetDateAndTimeFromString("1.1.2000")
            End If
            .copyright = xLib.XmlGetValue(sCTG, Path, "copyright")
        End With

#End Region

#Region "Catalog\PC_Interfaces\PC_Interface"
        Path = "Catalog\PC_Interfaces\PC_Interface"
        Dim Num As Integer
        Num = xLib.XmlGetNumberOfElements(sCTG, Path)
        ' Emptied first and grown one slot per element, so a section absent from the file leaves
        ' an empty array rather than old entries; the three sections below repeat this pattern.
        ReDim PC_Interfaces(-1)
        Dim cnt As Integer
        For cnt = 0 To Num - 1
            ReDim Preserve PC_Interfaces(cnt)
            PC_Interfaces(cnt) = New s_Device
            With PC_Interfaces(cnt)
                Path = "Catalog\PC_Interfaces\PC_Interface(" & CStr(cnt) & ")"
                LoadCatalogDataDevice(sCTG, Path, PC_Interfaces(cnt))
            End With
        Next cnt
#End Region

#Region "Catalog\DP_Devices\DP_Device"
        Path = "Catalog\DP_Devices\DP_Device"
        Num = xLib.XmlGetNumberOfElements(sCTG, Path)
        ReDim DP_Devices(-1)
        For cnt = 0 To Num - 1
            ReDim Preserve DP_Devices(cnt)
            DP_Devices(cnt) = New s_Device
            With DP_Devices(cnt)
                Path = "Catalog\DP_Devices\DP_Device(" & CStr(cnt) & ")"
                LoadCatalogDataDevice(sCTG, Path, DP_Devices(cnt))
            End With
        Next cnt
#End Region

#Region "Catalog\PN_Devices\PN_Device"
        Path = "Catalog\PN_Devices\PN_Device"
        Num = xLib.XmlGetNumberOfElements(sCTG, Path)
        ReDim PN_Devices(-1)
        For cnt = 0 To Num - 1
            ReDim Preserve PN_Devices(cnt)
            PN_Devices(cnt) = New s_Device
            With PN_Devices(cnt)
                Path = "Catalog\PN_Devices\PN_Device(" & CStr(cnt) & ")"
                LoadCatalogDataDevice(sCTG, Path, PN_Devices(cnt))
            End With
        Next cnt
#End Region

#Region "Catalog\IOL_Devices\IOL_Device"
        Path = "Catalog\IOL_Devices\IOL_Device"
        Num = xLib.XmlGetNumberOfElements(sCTG, Path)
        ReDim IOL_Devices(-1)
        For cnt = 0 To Num - 1
            ReDim Preserve IOL_Devices(cnt)
            IOL_Devices(cnt) = New s_Device
            With IOL_Devices(cnt)
                Path = "Catalog\IOL_Devices\IOL_Device(" & CStr(cnt) & ")"
                LoadCatalogDataDevice(sCTG, Path, IOL_Devices(cnt))
            End With
        Next cnt
#End Region

        Return True

    End Function

    ''' <summary>
    ''' Reads the device's Name attribute and its nested CatalogInfo element. A new s_CatalogInfo is
    ''' created so that texts and file lists of an earlier object are not merged into the loaded
    ''' one.
    ''' </summary>
    Private Function LoadCatalogDataDevice(ByRef sCTG As String, ByVal Path As String, ByRef dev As s_Device) As Boolean
        dev.Name = xLib.XmlGetValue(sCTG, Path, "Name")
        dev.CatalogInfo = New s_CatalogInfo
        Return dev.CatalogInfo.LoadAsElement(sCTG, Path & "\CatalogInfo")
    End Function

    ''' <summary>
    ''' Rebuilds the whole tree from scratch after sorting the arrays by vendor and product name.
    ''' Only two top nodes are created: PC interfaces, skipped when TCI is True, and IO-Link
    ''' devices. The DP and PN arrays get no tree nodes. Every call clears the tree first, so
    ''' ActuateCatalogIOL can call it repeatedly.
    ''' </summary>
    Private Sub LoadCatalogTreeView(ByVal TV As TreeView)
        SortCatalog()
        TV.Nodes.Clear()
        If Not TCI Then
            TV.Nodes.Add("PC_Interfaces", "PC-Interfaces", "CATALOG", "CATALOG")
            LoadCatalogTreeView1(TV, Ctg.PC_Interfaces, "PC_Interfaces")
        End If
        TV.Nodes.Add("IOL_Devices", "IO-Link-Devices", "CATALOG", "CATALOG")
        LoadCatalogTreeView1(TV, Ctg.IOL_Devices, "IOL_Devices")
        ' Scrolls to the first top node, which is PC-Interfaces when it was added and
        ' IO-Link-Devices otherwise.
        TV.TopNode = TV.Nodes(0)
    End Sub


    ''' <summary>
    ''' Adds each device of one array below the top node keyed Top, creating missing grouping nodes
    ''' on the way. These are a single "CAT_Vendor" node and one node per vendor keyed "CAT_" &amp;
    ''' VendorId, or "CAT_unknown" when the vendor name is "unknown". For IO-Link there is also a
    ''' device-family node. The device itself becomes a leaf keyed by its Name. Nodes(key) gives
    ''' Nothing for an absent key, so each grouping node is created once and then reused.
    ''' </summary>
    Private Sub LoadCatalogTreeView1(ByVal TV As TreeView, ByRef dev() As s_Device, ByVal Top As String)
        If IsNothing(dev) Then Exit Sub

        Dim d As s_Device
        Dim Node As TreeNode

        Dim VendorKey, VendorName As String
        Dim ngTop As String
        Dim ngTopped As TreeNode

        For Each d In dev
            Node = TV.Nodes(Top)
#Region "Add Vendor node if not exist"
            VendorKey = "CAT_Vendor"
            Node = TV.Nodes(Top).Nodes(VendorKey)
            If IsNothing(Node) Then TV.Nodes(Top).Nodes.Add(VendorKey, msg("Vendor"), "CATALOG", "CATALOG")
#End Region

            Node = TV.Nodes(Top).Nodes(VendorKey)

#Region "Add Vendor subnode if not exist"
            VendorName = ""
            ' Grouping is by VendorId, so the node text is the VendorName of the first device seen
            ' with that ID.
            If d.CatalogInfo.VendorName = "unknown" Then
                VendorName = "CAT_unknown"
            Else
                VendorName = "CAT_" & d.CatalogInfo.VendorId
            End If
            Node = TV.Nodes(Top).Nodes(VendorKey).Nodes(VendorName)
            If IsNothing(Node) Then TV.Nodes(Top).Nodes(VendorKey).Nodes.Add(VendorName, d.CatalogInfo.VendorName, "CATALOG", "CATALOG")
#End Region
            Node = TV.Nodes(Top).Nodes(VendorKey).Nodes(VendorName)

#Region "Add Device-Family if IO-Link and add TreeViewItem"
            ngTop = ""

            If Top = "IOL_Devices" Then
                ' The family key combines the vendor key and StrToName of the family text, so
                ' equal family names under different vendors stay apart.
                ngTop = VendorName & "_" & StrToName(d.CatalogInfo.DeviceFamily)
                ngTopped = TV.Nodes(Top).Nodes(VendorKey).Nodes(VendorName).Nodes(ngTop)
                If IsNothing(ngTopped) Then Node.Nodes.Add(ngTop, d.CatalogInfo.DeviceFamily, "CATALOG", "CATALOG")
                Node = Node.Nodes(ngTop)
            End If

            Node.Nodes.Add(d.Name, d.CatalogInfo.ProductName, d.CatalogInfo.Icon_nsel, d.CatalogInfo.Icon_sel)
#End Region
        Next d

        TV.ExpandAll()
    End Sub


#Region "TCI_Dev"

    ''' <summary>
    ''' Position of the next device Get_TCI_Supported_Dev hands out; it is shared by all DevType
    ''' values and set back to 0 only by a Reset call.
    ''' </summary>
    Private TCI_Supported_Dev As Integer = 0

    ''' <summary>
    ''' Return vendor number for TCI-Mode
    ''' </summary>
    ''' <param name="Reset">Set to TRUE for "reset"</param>
    ''' <param name="DevType">"DP" / "PN"</param>
    ''' <returns>vendor number (e.g.: "0175" for PN)</returns>
    Public Function Get_TCI_Supported_Dev(ByVal Reset As Boolean, ByVal DevType As String) As String
        ' Works as an iterator over one device array: each non-reset call returns the identifier
        ' of the entry at the current position and moves the position on by one, even when nothing
        ' was found. With two PN entries, after a reset the calls return entry 0 as
        ' VendorId-DeviceId, then entry 1, then "" from then on. DP gives only the DeviceId. An
        ' unknown DevType shows an error box and returns "".
        Dim Devices() As s_Device = Nothing
        Select Case DevType
            Case "DP"
                Devices = Ctg.DP_Devices
            Case "PN"
                Devices = Ctg.PN_Devices
            Case "IOL"
                Devices = Ctg.IOL_Devices
            Case Else
                MsgBox("Error in Get_TCI_Supported_Dev", MsgBoxStyle.Critical)
        End Select
        Get_TCI_Supported_Dev = ""

        If Reset Then
            TCI_Supported_Dev = 0
        Else
            Dim i As Integer
            Dim Ret As Integer
            Ret = 0
            If Not IsNothing(Devices) Then
                For i = 0 To Devices.Length - 1
                    ' Ret counts the entries skipped, so the match happens exactly at index
                    ' TCI_Supported_Dev.
                    If Ret = TCI_Supported_Dev Then
                        Select Case DevType
                            Case "DP"
                                Get_TCI_Supported_Dev = Devices(i).CatalogInfo.DeviceId
                            Case "PN"
                                Get_TCI_Supported_Dev = Devices(i).CatalogInfo.VendorId & "-" & Devices(i).CatalogInfo.DeviceId
                            Case "IOL"
                                Get_TCI_Supported_Dev = Devices(i).CatalogInfo.VendorId & "-" & Devices(i).CatalogInfo.DeviceId
                        End Select
                        Exit For
                    Else
                        Ret += 1
                    End If
                Next i
            End If
            TCI_Supported_Dev += 1
        End If
    End Function


#End Region

    Public Function GetIODD(ByVal BusSystem As String, ByVal VendorID As String, ByVal DeviceID As String) As String
        GetIODD = ""
        Select Case BusSystem

            Case "DP"
                If Not IsNothing(Ctg.DP_Devices) Then
                    Dim i As Integer
                    For i = 0 To Ctg.DP_Devices.Length - 1
                        If Ctg.DP_Devices(i).CatalogInfo.DeviceId = DeviceID Then
                            Exit Function
                        End If
                    Next i
                End If

            Case "PN"

                If Not IsNothing(Ctg.PN_Devices) Then
                    Dim i As Integer
                    For i = 0 To Ctg.PN_Devices.Length - 1
                        If Ctg.PN_Devices(i).CatalogInfo.DeviceId = DeviceID Then
                            Exit Function
                        End If
                    Next i
                End If

            Case "IOL"

                If Not IsNothing(Ctg.IOL_Devices) Then
                    Dim i As Integer
                    For i = 0 To Ctg.IOL_Devices.Length - 1
                        ' IO-Link entries are matched on DeviceId only; the result is the main
                        ' IODD file name of the first match.
                        If Ctg.IOL_Devices(i).CatalogInfo.DeviceId = DeviceID Then
                            GetIODD = Ctg.IOL_Devices(i).CatalogInfo.IODD_Files(0).IODD
                            Exit Function
                        End If
                    Next i
                End If

        End Select
    End Function

    ''' <summary>
    ''' Finds the entry by its Name key, "DP_" &amp; DeviceID for DP and "PN_" &amp; VendorID &amp;
    ''' "_" &amp; DeviceID for PN, and returns its SupportsIOL value. Any other bus system, or no
    ''' match, gives 0, since False converts to 0.
    ''' </summary>
    Public Function GetSupportsIOL(ByVal BS As String, ByVal VendorID As String, ByVal DeviceID As String) As Integer
        Select Case BS
            Case "DP"

                If Not IsNothing(Ctg.DP_Devices) Then
                    Dim i As Integer
                    For i = 0 To Ctg.DP_Devices.Length - 1
                        If Ctg.DP_Devices(i).Name = BS & "_" & DeviceID Then
                            GetSupportsIOL = (Ctg.DP_Devices(i).CatalogInfo.SupportsIOL)
                            Exit Function
                        End If
                    Next i
                End If

            Case "PN"

                If Not IsNothing(Ctg.PN_Devices) Then
                    Dim i As Integer
                    For i = 0 To Ctg.PN_Devices.Length - 1
                        If Ctg.PN_Devices(i).Name = BS & "_" & VendorID & "_" & DeviceID Then
                            GetSupportsIOL = (Ctg.PN_Devices(i).CatalogInfo.SupportsIOL)
                            Exit Function
                        End If
                    Next i
                End If

        End Select
        GetSupportsIOL = False
    End Function

    ''' <summary>
    ''' Same Name-key lookup as GetSupportsIOL, returning SupportsLBS, or 0 when nothing matches.
    ''' </summary>
    Public Function GetSupportsLBS(ByVal BS As String, ByVal VendorID As String, ByVal DeviceID As String) As Integer
        Select Case BS
            Case "DP"

                If Not IsNothing(Ctg.DP_Devices) Then
                    Dim i As Integer
                    For i = 0 To Ctg.DP_Devices.Length - 1
                        If Ctg.DP_Devices(i).Name = BS & "_" & DeviceID Then
                            GetSupportsLBS = (Ctg.DP_Devices(i).CatalogInfo.SupportsLBS)
                            Exit Function
                        End If
                    Next i
                End If

            Case "PN"

                If Not IsNothing(Ctg.PN_Devices) Then
                    Dim i As Integer
                    For i = 0 To Ctg.PN_Devices.Length - 1
                        If Ctg.PN_Devices(i).Name = BS & "_" & VendorID & "_" & DeviceID Then
                            GetSupportsLBS = (Ctg.PN_Devices(i).CatalogInfo.SupportsLBS)
                            Exit Function
                        End If
                    Next i
                End If

        End Select
        GetSupportsLBS = 0
    End Function

    ''' <summary>
    ''' Same Name-key lookup as GetSupportsIOL, returning SupportsDP, or 0 when nothing matches.
    ''' </summary>
    Public Function GetSupportsDP(ByVal BS As String, ByVal VendorID As String, ByVal DeviceID As String) As Integer
        Select Case BS
            Case "DP"

                If Not IsNothing(Ctg.DP_Devices) Then
                    Dim i As Integer
                    For i = 0 To Ctg.DP_Devices.Length - 1
                        If Ctg.DP_Devices(i).Name = BS & "_" & DeviceID Then
                            GetSupportsDP = (Ctg.DP_Devices(i).CatalogInfo.SupportsDP)
                            Exit Function
                        End If
                    Next i
                End If

            Case "PN"

                If Not IsNothing(Ctg.PN_Devices) Then
                    Dim i As Integer
                    For i = 0 To Ctg.PN_Devices.Length - 1
                        If Ctg.PN_Devices(i).Name = BS & "_" & VendorID & "_" & DeviceID Then
                            GetSupportsDP = (Ctg.PN_Devices(i).CatalogInfo.SupportsDP)
                            Exit Function
                        End If
                    Next i
                End If

        End Select
        GetSupportsDP = 0
    End Function

    ''' <summary>
    ''' Splits a node name made of fixed six-character fields. "DP_123456" gives DeviceID "123456";
    ''' "PN_000042_001234" gives VendorID "000042" and DeviceID "001234". The parts then go through
    ''' GetSupportsIOL, which gives 0 for any other bus system.
    ''' </summary>
    Public Function GetNodeSupportsIOL(ByVal Node As String) As Integer
        Dim BS, VendorID, DeviceID As String
        BS = Mid(Node, 1, 2)
        VendorID = ""
        DeviceID = ""
        Select Case BS
            Case "DP"
                VendorID = ""
                DeviceID = Mid(Node, 4, 6)
            Case "PN"
                VendorID = Mid(Node, 4, 6)
                DeviceID = Mid(Node, 11, 6)
            Case Else
                GetNodeSupportsIOL = False
        End Select
        GetNodeSupportsIOL = GetSupportsIOL(BS, VendorID, DeviceID)
    End Function

    ''' <summary>
    ''' Linear search on the Name key in the array chosen by DevType; the first match is returned,
    ''' and no match leaves the result Nothing.
    ''' </summary>
    Public Function GetDeviceFromCatalog(ByVal name As String, ByVal DevType As String) As s_Device
        Dim devic() As s_Device
        Select Case DevType
            Case "PC"
                devic = Ctg.PC_Interfaces
            Case "DP"
                devic = Ctg.DP_Devices
            Case "PN"
                devic = Ctg.PN_Devices
            Case "IOL"
                devic = Ctg.IOL_Devices
            Case Else
                devic = Nothing
        End Select
        Dim i As Integer

        For i = 0 To devic.Length - 1
            If DevType = "IOL" Then name = GetIOLType(name)
            If devic(i).Name = name Then
                GetDeviceFromCatalog = devic(i)
                Exit For
            End If
        Next i
    End Function

    Private Function GetIOLType(ByVal Name As String)
        GetIOLType = Name

    End Function


    ''' <summary>
    ''' IDs are compared as strings. An empty ProductID matches any variant, so the first catalog
    ''' entry of that vendor/device pair is returned; ActuateCatalogIOL and Import_IODD use it this
    ''' way to ask whether the device is in the catalog at all.
    ''' </summary>
    Public Function GetIOLDeviceFromCatalogByID(ByVal VendorID As String, ByVal DeviceID As String, ByVal ProductID As String) As s_Device
        If IsNothing(Ctg.IOL_Devices) Then Return Nothing

        Dim i As Integer
        For i = 0 To Ctg.IOL_Devices.Length - 1
            With Ctg.IOL_Devices(i).CatalogInfo
                If .DeviceId = DeviceID And .VendorId = VendorID AndAlso (ProductID = "" Or .ProductId = ProductID) Then
                    Return Ctg.IOL_Devices(i)
                End If
            End With
        Next i
        Return Nothing
    End Function

    ''' <summary>
    ''' Same match without the product ID. Gives the first index, or -1 when the array is Nothing or
    ''' nothing matches; DeleteFromCtg takes this index.
    ''' </summary>
    Public Function GetIOLDeviceIndexFromCatalogByID(ByVal VendorID As String, ByVal DeviceID As String) As Integer
        If IsNothing(Ctg.IOL_Devices) Then Return -1

        Dim i As Integer
        For i = 0 To Ctg.IOL_Devices.Length - 1
            With Ctg.IOL_Devices(i).CatalogInfo
                If .DeviceId = DeviceID And .VendorId = VendorID Then
                    Return i
                End If
            End With
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Get the number of variants of a catalog-device
    ''' </summary>
    ''' <param name="VendorID">Vendor-ID of IO-Link device</param>
    ''' <param name="DeviceID">Device-ID of IO-Link device</param>
    ''' <returns>number of variants</returns>
    Public Function GetNumberOfVariants(ByVal VendorID As String, ByVal DeviceID As String) As Integer
        ' Counts entries because each IO-Link variant is stored as its own entry sharing vendor
        ' and device IDs; the result is 0 when none match or the array is Nothing.
        GetNumberOfVariants = 0
        If IsNothing(Ctg.IOL_Devices) Then Exit Function

        Dim i As Integer
        For i = 0 To Ctg.IOL_Devices.Length - 1
            With Ctg.IOL_Devices(i).CatalogInfo
                If .DeviceId = DeviceID And .VendorId = VendorID Then
                    GetNumberOfVariants += 1
                End If
            End With
        Next i
    End Function

    ''' <summary>
    ''' Same Name-key lookup as GetSupportsIOL; returns "" for no match or another bus system.
    ''' </summary>
    Public Function GetVendorLogo(ByVal BS As String, ByVal VendorID As String, ByVal DeviceID As String) As String
        Dim i As Integer
        Select Case BS
            Case "DP"

                If Not IsNothing(Ctg.DP_Devices) Then
                    For i = 0 To Ctg.DP_Devices.Length - 1
                        If Ctg.DP_Devices(i).Name = BS & "_" & DeviceID Then
                            GetVendorLogo = (Ctg.DP_Devices(i).CatalogInfo.VendorLogo)
                            Exit Function
                        End If
                    Next i
                End If

            Case "PN"

                If Not IsNothing(Ctg.PN_Devices) Then
                    For i = 0 To Ctg.PN_Devices.Length - 1
                        If Ctg.PN_Devices(i).Name = BS & "_" & VendorID & "_" & DeviceID Then
                            GetVendorLogo = (Ctg.PN_Devices(i).CatalogInfo.VendorLogo)
                            Exit Function
                        End If
                    Next i
                End If

        End Select
        GetVendorLogo = ""

    End Function

    ''' <summary>
    ''' Same Name-key lookup as GetSupportsIOL; returns "" for no match or another bus system.
    ''' </summary>
    Public Function GetVendorName(ByVal BS As String, ByVal VendorID As String, ByVal DeviceID As String) As String
        Dim i As Integer
        Select Case BS
            Case "DP"

                If Not IsNothing(Ctg.DP_Devices) Then
                    For i = 0 To Ctg.DP_Devices.Length - 1
                        If Ctg.DP_Devices(i).Name = BS & "_" & DeviceID Then
                            GetVendorName = (Ctg.DP_Devices(i).CatalogInfo.VendorName)
                            Exit Function
                        End If
                    Next i
                End If

            Case "PN"

                If Not IsNothing(Ctg.PN_Devices) Then
                    For i = 0 To Ctg.PN_Devices.Length - 1
                        If Ctg.PN_Devices(i).Name = BS & "_" & VendorID & "_" & DeviceID Then
                            GetVendorName = (Ctg.PN_Devices(i).CatalogInfo.VendorName)
                            Exit Function
                        End If
                    Next i
                End If

        End Select
        GetVendorName = ""

    End Function

    ''' <summary>
    ''' Same Name-key lookup as GetSupportsIOL; returns "" for no match or another bus system.
    ''' </summary>
    Public Function GetIconSel(ByVal BS As String, ByVal VendorID As String, ByVal DeviceID As String) As String
        GetIconSel = ""
        Dim i As Integer
        Select Case BS

            Case "DP"

                If Not IsNothing(Ctg.DP_Devices) Then
                    For i = 0 To Ctg.DP_Devices.Length - 1
                        If Ctg.DP_Devices(i).Name = BS & "_" & DeviceID Then
                            GetIconSel = (Ctg.DP_Devices(i).CatalogInfo.Icon_sel)
                            Exit Function
                        End If
                    Next i
                End If

            Case "PN"

                If Not IsNothing(Ctg.PN_Devices) Then
                    For i = 0 To Ctg.PN_Devices.Length - 1
                        If Ctg.PN_Devices(i).Name = BS & "_" & VendorID & "_" & DeviceID Then
                            GetIconSel = (Ctg.PN_Devices(i).CatalogInfo.Icon_sel)
                            Exit Function
                        End If
                    Next i
                End If

        End Select
        GetIconSel = ""

    End Function

    ''' <summary>
    ''' Same Name-key lookup as GetSupportsIOL, but when nothing matches it falls back to a default
    ''' bitmap path under the application folder instead of "".
    ''' </summary>
    Public Function GetIconNSel(ByVal BS As String, ByVal VendorID As String, ByVal DeviceID As String) As String
        Dim i As Integer
        Select Case BS

            Case "DP"

                If Not IsNothing(Ctg.DP_Devices) Then
                    For i = 0 To Ctg.DP_Devices.Length - 1
                        If Ctg.DP_Devices(i).Name = BS & "_" & DeviceID Then
                            GetIconNSel = (Ctg.DP_Devices(i).CatalogInfo.Icon_nsel)
                            Exit Function
                        End If
                    Next i
                End If

            Case "PN"

                If Not IsNothing(Ctg.PN_Devices) Then
                    For i = 0 To Ctg.PN_Devices.Length - 1
                        If Ctg.PN_Devices(i).Name = BS & "_" & VendorID & "_" & DeviceID Then
                            GetIconNSel = (Ctg.PN_Devices(i).CatalogInfo.Icon_nsel)
                            Exit Function
                        End If
                    Next i
                End If

        End Select
        GetIconNSel = System.Windows.Forms.Application.StartupPath & "\Devices\DP_NORM.bmp"

    End Function


    ''' <summary>
    ''' Brings the IO-Link entries in line with the files on disk, then always rewrites the catalog
    ''' file, whether or not anything changed.
    ''' </summary>
    Public Sub ActuateCatalog(ByRef TV As TreeView)
        Dim Erfolg As Boolean = True
        Erfolg = ActuateCatalogIOL(TV)
        WriteCatalog()

    End Sub

    ''' <summary>
    ''' Makes two passes against the Devices\IO-Link folder. The first drops entries whose main IODD
    ''' file is gone and refreshes those whose file time changed. The second reads each IODD file
    ''' that no entry refers to yet, settles conflicts with entries of the same vendor and device,
    ''' and adds one entry per device variant. Returns False when a file time changed or an unlisted
    ''' file was found. Progress goes to frmMain's progress bar, which is reset to 0 after each
    ''' pass.
    ''' </summary>
    Private Function ActuateCatalogIOL(ByRef TV As TreeView) As Boolean
        Dim Erfolg As Boolean = True

        frmMain.Cursor = Cursors.WaitCursor


        'delete all devices in catalog without file
        Dim Again As Boolean = True
        Dim i As Integer
        ' After a deletion the array is shorter and the indexes have shifted, so the scan restarts
        ' from the beginning until a full pass deletes nothing.
        While Again
            Again = False

            If Not IsNothing(Ctg.IOL_Devices) Then
                For i = 0 To Ctg.IOL_Devices.Length - 1
                    frmMain.TSProgressbar.Value = CInt((i * 100) / (Ctg.IOL_Devices.Length))
                    With Ctg.IOL_Devices(i)
                        Dim DateiPfad As String = System.Windows.Forms.Application.StartupPath & "\Devices\IO-Link\" & _
                                                  .CatalogInfo.IODD_Files(0).IODD

                        If Dir(DateiPfad) <> "" Then
                            Dim FDevice As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(DateiPfad)
                            ' DateDiff gives the file's last write time minus the stored time, in
                            ' seconds; any difference, newer or older, counts as changed.
                            Dim nSec As Long = DateDiff(DateInterval.Second, .CatalogInfo.IODD_Files(0).DateOfIODD, FDevice.LastWriteTime)
                            If nSec <> 0 Then
                                Erfolg = False
                                ' Instances built on the old file are dropped. The file is re-read
                                ' only to check that it parses, and the stored time is updated
                                ' only when it does, so a broken file is reported again on the
                                ' next run.
                                .Instances = Nothing
                                Dim iod As New clsDevice
                                If iod.IODDRead(DateiPfad).Code <> clsErr.Code.ok Then
                                    MsgBox(msg("ErrorIOD"), MsgBoxStyle.Critical)
                                Else
                                    .CatalogInfo.IODD_Files(0).DateOfIODD = FDevice.LastWriteTime
                                End If
                            End If
                        Else
                            ' Removes the first entry with this vendor and device, which is entry
                            ' i or an earlier variant of the same device; the other variants name
                            ' the same missing file and are removed in later rounds.
                            DeleteFromCtg(Ctg.IOL_Devices, GetIOLDeviceIndexFromCatalogByID( _
                                Ctg.IOL_Devices(i).CatalogInfo.VendorId, Ctg.IOL_Devices(i).CatalogInfo.DeviceId))
                            Again = True
                            Exit For
                        End If

                    End With
                Next i
                frmMain.TSProgressbar.Value = 0
            End If
        End While


        'find a Device in the catalog or add a device
        Dim Pfad As String = System.Windows.Forms.Application.StartupPath & "\Devices\IO-Link"
        Dim DirInfo As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(Pfad)
        Dim FInfos() As IO.FileInfo = DirInfo.GetFiles("*.xml", IO.SearchOption.TopDirectoryOnly)
        For i = 0 To FInfos.Length - 1
            frmMain.TSProgressbar.Value = CInt((i * 100) / (FInfos.Length))
            ' Only files ending in -IODD1.0.xml or -IODD1.0.1.xml, in any case, count as main IODD
            ' files; language files and other XML files in the folder are skipped.
            If UCase(Right(FInfos(i).Name, 12)) = "-IODD1.0.XML" Or UCase(Right(FInfos(i).Name, 14)) = "-IODD1.0.1.XML" Then
                Dim InList As Boolean = False
                If Not IsNothing(Ctg.IOL_Devices) Then
                    Dim j As Integer
                    For j = 0 To Ctg.IOL_Devices.Length - 1
                        ' A file is already listed when some entry's main file name equals it,
                        ' ignoring case; listed files were handled by the first pass.
                        If LCase(Ctg.IOL_Devices(j).CatalogInfo.IODD_Files(0).IODD) = LCase(FInfos(i).Name) Then
                            InList = True
                            Exit For
                        End If
                    Next j
                End If

                If InList = False Then
                    Erfolg = False
                    Dim iod As New clsDevice
                    Dim Ret As clsErr.Code = iod.IODDReadCatalogData(FInfos(i).FullName).Code
                    If Ret = clsErr.Code.ok Then
                        'es liegt ein Geraet vor, das noch nicht im Katalog steht.
                        'wenn gleicher Vendor, gleiche deviceID vorliegt,
                        ' dann koennte es sich um eine neuere Version handeln. Daher ersetzen.
                        Dim aktCat As s_Device
                        Dim gevonden As Boolean = False
                        ' Each round compares the new file with the first remaining entry of the
                        ' same vendor and device. When the new file wins, that entry is removed
                        ' and the loop compares again, so every older variant goes. When the entry
                        ' wins, gevonden keeps the file from being added. When no entry remains,
                        ' the file is added.
                        Do Until gevonden = True
                            aktCat = GetIOLDeviceFromCatalogByID(iod.DeviceIdentity.vendorId, iod.DeviceIdentity.deviceId, "")
                            If IsNothing(aktCat) Then Exit Do
                            ' Files whose name starts with the fixed generic prefix rank below any
                            ' other file of the same device, whatever their version or date.
                            Dim ttGactT As Boolean = Mid(aktCat.CatalogInfo.IODD_Files(0).IODD, 1, 14) = "ELNERO-Generic"
                            Dim ttGactN As Boolean = Mid(FInfos(i).Name, 1, 14) = "ELNERO-Generic"
                            If ttGactT And Not ttGactN Then
                                'das neue Geraet FInfo(i) offenbart sich als entgueltiger Ersatz fuer das ELNERO-Generic
                                'das aktuelle ELNERO-generic wird aus dem Katalog herausgenommen
                                DeleteFromCtg(Ctg.IOL_Devices, GetIOLDeviceIndexFromCatalogByID(iod.DeviceIdentity.vendorId, iod.DeviceIdentity.deviceId))
                            ElseIf Not ttGactT And ttGactN Then
                                'das neue Geraet ist wieder nur ein ELNERO-generic, das kann uebergangen werden
                                gevonden = True
                                Exit Do
                            Else
                                'neu und akt sind vom gleichen Typ
                                'pruefen, welches eine hoehere Version aufweist
                                Dim ActVersion As Integer = FVersion(aktCat.CatalogInfo.IODD_Files(0).IODD)
                                ' Version rank from FVersion: a 1.0.1 file beats a 1.0 file; an
                                ' equal or lower rank falls through to the date check.
                                Dim NewVersion As Integer = FVersion(FInfos(i).Name)
                                If NewVersion > ActVersion Then
                                    'das neue Geraet FInfo(i) offenbart sich als entgueltiger Ersatz fuer das Geraet im KAtalog
                                    'das aktuelle Geraet wird aus dem Katalog herausgenommen
                                    DeleteFromCtg(Ctg.IOL_Devices, GetIOLDeviceIndexFromCatalogByID(iod.DeviceIdentity.vendorId, iod.DeviceIdentity.deviceId))
                                Else
                                    'die Versionen sind gleich - es wird auf das Datum geschaut
                                    Dim ActDate As String = FDate(aktCat.CatalogInfo.IODD_Files(0).IODD)
                                    ' FDate's numbers are held here as text. Both have eight
                                    ' digits when a date part is present, so text order equals
                                    ' numeric order. A tie or an older date keeps the existing
                                    ' entry.
                                    Dim NewDate As String = FDate(FInfos(i).Name)
                                    If NewDate > ActDate Then
                                        'das neue Geraet ist entgueltiger Ersatz, das aktuelle wird aus dem Katalog herausgenommen
                                        DeleteFromCtg(Ctg.IOL_Devices, GetIOLDeviceIndexFromCatalogByID(iod.DeviceIdentity.vendorId, iod.DeviceIdentity.deviceId))
                                    Else
                                        'ev. handelt es sich um eine IODD in mehreren Sprachen,
                                        'diese sind schon behandelt worden
                                        gevonden = True
                                        Exit Do
                                    End If
                                End If
                            End If
                        Loop
                        If gevonden = False Then
                            ' One entry per variant, appended at the end and named "IOL_" &
                            ' vendorId & "_" & deviceId & "_" & productId; the tree is rebuilt
                            ' after each entry so it shows at once.
                            For j As Integer = 0 To iod.DeviceIdentity.DeviceVariantCollection.Length - 1
                                Dim U As Integer = If(IsNothing(Ctg.IOL_Devices), 0, Ctg.IOL_Devices.Length)
                                ReDim Preserve Ctg.IOL_Devices(U)
                                Ctg.IOL_Devices(U) = New s_Device
                                With Ctg.IOL_Devices(U)
                                    .Name = "IOL_" & CStr(iod.DeviceIdentity.vendorId) & "_" & iod.DeviceIdentity.deviceId & "_" & iod.DeviceIdentity.DeviceVariantCollection(j).productId
                                    .CatalogInfo = New s_CatalogInfo
                                    .CatalogInfo.LoadFromDevice(iod, j, FInfos(i))
                                End With
                                LoadCatalogTreeView(TV)
                            Next j
                        End If
                    Else
                        Dim ErrI As New clsErr
                        ' Read failures are only reported; the file stays unlisted and is tried
                        ' again on the next sync.
                        If Ret = clsErr.Code.crcError Then
                            MsgBox(msg("IODDReadErrorCRC"), MsgBoxStyle.Critical)
                        Else
                            MsgBox("Error read IODD : " & FInfos(i).Name & " " & ErrI.Text(Ret), MsgBoxStyle.Critical)
                        End If
                    End If
                End If
            End If
        Next i

        frmMain.TSProgressbar.Value = 0
        LoadCatalogTreeView(TV)

        frmMain.Cursor = Cursors.Default
        Return Erfolg
    End Function

    Public Function IsIOLInstance(ByVal Name As String) As Boolean

    End Function

    ''' <summary>
    ''' Copies IODD files chosen by the user into Devices\IO-Link and relies on ActuateCatalog to
    ''' turn them into entries. It runs the sync once before, so the comparisons below see a catalog
    ''' that matches the folder, and once after, to add what was copied. An edited project is saved
    ''' and closed first and reopened at the end; if the user declines to save, nothing happens.
    ''' </summary>
    Public Sub Import_IODD()
        If Not CloseTemporaryProject() Then Exit Sub

        Ctg.ActuateCatalog(frmMain.TreeViewKatalog)

        Dim sDia As New OpenFileDialog
        sDia.Title = msg("ImportIODD")
        sDia.Filter = "IO-Link Device Description|*-IODD1.0.xml;*-IODD1.0.1.xml|" & _
                      "IO-Link Device Description V1.0.1|*-IODD1.0.1.xml|" & _
                      "IO-Link Device Description V1.0|*-IODD1.0.xml"
        sDia.Multiselect = True
        sDia.InitialDirectory = INI.DTini.LastPathImportIODD
        sDia.ShowDialog(frmMain)
        ' An empty FileName means the dialog was cancelled; the closed project is reopened before
        ' leaving.
        If sDia.FileName = "" Then
            ReloadTemporaryClosedProject()
            Exit Sub
        End If

        INI.DTini.LastPathImportIODD = GetPath(sDia.FileName)


        Dim FilePfade() As String = sDia.FileNames

        frmMain.Cursor = Cursors.WaitCursor
        Dim Datei As String
        Dim i As Integer
        Dim j As Integer

        For i = 0 To FilePfade.Length - 1

            frmMain.Refresh()

            frmMain.TSProgressbar.Value = CInt((i * 100) / (FilePfade.Length))
            Datei = FilePfade(i)

            Dim iod As New clsDevice
            Dim Ret As clsErr.Code = iod.IODDReadForImport(Datei).Code
            ' Skip stays True only while no check fails, and only then is the file imported; a
            ' read error or any missing image sets it to False.
            Dim Skip As Boolean = True
            If Ret <> clsErr.Code.ok Then
                ImportErrorMessage(Datei, Ret, "")
                Skip = False
            Else
                ' Es muss jede Datei auf Sub-Folder untersucht werden
                ' VendorLogo / deviceIcon / deviceSymbol
                If iod.DeviceIdentity.VendorLogo <> "" Then
                    ' Logo, icon and symbol names are taken relative to the IODD file's folder,
                    ' and each missing one is reported on its own.
                    If Dir(GetPathWithSlash(Datei) & iod.DeviceIdentity.VendorLogo) = "" Then
                        ImportErrorMessage(Datei, clsErr.Code.fileNotFound, " : '" & iod.DeviceIdentity.VendorLogo & "'")
                        Skip = False
                    End If
                End If
                Dim dDev As clsIODD.s_DeviceVariant
                For Each dDev In iod.DeviceIdentity.DeviceVariantCollection
                    If dDev.deviceIcon <> "" Then
                        If Dir(GetPathWithSlash(Datei) & dDev.deviceIcon) = "" Then
                            ImportErrorMessage(Datei, clsErr.Code.fileNotFound, " : '" & dDev.deviceIcon & "'")
                            Skip = False
                        End If
                    End If
                    If dDev.deviceSymbol <> "" Then
                        If Dir(GetPathWithSlash(Datei) & dDev.deviceSymbol) = "" Then
                            ImportErrorMessage(Datei, clsErr.Code.fileNotFound, " : '" & dDev.deviceSymbol & "'")
                            Skip = False
                        End If
                    End If
                Next dDev
                If Skip Then
                    Dim Dev As s_Device = Ctg.GetIOLDeviceFromCatalogByID(iod.DeviceIdentity.vendorId, iod.DeviceIdentity.deviceId, "")
                    ' No entry for this vendor and device yet, so the files are copied without
                    ' further checks.
                    If IsNothing(Dev) Then
                        CopyAllIODDFiles(Datei, iod, System.Windows.Forms.Application.StartupPath & "\Devices\IO-Link")
                    Else


                        If GetFile(Datei) = Dev.CatalogInfo.IODD_Files(0).IODD Then
                            Dim FDevice As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(Datei)
                            ' Positive when the chosen file is newer than the time stored in the
                            ' catalog, negative when older, 0 for the same time.
                            Dim nSec As Long = DateDiff(DateInterval.Second, Dev.CatalogInfo.IODD_Files(0).DateOfIODD, FDevice.LastWriteTime)
                            If nSec = 0 Then
                                MsgBox(msg("IODDExists"), MsgBoxStyle.Information)
                            ElseIf nSec < 0 Then
                                MsgBox(msg("NewerIODDExists"), MsgBoxStyle.Exclamation)
                            Else
                                If MsgBox(msg("ImportSameDate") & " '" & GetFile(Datei) & "'", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                                    ' The old entry and its files are removed before copying, so
                                    ' the folder holds only the new set. Project devices that use
                                    ' this file name are then re-read from the copied file.
                                    DeleteIOLD(Dev.Name)
                                    CopyAllIODDFiles(Datei, iod, System.Windows.Forms.Application.StartupPath & "\Devices\IO-Link")

                                    'Update IODD_Elements of all found devices in Topology
                                    If Not IsNothing(Project.Devices) Then
                                        For j = 0 To Project.Devices.Length - 1
                                            ' Only topology devices whose path name starts with
                                            ' IOL and whose main IODD file has the same name are
                                            ' re-read.
                                            If Strings.Left(Project.Devices(j).Path.Name, 3) = "IOL" Then
                                                If Project.Devices(j).CatalogInfo.IODD_Files(0).IODD = GetFile(Datei) Then
                                                    Project.Devices(j).IOD1 = New clsDevice
                                                    Project.Devices(j).IOD1.IODDRead(System.Windows.Forms.Application.StartupPath & "\Devices\IO-Link\" & GetFile(Datei))
                                                End If
                                            End If
                                        Next j
                                    End If
                                End If
                            End If ' If nSecs = 0
                        ElseIf Dev.CatalogInfo.IODD_Files(0).IODD Like "ELNERO-Generic*" Then
                            ' An entry built from a generic file gives way to any real IODD: every
                            ' file starting with the generic prefix for this vendor and device is
                            ' deleted before copying.
                            Kill(System.Windows.Forms.Application.StartupPath & "\Devices\IO-Link\ELNERO-Generic-" & Dev.CatalogInfo.VendorId & "-" & Dev.CatalogInfo.DeviceId & "*")
                            CopyAllIODDFiles(Datei, iod, System.Windows.Forms.Application.StartupPath & "\Devices\IO-Link")
                        Else
                            ' Another file name of the same device is copied when its version rank
                            ' is higher or, failing that, when the date part of its name is later;
                            ' otherwise the import is refused.
                            If FVersion(GetFile(Datei)) > FVersion(Dev.CatalogInfo.IODD_Files(0).IODD) Then
                                CopyAllIODDFiles(Datei, iod, System.Windows.Forms.Application.StartupPath & "\Devices\IO-Link")
                            ElseIf FDate(GetFile(Datei)) > FDate(Dev.CatalogInfo.IODD_Files(0).IODD) Then
                                CopyAllIODDFiles(Datei, iod, System.Windows.Forms.Application.StartupPath & "\Devices\IO-Link")
                            Else
                                MsgBox(msg("NewerIODDExists"), MsgBoxStyle.Exclamation)
                            End If
                        End If
                    End If 'Not IsNothing(Dev)
                End If 'Skip
            End If


        Next i

        frmMain.TSProgressbar.Value = 0
        frmMain.Cursor = Cursors.Default

        ' Second sync: the copied files are not yet listed, so they get entries here and replace
        ' older ones by the same rules.
        Ctg.ActuateCatalog(frmMain.TreeViewKatalog)

        ReloadTemporaryClosedProject()
    End Sub

    ''' <summary>
    ''' Path and ProgID of a project closed by CloseTemporaryProject; an empty path tells
    ''' ReloadTemporaryClosedProject that there is nothing to reopen.
    ''' </summary>
    Dim TemporaryClosedProject As String = ""
    Dim TemporaryClosedProject_TCI_CS_ProgID As String = ""
    ''' <summary>
    ''' Returns True when the catalog may be changed. An unedited project stays open and nothing is
    ''' remembered. An edited one must be saved: the user answers Yes and the save succeeds, then
    ''' its path and ProgID are kept and a new empty project is started. Declining or a failed save
    ''' returns False, and callers then stop.
    ''' </summary>
    Private Function CloseTemporaryProject() As Boolean
        TemporaryClosedProject = ""
        TemporaryClosedProject_TCI_CS_ProgID = ""
        If Project.FlagEdited Then
            If MsgBox(msg("StoreProjectForCatalog"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                If frmMain.Save(False) Then
                    TemporaryClosedProject = Project.ProjectRelatedPath
                    TemporaryClosedProject_TCI_CS_ProgID = Project.TCI_CS_ProgID
                    frmMain.TSM_New_Click(Nothing, Nothing)
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reopens the project remembered by CloseTemporaryProject; a topology that fails to load
    ''' leaves no project path. Menus and the catalog view are refreshed only when a project was
    ''' remembered.
    ''' </summary>
    Private Sub ReloadTemporaryClosedProject()
        If TemporaryClosedProject <> "" Then
            Project.ProjectRelatedPath = TemporaryClosedProject
            Project.TCI_CS_ProgID = TemporaryClosedProject_TCI_CS_ProgID
            Dim UpP As New clsTopologie
            If UpP.Load_Topologie(frmMain.TreeViewTopologie, "") Then
                frmMain.Text = "IO-Link Device Tool : " & GetFile(Project.ProjectRelatedPath)
            Else
                MsgBox(msg("NotValidProjectFormat1"), MsgBoxStyle.Exclamation)
                Project.ProjectRelatedPath = ""
            End If
            frmMain.MenueControl()
            frmMain.ShowCatalog(True)
        End If
    End Sub

    ''' <summary>
    ''' Ranks an IODD file name by its suffix, ignoring case: 2 for -iodd1.0.1.xml, 1 for
    ''' -iodd1.0.xml, 0 otherwise. Callers use only the order.
    ''' </summary>
    Private Function FVersion(ByVal FileName As String) As Integer
        If InStr(LCase(FileName), "-iodd1.0.1.xml") > 0 Then
            Return 2
        ElseIf InStr(LCase(FileName), "-iodd1.0.xml") > 0 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Reads the eight characters just before the suffix as a number. For
    ''' "Dev-20100101-IODD1.0.xml", length 24, the start is 24-19=5, giving 20100101. Val turns
    ''' non-digit text into 0 or a partial number, and names without a known suffix give 0.
    ''' </summary>
    Private Function FDate(ByVal FileName As String) As Integer
        If InStr(LCase(FileName), "-iodd1.0.1.xml") > 0 Then
            Return Val(Mid(FileName, FileName.Length - 21, 8))
        ElseIf InStr(LCase(FileName), "-iodd1.0.xml") > 0 Then
            Return Val(Mid(FileName, FileName.Length - 19, 8))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Shows one error box per problem; text adds detail such as the name of a missing image.
    ''' </summary>
    Private Sub ImportErrorMessage(ByVal Datei As String, ByVal e As clsErr.Code, ByVal text As String)
        Dim ErrI As New clsErr
        MsgBox("Error with import IODD '" & Datei & "' : " & ErrI.Text(e) & text, MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Copies an IODD file and everything it refers to into DPath, overwriting existing files and
    ''' clearing their read-only flag. That is the file itself, a companion -ProcessDataUI.xml if
    ''' there is one, the language files found when the IODD was read, and the vendor logo plus each
    ''' variant's icon and symbol.
    ''' </summary>
    Public Sub CopyAllIODDFiles(ByVal Datei As String, ByRef IOD As clsDevice, ByVal DPath As String)
        Dim Dpfad As String = GetPathWithSlash(Datei)
        My.Computer.FileSystem.CopyFile(Datei, DPath & "\" & GetFile(Datei), True)
        RemoveWriteProtection(DPath & "\" & GetFile(Datei))

        'Falls PUI - Datei vorhanden -> ebenfalls kopieren
        Dim DateiPUI As String = Mid(Datei, 1, Datei.Length - 4) & "-ProcessDataUI.xml"
        ' The companion name drops the last four characters, ".xml": "X-IODD1.0.xml" gives
        ' "X-IODD1.0-ProcessDataUI.xml".
        If My.Computer.FileSystem.FileExists(DateiPUI) Then
            My.Computer.FileSystem.CopyFile(DateiPUI, DPath & "\" & GetFile(DateiPUI), True)
            RemoveWriteProtection(DPath & "\" & GetFile(DateiPUI))
        End If

        If Not IsNothing(IOD.LanguageFiles) Then
            Dim i As System.IO.FileInfo
            For Each i In IOD.LanguageFiles
                My.Computer.FileSystem.CopyFile(i.FullName, DPath & "\" & i.Name, True)
                RemoveWriteProtection(DPath & "\" & i.Name)
            Next i
        End If

        With IOD.DeviceIdentity
            ' An image is copied only when its relative name resolves inside both the source
            ' folder and DPath, so a name climbing out with ".." is neither read nor written; a
            ' rejected image is skipped without a message.
            If .VendorLogo <> "" AndAlso IsInsideFolder(Dpfad, .VendorLogo) AndAlso IsInsideFolder(DPath, .VendorLogo) Then
                My.Computer.FileSystem.CopyFile(Dpfad & IOD.DeviceIdentity.VendorLogo, DPath & "\" & IOD.DeviceIdentity.VendorLogo, True)
                RemoveWriteProtection(DPath & "\" & IOD.DeviceIdentity.VendorLogo)
            End If
        End With

        Dim d As clsIODD.s_DeviceVariant
        For Each d In IOD.DeviceIdentity.DeviceVariantCollection
            If d.deviceIcon <> "" AndAlso IsInsideFolder(Dpfad, d.deviceIcon) AndAlso IsInsideFolder(DPath, d.deviceIcon) Then
                My.Computer.FileSystem.CopyFile(Dpfad & d.deviceIcon, DPath & "\" & d.deviceIcon, True)
                RemoveWriteProtection(DPath & "\" & d.deviceIcon)
            End If
            If d.deviceSymbol <> "" AndAlso IsInsideFolder(Dpfad, d.deviceSymbol) AndAlso IsInsideFolder(DPath, d.deviceSymbol) Then
                My.Computer.FileSystem.CopyFile(Dpfad & d.deviceSymbol, DPath & "\" & d.deviceSymbol, True)
                RemoveWriteProtection(DPath & "\" & d.deviceSymbol)
            End If
        Next d


    End Sub

    ''' <summary>
    ''' Resolves both paths to full form and checks that the file path starts with the base plus one
    ''' separator, ignoring case. The added separator keeps "C:\Dev" from matching "C:\Devices\x".
    ''' Any exception from path resolution, such as invalid characters, gives False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal BaseFolder As String, ByVal FileName As String) As Boolean
        Try
            Dim Base As String = IO.Path.GetFullPath(BaseFolder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Dim Full As String = IO.Path.GetFullPath(IO.Path.Combine(BaseFolder, FileName))
            Return Full.StartsWith(Base, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears only the ReadOnly attribute and keeps the others. Returns False when the file does
    ''' not exist or the attribute cannot be changed, True otherwise.
    ''' </summary>
    Private Function RemoveWriteProtection(ByVal sFile As String) As Boolean
        RemoveWriteProtection = True
        If Not My.Computer.FileSystem.FileExists(sFile) Then
            RemoveWriteProtection = False
        Else
            Dim FInfo As New IO.FileInfo(sFile)
            With FInfo
                Try
                    If (.Attributes And IO.FileAttributes.ReadOnly) Then
                        .Attributes = .Attributes Xor IO.FileAttributes.ReadOnly
                    End If
                Catch
                    RemoveWriteProtection = False
                End Try
            End With

        End If
    End Function


    Private Function ActuateCatalogDP(ByRef TV As TreeView, ByVal auto As Boolean) As Boolean
        Dim Erfolg As Boolean = True

        Return Erfolg

    End Function

    Private Function ActuateCatalogPN(ByRef TV As TreeView, ByVal auto As Boolean) As Boolean
        Dim Erfolg As Boolean = True

        Return Erfolg

    End Function

    ''' <summary>
    ''' Deletes the IO-Link entries under a catalog tree node together with their files, then
    ''' rewrites the catalog file and rebuilds the tree. A vendor node, whose parent is CAT_Vendor,
    ''' removes every device under each of its families. A device leaf with an "IOL_" key removes
    ''' that device. Any other "CAT_" node, a family, removes its leaves. As with import, an edited
    ''' project must be saved and closed first.
    ''' </summary>
    Public Sub DeleteElement(ByRef TV As TreeView, ByRef Node As TreeNode)
        If Not CloseTemporaryProject() Then Exit Sub
        If UCase(Node.Parent.Name) = "CAT_VENDOR" Then
            Dim n, ns As TreeNode
            For Each n In Node.Nodes
                For Each ns In n.Nodes
                    DeleteIOLD(ns.Name)
                Next ns
            Next n
        ElseIf Left(Node.Name, 4) = "IOL_" Then
            DeleteIOLD(Node.Name)
        ElseIf Left(Node.Name, 4) = "CAT_" Then
            Dim nT As TreeNode
            For Each nT In Node.Nodes
                DeleteIOLD(nT.Name)
            Next nT
        Else
            MsgBox("error : catalog delete - unexpected node", MsgBoxStyle.Critical)
        End If
        WriteCatalog()
        LoadCatalogTreeView(TV)
        ReloadTemporaryClosedProject()

    End Sub

    ''' <summary>
    ''' Removes all variants of the named device. Files go first, because DeleteIODDFromFolder finds
    ''' them through the catalog entry; then every entry sharing the "IOL_vendor_device" prefix
    ''' goes. Each pass shifts the entries after the first match down by one and shrinks the array,
    ''' and the GoTo repeats until a pass finds no match. With IOL_1_2_A, IOL_1_2_B and IOL_1_3_A,
    ''' deleting IOL_1_2_A leaves only IOL_1_3_A after two removing passes and one empty one.
    ''' </summary>
    Private Sub DeleteIOLD(ByVal NodeName As String)
        DeleteIODDFromFolder(NodeName)
        Dim nodeDevType As String = GetDevTypeFromNodeName(NodeName)
Again:
        Dim ii As Integer
        Dim DoAgain As Boolean = False
        For ii = 0 To Ctg.IOL_Devices.Length - 1
            If GetDevTypeFromNodeName(Ctg.IOL_Devices(ii).Name) = nodeDevType Then
                DoAgain = True
            End If
            If DoAgain And ii < Ctg.IOL_Devices.Length - 1 Then
                Ctg.IOL_Devices(ii) = Ctg.IOL_Devices(ii + 1)
            End If
        Next ii
        If DoAgain Then
            ReDim Preserve Ctg.IOL_Devices(Ctg.IOL_Devices.Length - 2)
            GoTo Again
        End If
    End Sub


    ''' <summary>
    ''' Cuts the name before its third underscore: "IOL_310_1_2" gives "IOL_310_1", the part shared
    ''' by all variants of one device.
    ''' </summary>
    Private Function GetDevTypeFromNodeName(ByVal NodeName As String) As String
        'Format = "IOL_VendorID_DeviceID_ProductID"
        Return Mid(NodeName, 1, InStr(InStr(InStr(NodeName, "_") + 1, NodeName, "_") + 1, NodeName, "_") - 1)
    End Function


    ''' <summary>
    ''' Cuts the name before its second underscore: "IOL_310_1_2" gives "IOL_310".
    ''' </summary>
    Private Function GetVendorIDFromNodeName(ByVal NodeName As String) As String
        'Format = "IOL_VendorID_DeviceID_ProductID"
        Return Mid(NodeName, 1, InStr(InStr(NodeName, "_") + 1, NodeName, "_") - 1)
    End Function

    ''' <summary>
    ''' Deletes every XML file in the IO-Link folder whose name contains "IODD1.0" and the stem of
    ''' one of the entry's file names, ignoring case for the stem. The stem drops the ten characters
    ''' before "IODD1.0": a dash, an eight-character date and a dash. For
    ''' "Vendor-Dev-20100101-IODD1.0.xml", "IODD1.0" starts at 21 and the stem is "Vendor-Dev", so
    ''' files of that stem with other dates or versions go too.
    ''' </summary>
    Private Sub DeleteIODDFromFolder(ByVal NodeName As String)
        Dim Dev As s_Device = GetDeviceFromCatalog(NodeName, "IOL")
        If IsNothing(Dev) Then Exit Sub

        Dim DPath As String = System.Windows.Forms.Application.StartupPath & "\Devices\IO-Link"
        Dim IOD As s_IODD_File
        For Each IOD In Dev.CatalogInfo.IODD_Files


            'Loeschen der IODD - Dateien
            Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(DPath)
            Dim j As Integer
            j = InStr(IOD.IODD, "IODD1.0")
            Dim searchText As String = Mid(IOD.IODD, 1, j - 11)
            For Each Datei As String In files
                Dim Fname As String = GetFile(Datei)
                If (InStr(Fname, "IODD1.0") > 0) And (InStr(LCase(Fname), LCase(searchText)) > 0) And (InStr(LCase(Fname), ".xml") > 0) Then
                    My.Computer.FileSystem.DeleteFile(Datei)
                End If
            Next Datei
        Next IOD

    End Sub

    ''' <summary>
    ''' Shifts the entries after Index down by one and shrinks the array, keeping their order; the
    ''' ByRef parameter lets the caller's array be replaced. Removing the only entry leaves an empty
    ''' array.
    ''' </summary>
    Private Sub DeleteFromCtg(ByRef CAT() As s_Device, ByVal Index As Integer)
        Dim i As Integer
        For i = Index To CAT.Length - 2
            CAT(i) = CAT(i + 1)
        Next i
        ReDim Preserve CAT(CAT.Length - 2)
    End Sub


    ''' <summary>
    ''' writes catalog in XML - TextWriter to harddisk
    ''' </summary>
    Private Sub WriteCatalog()
        Dim FPath As String = My.Application.Info.DirectoryPath & "\Devices\IO-Link Device Tool Catalog.xml"
        If Dir(FPath) <> "" Then Kill(FPath)

        '***** open file 
        Dim utf8 As New System.Text.UTF8Encoding
        Dim XMLobj As XmlTextWriter
        Try
            XMLobj = New XmlTextWriter(FPath, utf8)
        Catch
            MsgBox("Error Write Catalog: Not enough rights. You have to be Main User or Administrator", MsgBoxStyle.Critical)
            Exit Sub
        End Try

        With XMLobj
            .Formatting = Formatting.Indented
            .Indentation = 4
            .WriteStartDocument()  ' xml doc start

            .WriteStartElement("Catalog")
            .WriteAttributeString("xmlns:xsi", xmlnsxsi)
            .WriteAttributeString("xmlns", xmlns)
            .WriteAttributeString("xsi:schemaLocation", xsischemaLocation)

            .WriteStartElement("DocumentInfo")
            .WriteAttributeString("version", "1.0")
            .WriteAttributeString("releaseDate", CStr(Now))
            .WriteAttributeString("copyright", DocumentInfo.copyright)
            .WriteEndElement() 'DocumentInfo

            ' A section is written only for an array that is not Nothing; an empty array gives an
            ' empty section element.
            WriteCatalog_PC_Interfaces(XMLobj)
            WriteCatalog_DP_Devices(XMLobj)
            WriteCatalog_PN_Devices(XMLobj)
            WriteCatalog_IOL_Devices(XMLobj)

            .WriteEndElement() ' Catalog
            .Close()    ' Catalog closen

        End With
    End Sub

    ''' <summary>
    ''' Each device becomes an element with a Name attribute and its CatalogInfo child; the DP and
    ''' PN writers below follow the same pattern.
    ''' </summary>
    Private Sub WriteCatalog_PC_Interfaces(ByRef XMLobj As System.Xml.XmlWriter)
        With XMLobj
            If Not IsNothing(Ctg.PC_Interfaces) Then
                .WriteStartElement("PC_Interfaces")
                Dim i As Integer
                For i = 0 To Ctg.PC_Interfaces.Length - 1
                    .WriteStartElement("PC_Interface")
                    .WriteAttributeString("Name", Ctg.PC_Interfaces(i).Name)
                    Ctg.PC_Interfaces(i).CatalogInfo.WriteAsElement(XMLobj)
                    .WriteEndElement() ' PC_Interface
                Next i
                .WriteEndElement() 'PC_Interfaces
            End If
        End With
    End Sub

    Private Sub WriteCatalog_DP_Devices(ByRef XMLobj As System.Xml.XmlWriter)
        With XMLobj
            If Not IsNothing(Ctg.DP_Devices) Then
                .WriteStartElement("DP_Devices")
                Dim i As Integer
                For i = 0 To Ctg.DP_Devices.Length - 1
                    .WriteStartElement("DP_Device")
                    .WriteAttributeString("Name", Ctg.DP_Devices(i).Name)
                    Ctg.DP_Devices(i).CatalogInfo.WriteAsElement(XMLobj)
                    .WriteEndElement() ' DP_Device
                Next i
                .WriteEndElement() 'DP_Devices
            End If
        End With
    End Sub

    Private Sub WriteCatalog_PN_Devices(ByRef XMLobj As System.Xml.XmlWriter)
        With XMLobj
            If Not IsNothing(Ctg.PN_Devices) Then
                .WriteStartElement("PN_Devices")
                Dim i As Integer
                For i = 0 To Ctg.PN_Devices.Length - 1
                    .WriteStartElement("PN_Device")
                    .WriteAttributeString("Name", Ctg.PN_Devices(i).Name)
                    Ctg.PN_Devices(i).CatalogInfo.WriteAsElement(XMLobj)
                    .WriteEndElement() ' PN_Device
                Next i
                .WriteEndElement() 'PN_Devices
            End If
        End With
    End Sub

    ''' <summary>
    ''' Like the other sections, plus an Instances list for entries that have instances; each
    ''' instance writes its own content through IODDInstanceWrite inside its Instance element.
    ''' </summary>
    Private Sub WriteCatalog_IOL_Devices(ByRef XMLobj As System.Xml.XmlWriter)
        With XMLobj
            If Not IsNothing(Ctg.IOL_Devices) Then
                .WriteStartElement("IOL_Devices")
                Dim i As Integer
                For i = 0 To Ctg.IOL_Devices.Length - 1
                    .WriteStartElement("IOL_Device")
                    .WriteAttributeString("Name", Ctg.IOL_Devices(i).Name)
                    Ctg.IOL_Devices(i).CatalogInfo.WriteAsElement(XMLobj)
                    If Not IsNothing(Ctg.IOL_Devices(i).Instances) Then
                        .WriteStartElement("Instances")
                        Dim ii As Integer
                        For ii = 0 To Ctg.IOL_Devices(i).Instances.Length - 1
                            .WriteStartElement("Instance")
                            .WriteAttributeString("ID", Ctg.IOL_Devices(i).Instances(ii).ID)
                            .WriteAttributeString("Text", Ctg.IOL_Devices(i).Instances(ii).Text)
                            Ctg.IOL_Devices(i).Instances(ii).IOD_Instance.IODDInstanceWrite(XMLobj)
                            .WriteEndElement() ' Instance
                        Next ii
                        .WriteEndElement() ' Instances
                    End If
                    .WriteEndElement() ' IOL_Device
                Next i
                .WriteEndElement() 'IOL_Devices
            End If
        End With
    End Sub

    ''' <summary>
    ''' Sorts this instance's four arrays in place; it runs before every tree rebuild so that
    ''' siblings appear in vendor-then-product order.
    ''' </summary>
    Private Sub SortCatalog()
        SortCatalog1(PC_Interfaces)
        SortCatalog1(DP_Devices)
        SortCatalog1(PN_Devices)
        SortCatalog1(IOL_Devices)
    End Sub

    ''' <summary>
    ''' Sorts on the text vendor name, a space and the product name, using Array.Sort on a key array
    ''' with the original indexes carried along, then rebuilds the array in that order. Keys "B x"
    ''' and "A y" give Nummer {1, 0}, so entry 1 comes first. The ByRef parameter lets the sorted
    ''' array replace the caller's field.
    ''' </summary>
    Private Sub SortCatalog1(ByRef Devices() As s_Device)
        If IsNothing(Devices) Then Exit Sub

        Dim Nummer(Devices.Length - 1) As Integer
        Dim Sort(Devices.Length - 1) As String
        Dim i As Integer
        For i = 0 To Devices.Length - 1
            Nummer(i) = i
            Sort(i) = Devices(i).CatalogInfo.VendorName & " " & Devices(i).CatalogInfo.ProductName
        Next i
        Array.Sort(Sort, Nummer)
        Dim org(Devices.Length - 1) As s_Device
        For i = 0 To Devices.Length - 1
            org(i) = Devices(Nummer(i))
        Next i
        Devices = org
    End Sub


End Class
