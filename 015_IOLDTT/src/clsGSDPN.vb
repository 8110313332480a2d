' Reads an XML device description for PROFINET and fills the inherited attribute store, the
' Modules list and the SlotDefinitions table from it. Import checks only the file extension and
' passes the work to Import1, which reads the whole file into one string and queries it with path
' expressions. Import1 collects the modules first, each keyed by its ModuleIdentNumber. It then
' resolves the usable-module references of the first device access point to the same numbers and
' has GetSlots expand their AllowedInSlots text. The last stage turns that per-module slot list
' around into one entry per slot, naming every module allowed there.
Option Explicit On
Option Strict On
''' <summary>
''' This class handles the extension of the clsGSD-Class for PROFINET
''' </summary>
Public Class clsGSDPN
    Inherits clsBaseGSD
    ''' <summary>
    ''' Pairs a module's ModuleIdentNumber with the slot numbers GetSlots expanded from its
    ''' AllowedInSlots text; it exists only during one Import1 call.
    ''' </summary>
    Private Structure s_ModuleAllowedInSlots
        Dim Reference As ULong
        Dim Slots() As Integer
    End Structure


    ''' <summary>
    ''' Imports the GSD-File
    ''' </summary>
    ''' <param name="GSD">Path to GSD-File</param>
    ''' <param name="ModulID">Module-ID to import</param>
    ''' <param name="IsSTEP7">Is STEP7 used</param>
    ''' <returns>True if successful</returns>
    Public Overrides Function Import(ByVal GSD As String, ByVal ModulID As String, ByVal IsSTEP7 As Boolean) As Boolean
        ' The extension check ignores case, so "Device.XML" passes; any other ending leaves the
        ' function with its default return of False without touching the file.
        If LCase(Right(GSD, 3)) <> "xml" Then Exit Function

        Return Import1(GSD, ModulID)
    End Function
    Private Function Import1(ByVal GSD As String, ByVal ModulID As String) As Boolean
        ' A missing file or an empty path returns the default False before any state is changed.
        If Dir(GSD) = "" Or GSD = "" Then
            Exit Function
        End If

        Dim GSDContent As String = My.Computer.FileSystem.ReadAllText(GSD)
        Dim Bitmap_Device As String
        Dim VendorName As String
        Dim VendorID As String
        Dim DeviceID As String

        Dim xml As New IOLDT_C.clsXML
        Dim XPath As String
        Dim GraphicFileRef As String
        ' The device picture is found in two hops: the first access point's graphic reference of
        ' Type DeviceSymbol gives a target ID, and the GraphicItem with that ID gives the file
        ' name.
        XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\DeviceAccessPointList\DeviceAccessPointItem(0)\Graphics\GraphicItemRef"
        GraphicFileRef = xml.XmlFindValue(GSDContent, XPath, "Type", "DeviceSymbol", "GraphicItemTarget")
        XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\GraphicsList\GraphicItem"
        Bitmap_Device = xml.XmlFindValue(GSDContent, XPath, "ID", GraphicFileRef, "GraphicFile")
        PutAttribute("Bitmap_Device", Bitmap_Device)

        XPath = "ISO15745Profile\ProfileBody\DeviceIdentity\VendorName"
        VendorName = xml.XmlGetValue(GSDContent, XPath, "Value")
        PutAttribute("Vendor_Name", VendorName)

        XPath = "ISO15745Profile\ProfileBody\DeviceIdentity"
        VendorID = xml.XmlGetValue(GSDContent, XPath, "VendorID")
        DeviceID = xml.XmlGetValue(GSDContent, XPath, "DeviceID")
        PutAttribute("VendorID", VendorID)
        PutAttribute("DeviceID", DeviceID)

        Dim NbOfItems As Integer
        Dim iItem, iText As Integer
        Dim NbOfInputData As Integer
        Dim NbOfOutputData As Integer
        Dim sID As ULong
        Dim sRef As String
        Dim ModuleName As String

        XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem"
        NbOfItems = xml.XmlGetNumberOfElements(GSDContent, XPath)

        For iItem = 0 To NbOfItems - 1

            XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem(" & iItem & ")"
            ' The ident number goes through GetVal and then Val before CULng, so text Val cannot
            ' read becomes 0 and does not throw; the slot table later refers to modules by this
            ' number.
            sID = CULng(Val(IOLDT_C.modCommon.GetVal(xml.XmlGetValue(GSDContent, XPath, "ModuleIdentNumber"))))
            XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem(" & iItem & ")\ModuleInfo\Name"
            sRef = xml.XmlGetValue(GSDContent, XPath, "TextId")

            'Get the modulename
            XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\ExternalTextList\PrimaryLanguage\Text"
            ' The module item does not hold its name directly: its TextId is looked up in the
            ' primary-language text list, and the matching Value is trimmed.
            ModuleName = Trim(xml.XmlFindValue(GSDContent, XPath, "TextId", sRef, "Value"))

            ' Only the first virtual submodule gives the input and output lengths; a missing
            ' Length becomes 0 through Val, and a length above 65535 makes the CUShort below
            ' throw.
            XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem(" & iItem & ")\VirtualSubmoduleList\VirtualSubmoduleItem(0)\IOData\Input\DataItem"
            NbOfInputData = CInt(Val(xml.XmlGetValue(GSDContent, XPath, "Length")))
            XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem(" & iItem & ")\VirtualSubmoduleList\VirtualSubmoduleItem(0)\IOData\Output\DataItem"
            NbOfOutputData = CInt(Val(xml.XmlGetValue(GSDContent, XPath, "Length")))

            ' Modules grows by one element per item and keeps any entries it already held, so each
            ' module is appended in file order.
            If IsNothing(Modules) Then
                ReDim Modules(0)
            Else
                ReDim Preserve Modules(Modules.Length)
            End If
            Modules(Modules.Length - 1).Name = ModuleName
            Modules(Modules.Length - 1).NbOfInputData = CUShort(NbOfInputData)
            Modules(Modules.Length - 1).NbOfOutputData = CUShort(NbOfOutputData)
            Modules(Modules.Length - 1).Reference = sID



        Next

        'Get the AllowedInSlots - Property and there related modules
        Dim s_ModuleAllowedInSlots() As s_ModuleAllowedInSlots = Nothing
        Dim AllowedInSlots As String
        ' Each usable-module reference of the first access point names a ModuleItem by its ID;
        ' that ID is turned into the module's ModuleIdentNumber so these entries match
        ' Modules().Reference.
        XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\DeviceAccessPointList\DeviceAccessPointItem(0)\UseableModules\ModuleItemRef"
        NbOfItems = xml.XmlGetNumberOfElements(GSDContent, XPath)
        For iItem = 0 To NbOfItems - 1
            XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\DeviceAccessPointList\DeviceAccessPointItem(0)\UseableModules\ModuleItemRef(" & iItem & ")"
            Dim ModuleItemTarget As String = xml.XmlGetValue(GSDContent, XPath, "ModuleItemTarget")
            AllowedInSlots = xml.XmlGetValue(GSDContent, XPath, "AllowedInSlots")
            XPath = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem"
            Dim iRef As ULong = CULng(Val(IOLDT_C.modCommon.GetVal(xml.XmlFindValue(GSDContent, XPath, "ID", ModuleItemTarget, "ModuleIdentNumber"))))
            If IsNothing(s_ModuleAllowedInSlots) Then
                ReDim s_ModuleAllowedInSlots(0)
            Else
                ReDim Preserve s_ModuleAllowedInSlots(s_ModuleAllowedInSlots.Length)
            End If
            s_ModuleAllowedInSlots(s_ModuleAllowedInSlots.Length - 1).Reference = iRef
            s_ModuleAllowedInSlots(s_ModuleAllowedInSlots.Length - 1).Slots = GetSlots(AllowedInSlots)
        Next

        'Get the SlotDefinitions and it's related modules
        If IsNothing(s_ModuleAllowedInSlots) = False Then
            Dim SlotSort() As Integer = Nothing
            For i As Integer = 0 To s_ModuleAllowedInSlots.Length - 1
                If IsNothing(s_ModuleAllowedInSlots(i).Slots) = False Then
                    For i2 As Integer = 0 To s_ModuleAllowedInSlots(i).Slots.Length - 1
                        If IsNothing(SlotSort) Then
                            ReDim SlotSort(0)
                            SlotSort(0) = s_ModuleAllowedInSlots(i).Slots(i2)
                        Else
                            Dim SortFound As Boolean = False
                            For i3 As Integer = 0 To SlotSort.Length - 1
                                If SlotSort(i3) = s_ModuleAllowedInSlots(i).Slots(i2) Then
                                    SortFound = True
                                    Exit For
                                End If
                            Next
                            If SortFound = False Then
                                ReDim Preserve SlotSort(SlotSort.Length)
                                SlotSort(SlotSort.Length - 1) = s_ModuleAllowedInSlots(i).Slots(i2)
                                Array.Sort(SlotSort)
                            End If
                        End If
                    Next
                End If
            Next
            ' One SlotDefinitions entry is made per distinct slot, in ascending order, and every
            ' module whose slot list holds that slot is appended to it in usable-module order; in
            ' the example above, slot 2 lists A then B and slot 5 lists only B.
            If IsNothing(SlotSort) = False Then
                For i As Integer = 0 To SlotSort.Length - 1
                    ' ReDim Preserve to index i sizes the table to i+1 entries, so after the loop
                    ' it holds exactly as many entries as SlotSort.
                    ReDim Preserve SlotDefinitions(i)
                    SlotDefinitions(i).Slot = SlotSort(i)
                    For i2 As Integer = 0 To s_ModuleAllowedInSlots.Length - 1
                        If IsNothing(s_ModuleAllowedInSlots(i2).Slots) = False Then
                            For i3 As Integer = 0 To s_ModuleAllowedInSlots(i2).Slots.Length - 1
                                If s_ModuleAllowedInSlots(i2).Slots(i3) = SlotSort(i) Then
                                    'found a match
                                    If IsNothing(SlotDefinitions(i).Modules) Then
                                        ReDim SlotDefinitions(i).Modules(0)
                                    Else
                                        ReDim Preserve SlotDefinitions(i).Modules(SlotDefinitions(i).Modules.Length)
                                    End If
                                    SlotDefinitions(i).Modules(SlotDefinitions(i).Modules.Length - 1) = s_ModuleAllowedInSlots(i2).Reference
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        End If
        ' True is returned even when no modules or slots were found.
        Return True
    End Function
    ''' <summary>
    ''' Expands an AllowedInSlots text of single numbers and from..to ranges, separated by spaces,
    ''' into a sorted array by consuming the text from the left; "1..3 5" yields 1,2,3,5, and an
    ''' empty text yields Nothing.
    ''' </summary>
    Private Function GetSlots(ByVal AllowedInSlots As String) As Integer()
        Dim Slots() As Integer = Nothing
        While AllowedInSlots <> ""
            AllowedInSlots = Trim(AllowedInSlots)
            ' When only one token is left, it is added and the array is returned at once, which
            ' ends the loop.
            If InStr(AllowedInSlots, " ") = 0 And InStr(AllowedInSlots, "..") = 0 Then
                'only 1 information
                If IsNothing(Slots) Then
                    ReDim Slots(0)
                Else
                    ReDim Preserve Slots(Slots.Length)
                End If
                ' Val reads digits up to the first non-numeric character, so a token it cannot
                ' read becomes slot 0.
                Slots(Slots.Length - 1) = CInt(Val(AllowedInSlots))
                Array.Sort(Slots)
                Return Slots
            Else
                ' A range is taken only when the text before the first ".." has no space, that is,
                ' when the range is the leftmost token; in "5 7..9" the branch below peels off the
                ' 5 first, and the next pass expands 7..9.
                If InStr(AllowedInSlots, "..") > 0 AndAlso InStr(Trim(Left(AllowedInSlots, InStr(AllowedInSlots, "..") - 1)), " ") = 0 Then
                    'top level
                    Dim FromNo As Integer = CInt(Val(Left(AllowedInSlots, InStr(AllowedInSlots, "..") - 1)))
                    AllowedInSlots = Trim(Mid(AllowedInSlots, InStr(AllowedInSlots, "..") + 2, AllowedInSlots.Length))
                    Dim ToNo As Integer
                    If InStr(AllowedInSlots, " ") > 0 Then
                        ToNo = CInt(Val(Left(AllowedInSlots, InStr(AllowedInSlots, " ") - 1)))
                        AllowedInSlots = Trim(Mid(AllowedInSlots, InStr(AllowedInSlots, " ") + 1, AllowedInSlots.Length))
                    Else
                        ToNo = CInt(Val(AllowedInSlots))
                        AllowedInSlots = ""
                    End If
                    ' A reversed range such as "3..1" adds nothing, but its text is still
                    ' consumed.
                    If ToNo >= FromNo Then
                        For i As Integer = FromNo To ToNo
                            If IsNothing(Slots) Then
                                ReDim Slots(0)
                            Else
                                ReDim Preserve Slots(Slots.Length)
                            End If
                            Slots(Slots.Length - 1) = i
                        Next
                        Array.Sort(Slots)
                    End If
                Else
                    ' Takes the leftmost number up to the first space and goes on with the trimmed
                    ' rest.
                    If InStr(AllowedInSlots, " ") > 0 Then
                        If IsNothing(Slots) Then
                            ReDim Slots(0)
                        Else
                            ReDim Preserve Slots(Slots.Length)
                        End If
                        Slots(Slots.Length - 1) = CInt(Val(Left(AllowedInSlots, InStr(AllowedInSlots, " ") - 1)))
                        AllowedInSlots = Trim(Mid(AllowedInSlots, InStr(AllowedInSlots, " ") + 1, AllowedInSlots.Length))
                        Array.Sort(Slots)
                    End If
                End If
            End If
        End While
        Return Slots
    End Function
End Class
