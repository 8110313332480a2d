''' <summary>
''' Reads a device description XML file and fills a clsGSDdata object with the device picture,
''' vendor and device IDs, one module record per ModuleItem, and slot definitions. Import walks the
''' XML through the xLib helpers, first collecting modules in document order, then turning each
''' usable-module reference's AllowedInSlots text into slot numbers with GetSlots. It then builds a
''' sorted list of every distinct slot and, for each one, the ident numbers of the modules allowed
''' there. Modules and slot definitions are linked only by the module ident number. The modules
''' array is extended, not reset, so repeated imports into the same object append.
''' </summary>
Public Class clsGSDML
    ''' <summary>
    ''' Turns ModuleIdentNumber text into ULong values, both for the module list and for the slot
    ''' table.
    ''' </summary>
    Private DT As clsDataTypes
    Public Sub New()
        DT = New clsDataTypes
    End Sub
    ''' <summary>
    ''' Pairs one module ident number with the slot numbers parsed from its AllowedInSlots text. It
    ''' is only used inside Import.
    ''' </summary>
    Private Structure s_ModuleAllowedInSlots
        Dim Reference As ULong
        Dim Slots() As Integer
    End Structure

    ''' <summary>
    ''' Returns 1 when the path is empty or Dir finds no such file, otherwise 0 after filling
    ''' GSDdata. GSDdata is passed ByRef, but only its contents are changed.
    ''' </summary>
    Public Function Import(ByVal GSD As String, ByVal ModulID As String, ByRef GSDdata As clsGSDdata) As Integer
        Dim tree As String
        Dim x As String
        Dim deviceID As String
        If Dir(GSD) = "" Or GSD = "" Then Return 1
        'read file
        x = My.Computer.FileSystem.ReadAllText(GSD)
        tree = "ISO15745Profile\ProfileBody\ApplicationProcess\DeviceAccessPointList\DeviceAccessPointItem(0)\Graphics\GraphicItemRef"
        ' The device symbol is found in two steps: the first access point's GraphicItemRef with
        ' Type DeviceSymbol gives a target ID, and the GraphicItem with that ID gives the file
        ' name.
        Dim GraphicItemTarget As String = xLib.XmlFindValue(x, tree, "Type", "DeviceSymbol", "GraphicItemTarget")
        tree = "ISO15745Profile\ProfileBody\ApplicationProcess\GraphicsList\GraphicItem"
        Dim pic = xLib.XmlFindValue(x, tree, "ID", GraphicItemTarget, "GraphicFile")
        GSDdata.PutAttribute("Bitmap_Device", pic)
        '## get vendor name
        tree = "ISO15745Profile\ProfileBody\DeviceIdentity\VendorName"
        Dim VendorName As String = xLib.XmlGetValue(x, tree, "Value")
        GSDdata.PutAttribute("Vendor_Name", VendorName)

        '## get vendor ID
        tree = "ISO15745Profile\ProfileBody\DeviceIdentity"
        Dim VendorID As String = xLib.XmlGetValue(x, tree, "VendorID")
        deviceID = xLib.XmlGetValue(x, tree, "DeviceID")
        GSDdata.PutAttribute("VendorID", VendorID)
        GSDdata.PutAttribute("DeviceID", deviceID)

        '## get module list
        tree = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem"
        Dim Count As Integer = xLib.XmlGetNumberOfElements(x, tree)
        For Id As Integer = 0 To Count - 1
            tree = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem(" & Id & ")"
            ' The ident number read here is the key that slot definitions later use to refer to
            ' this module.
            Dim ModuleReference As ULong = DT.GetVal(xLib.XmlGetValue(x, tree, "ModuleIdentNumber"))
            tree = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem(" & Id & ")\ModuleInfo\Name"
            Dim ModName = xLib.XmlGetValue(x, tree, "TextId")
            tree = "ISO15745Profile\ProfileBody\ApplicationProcess\ExternalTextList\PrimaryLanguage\Text"
            ' ModuleInfo holds only a TextId, so the readable name comes from the primary-language
            ' text entry with the same TextId.
            Dim ModuleName As String = Trim(xLib.XmlFindValue(x, tree, "TextId", ModName, "Value"))

            '## Getlength of user defined data
            tree = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem(" & Id & ")\VirtualSubmoduleList\VirtualSubmoduleItem(0)\IOData\Input\DataItem"
            ' The length is read only under the first virtual submodule. Val yields 0 for an empty
            ' or non-numeric result, so a module without input or output data gets 0.
            Dim NoOfInputData As Integer = Val(xLib.XmlGetValue(x, tree, "Length"))
            tree = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem(" & Id & ")\VirtualSubmoduleList\VirtualSubmoduleItem(0)\IOData\Output\DataItem"
            Dim NoOfOutputData As Integer = Val(xLib.XmlGetValue(x, tree, "Length"))
            ' The array grows by one element per module, and its last element is filled next.
            ' Existing entries are preserved.
            If IsNothing(GSDdata.GSDdata.Modules) Then
                ReDim GSDdata.GSDdata.Modules(0)
            Else
                ReDim Preserve GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length)
            End If
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).Name = ModuleName
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfInputData = NoOfInputData
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).NbOfOutputData = NoOfOutputData
            GSDdata.GSDdata.Modules(GSDdata.GSDdata.Modules.Length - 1).Reference = ModuleReference
        Next
        '## get slot definitions
        Dim moduleSlots() As s_ModuleAllowedInSlots = Nothing

        tree = "ISO15745Profile\ProfileBody\ApplicationProcess\DeviceAccessPointList\DeviceAccessPointItem(0)\UseableModules\ModuleItemRef"
        Count = xLib.XmlGetNumberOfElements(x, tree)
        Dim allowedInSlots As String
        Dim ModuleItemTarget As String
        For i As Integer = 0 To Count - 1
            Dim ModuleReference As ULong
            '## get allowed modules in slots
            tree = "ISO15745Profile\ProfileBody\ApplicationProcess\DeviceAccessPointList\DeviceAccessPointItem(0)\UseableModules\ModuleItemRef(" & i & ")"
            ModuleItemTarget = xLib.XmlGetValue(x, tree, "ModuleItemTarget")
            allowedInSlots = xLib.XmlGetValue(x, tree, "AllowedInSlots")

            '## get ModuleIdentNumber
            tree = "ISO15745Profile\ProfileBody\ApplicationProcess\ModuleList\ModuleItem"
            ' ModuleItemTarget holds a module's ID, not its ident number. So the ident number is
            ' looked up in the module list, giving the same key stored in Modules().Reference.
            ModuleReference = DT.GetVal(xLib.XmlFindValue(x, tree, "ID", ModuleItemTarget, "ModuleIdentNumber"))
            If IsNothing(moduleSlots) Then
                ReDim moduleSlots(0)
            Else
                ReDim Preserve moduleSlots(moduleSlots.Length)
            End If
            moduleSlots(moduleSlots.Length - 1).Reference = ModuleReference
            moduleSlots(moduleSlots.Length - 1).Slots = GetSlots(allowedInSlots)
        Next
        If Not IsNothing(moduleSlots) Then
            ' Collects each distinct slot number across all modules. Example: module A allows
            ' {1,2} and module B allows {2,3}, giving {1,2,3}.
            Dim avaiableSlots() As Integer = Nothing
            For i As Integer = 0 To moduleSlots.Length - 1
                If Not IsNothing(moduleSlots(i).Slots) Then
                    For i2 As Integer = 0 To moduleSlots(i).Slots.Length - 1
                        If IsNothing(avaiableSlots) Then
                            ReDim avaiableSlots(0)
                            avaiableSlots(0) = moduleSlots(i).Slots(i2)
                        Else
                            Dim exists As Boolean = False
                            For i3 As Integer = 0 To avaiableSlots.Length - 1
                                If avaiableSlots(i3) = moduleSlots(i).Slots(i2) Then
                                    exists = True
                                    Exit For
                                End If
                            Next
                            If Not exists Then
                                ReDim Preserve avaiableSlots(avaiableSlots.Length)
                                avaiableSlots(avaiableSlots.Length - 1) = moduleSlots(i).Slots(i2)
                                ' Sorting after each insert keeps the list ascending, so slot
                                ' definitions come out in slot order.
                                Array.Sort(avaiableSlots)
                            End If
                        End If
                    Next
                End If
            Next
            If Not IsNothing(avaiableSlots) Then
                For i As Integer = 0 To avaiableSlots.Length - 1
                    ' Index i of SlotDefinitions matches index i of avaiableSlots, so the array
                    ' grows one element per distinct slot.
                    ReDim Preserve GSDdata.GSDdata.SlotDefinitions(i)
                    GSDdata.GSDdata.SlotDefinitions(i).Slot = avaiableSlots(i)
                    ' Scans every module's slots for this slot number. With the example above,
                    ' slot 2 gets the Modules list {A, B}, and slots 1 and 3 get one module each.
                    For i2 As Integer = 0 To moduleSlots.Length - 1
                        If Not IsNothing(moduleSlots(i2).Slots) Then
                            For i3 As Integer = 0 To moduleSlots(i2).Slots.Length - 1
                                If moduleSlots(i2).Slots(i3) = avaiableSlots(i) Then
                                    If IsNothing(GSDdata.GSDdata.SlotDefinitions(i).Modules) Then
                                        ReDim GSDdata.GSDdata.SlotDefinitions(i).Modules(0)
                                    Else
                                        ReDim Preserve GSDdata.GSDdata.SlotDefinitions(i).Modules(GSDdata.GSDdata.SlotDefinitions(i).Modules.Length)
                                    End If
                                    GSDdata.GSDdata.SlotDefinitions(i).Modules(GSDdata.GSDdata.SlotDefinitions(i).Modules.Length - 1) = moduleSlots(i2).Reference
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        End If
        ' LCase makes the comparison independent of the case used for hex digits in the file.
        Dim VendorDeviceID As String = LCase(VendorID & "-" & deviceID)
        If VendorDeviceID = "0x0378-0x0201" Then
            ' Names are applied only when exactly 17 slot definitions exist, which matches the 17
            ' entries in Names.
            If GSDdata.GSDdata.SlotDefinitions.Length = 17 Then
                Dim Names() As String = {"SIO Process Data", "Port 0 Pin 4", "Port 1 Pin 4", "Port 2 Pin 4", "Port 3 Pin 4", "Port 4 Pin 4", "Port 5 Pin 4", "Port 6 Pin 4", "Port 7 Pin 4", "Port 0 Pin 2", "Port 1 Pin 2", "Port 2 Pin 2", "Port 3 Pin 2", "Port 4 Pin 2", "Port 5 Pin 2", "Port 6 Pin 2", "Port 7 Pin 2"}
                For i As Integer = 0 To 16
                    GSDdata.GSDdata.SlotDefinitions(i).Name = Names(i)
                Next
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Parses AllowedInSlots text made of space-separated single numbers and "a..b" ranges into an
    ''' ascending array. It returns Nothing for empty input. Example: "2 4..6" gives 2 from the
    ''' space branch, then the range branch adds 4, 5 and 6, so the result is {2,4,5,6}.
    ''' </summary>
    Private Function GetSlots(ByVal AllowedInSlots As String) As Integer()
        Dim Slots() As Integer = Nothing
        ' Each pass consumes one token or range from the front of the string until nothing is
        ' left.
        Do While AllowedInSlots <> ""
            AllowedInSlots = Trim(AllowedInSlots)
            ' A last token with no space and no range is added, and the result is returned at
            ' once. Example: "1..3 5" gives {1,2,3}, then 5 arrives here, returning {1,2,3,5}.
            If InStr(AllowedInSlots, " ") = 0 And InStr(AllowedInSlots, "..") = 0 Then
                If IsNothing(Slots) Then
                    ReDim Slots(0)
                Else
                    ReDim Preserve Slots(Slots.Length)
                End If
                Slots(Slots.Length - 1) = Val(AllowedInSlots)
                Array.Sort(Slots)
                Return Slots

            ElseIf InStr(AllowedInSlots, "..") > 0 AndAlso InStr(Trim(Left(AllowedInSlots, InStr(AllowedInSlots, "..") - 1)), " ") = 0 Then
                Dim Lower As Integer = Val(Left(AllowedInSlots, InStr(AllowedInSlots, "..") - 1))
                AllowedInSlots = Trim(Mid(AllowedInSlots, InStr(AllowedInSlots, "..") + 2, AllowedInSlots.Length))
                Dim Upper As Integer
                ' The upper bound ends at the next space if there is one; the rest stays for later
                ' passes.
                If InStr(AllowedInSlots, " ") > 0 Then
                    Upper = Val(Left(AllowedInSlots, InStr(AllowedInSlots, " ") - 1))
                    AllowedInSlots = Trim(Mid(AllowedInSlots, InStr(AllowedInSlots, " ") + 1, AllowedInSlots.Length))
                Else
                    Upper = Val(AllowedInSlots)
                    AllowedInSlots = ""
                End If
                ' A reversed range such as "5..3" adds nothing but is still consumed.
                If Upper >= Lower Then
                    For i As Integer = Lower To Upper
                        If IsNothing(Slots) Then
                            ReDim Slots(0)
                        Else
                            ReDim Preserve Slots(Slots.Length)
                        End If
                        Slots(Slots.Length - 1) = i
                    Next
                    Array.Sort(Slots)
                End If
            ElseIf InStr(AllowedInSlots, " ") > 0 Then
                If IsNothing(Slots) Then
                    ReDim Slots(0)
                Else
                    ReDim Preserve Slots(Slots.Length)
                End If
                ' Takes the leading number and leaves the rest for the next pass.
                Slots(Slots.Length - 1) = Val(Left(AllowedInSlots, InStr(AllowedInSlots, " ") - 1))
                AllowedInSlots = Trim(Mid(AllowedInSlots, InStr(AllowedInSlots, " ") + 1, AllowedInSlots.Length))
                Array.Sort(Slots)
            End If
        Loop
        Return Slots
    End Function
End Class
