' Writes the in-memory device description out through an XmlWriter as nested elements, in a fixed
' order: DocumentInfo, ProfileHeader, ProfileBody, CommNetworkProfile and ExternalTextCollection.
' These are written as siblings, so they land inside whatever element the caller already has open.
' Optional attributes are skipped when their string is empty, and optional collections are skipped
' when their array is Nothing. Repeated substructures go to the WriteIODD* helpers of this class,
' and single elements go to the xLib helpers. IsElementOfList decides which secondary text
' languages are written.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Partial Public Class clsIODD

#Region "Writeback"

    ''' <summary>
    ''' Emits the whole document body in one pass, and every WriteStartElement is paired with a
    ''' later WriteEndElement in strict nesting order. Languages filters only the secondary text
    ''' languages: Nothing writes them all, and a list writes only the matching xml:lang values. The
    ''' primary language is written in every case.
    ''' </summary>
    Private Sub WriteIODDAsElement1(ByRef x As XmlWriter, ByVal Languages() As String)
        Dim i As Int32
        'DocumentInfo
        x.WriteStartElement("DocumentInfo")
        ' The release date goes through xLib.DateToXMLDate rather than ToString, so the attribute
        ' is not left to the current culture's date format.
        x.WriteAttributeString("version", DocumentInfo.version)
        x.WriteAttributeString("releaseDate", xLib.DateToXMLDate(DocumentInfo.releaseDate))
        x.WriteAttributeString("copyright", DocumentInfo.copyright)
        x.WriteEndElement()
        'ProfileHeader
        x.WriteStartElement("ProfileHeader")
        xLib.WriteElementWithValue(x, "ProfileIdentification", ProfileHeader.ProfileIdentification)
        xLib.WriteElementWithValue(x, "ProfileRevision", ProfileHeader.ProfileRevision)
        xLib.WriteElementWithValue(x, "ProfileName", ProfileHeader.ProfileName)
        xLib.WriteElementWithValue(x, "ProfileSource", ProfileHeader.ProfileSource)
        xLib.WriteElementWithValue(x, "ProfileClassID", ProfileHeader.ProfileClassID)
        ' ISO15745Reference is nested inside ProfileHeader. The two WriteEndElement calls that
        ' follow close ISO15745Reference first and then ProfileHeader.
        x.WriteStartElement("ISO15745Reference")
        xLib.WriteElementWithValue(x, "ISO15745Part", ProfileHeader.ISO15745Reference.ISO15745Part)
        xLib.WriteElementWithValue(x, "ISO15745Edition", ProfileHeader.ISO15745Reference.ISO15745Edition)
        xLib.WriteElementWithValue(x, "ProfileTechnology", ProfileHeader.ISO15745Reference.ProfileTechnology)
        x.WriteEndElement()
        x.WriteEndElement()
        'ProfileBody
        x.WriteStartElement("ProfileBody")
        'DeviceIdentity
        x.WriteStartElement("DeviceIdentity")
        ' The numeric identifiers are turned into strings with CStr because WriteAttributeString
        ' accepts only strings.
        x.WriteAttributeString("vendorId", CStr(ProfileBody.DeviceIdentity.vendorId))
        x.WriteAttributeString("vendorName", ProfileBody.DeviceIdentity.vendorName)
        x.WriteAttributeString("deviceId", CStr(ProfileBody.DeviceIdentity.deviceId))
        ' VendorText, VendorUrl and DeviceFamily are always written, whether or not their text
        ' reference is filled.
        xLib.WriteElementWithTextRef(x, "VendorText", ProfileBody.DeviceIdentity.VendorText)
        xLib.WriteElementWithTextRef(x, "VendorUrl", ProfileBody.DeviceIdentity.VendorUrl)
        ' In Visual Basic, comparing Nothing with "" yields equal, so VendorLogo is omitted both
        ' when it is Nothing and when it is empty.
        If ProfileBody.DeviceIdentity.VendorLogo <> "" Then xLib.WriteElementWithName(x, "VendorLogo", ProfileBody.DeviceIdentity.VendorLogo)
        xLib.WriteElementWithTextRef(x, "DeviceFamily", ProfileBody.DeviceIdentity.DeviceFamily)
        x.WriteStartElement("DeviceVariantCollection")
        ' DeviceVariantCollection is read with no Nothing check, so it must be an array here. An
        ' empty array still produces an empty DeviceVariantCollection element.
        For i = 0 To ProfileBody.DeviceIdentity.DeviceVariantCollection.Length - 1
            Dim index As Int32 = i
            x.WriteStartElement("DeviceVariant")
            ' productId is always written. The four attributes after it are written only when they
            ' are non-empty.
            x.WriteAttributeString("productId", ProfileBody.DeviceIdentity.DeviceVariantCollection(index).productId)
            If ProfileBody.DeviceIdentity.DeviceVariantCollection(index).hardwareRevision <> "" Then _
                 x.WriteAttributeString("hardwareRevision", ProfileBody.DeviceIdentity.DeviceVariantCollection(index).hardwareRevision)
            If ProfileBody.DeviceIdentity.DeviceVariantCollection(index).firmwareRevision <> "" Then _
                x.WriteAttributeString("firmwareRevision", ProfileBody.DeviceIdentity.DeviceVariantCollection(index).firmwareRevision)
            If ProfileBody.DeviceIdentity.DeviceVariantCollection(index).deviceSymbol <> "" Then _
                x.WriteAttributeString("deviceSymbol", ProfileBody.DeviceIdentity.DeviceVariantCollection(index).deviceSymbol)
            If ProfileBody.DeviceIdentity.DeviceVariantCollection(index).deviceIcon <> "" Then _
                x.WriteAttributeString("deviceIcon", ProfileBody.DeviceIdentity.DeviceVariantCollection(index).deviceIcon)
            ' ProductName and ProductText follow the attributes, because attributes must be
            ' written before any child element of DeviceVariant.
            xLib.WriteElementWithTextRef(x, "ProductName", ProfileBody.DeviceIdentity.DeviceVariantCollection(index).ProductName)
            xLib.WriteElementWithTextRef(x, "ProductText", ProfileBody.DeviceIdentity.DeviceVariantCollection(index).ProductText)
            x.WriteEndElement()
        Next
        ' These calls close DeviceVariantCollection and then DeviceIdentity.
        x.WriteEndElement()
        x.WriteEndElement()
        'DeviceFunction
        x.WriteStartElement("DeviceFunction")
        Dim ii As Int32
        ' When DatatypeCollection is Nothing, the whole element is left out. An empty array gives
        ' an empty DatatypeCollection element.
        If Not IsNothing(ProfileBody.DeviceFunction.DatatypeCollection) Then
            x.WriteStartElement("DatatypeCollection")
            For ii = 0 To ProfileBody.DeviceFunction.DatatypeCollection.Length - 1
                WriteIODDDatatype(x, ProfileBody.DeviceFunction.DatatypeCollection(ii))
            Next
            x.WriteEndElement()
        End If
        'VariableCollection
        Dim ind As Int32
        ' VariableCollection is always opened. Its three optional child kinds appear in a fixed
        ' order: StdVariableRef, then StdDirectParameterRef, then Variable.
        x.WriteStartElement("VariableCollection")
        If Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
            For i = 0 To ProfileBody.DeviceFunction.VariableCollection.StdVariableRef.Length - 1
                x.WriteStartElement("StdVariableRef")
                ind = i
                x.WriteAttributeString("id", ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ind).id)
                ' fixedLengthRestriction and defaultValue are optional and are dropped when they
                ' are empty or Nothing.
                If ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ind).fixedLengthRestriction <> "" Then _
                    x.WriteAttributeString("fixedLengthRestriction", ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ind).fixedLengthRestriction)
                If ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ind).defaultValue <> "" Then _
                    x.WriteAttributeString("defaultValue", ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ind).defaultValue)
                ' The children of StdVariableRef are written in this order: standard single-value
                ' refs, standard value-range refs, single values, value ranges, then standard
                ' record item refs.
                WriteIODDStdSingleValueRefs(x, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ind).StdSingleValueRef)
                WriteIODDStdValueRangeRefs(x, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ind).StdValueRangeRef)
                WriteIODDSingleValues(x, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ind).SingleValue)
                WriteIODDValueRanges(x, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ind).ValueRange)
                WriteIODDStdRecordItemRefs(x, ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(ind).StdRecordItemRef)
                x.WriteEndElement()
            Next
        End If
        If Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef) Then
            For i = 0 To ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef.Length - 1
                x.WriteStartElement("StdDirectParameterRef")
                ind = i
                ' id and accessRights are written unconditionally for every StdDirectParameterRef.
                x.WriteAttributeString("id", ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(ind).id)
                x.WriteAttributeString("accessRights", ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(ind).accessRights)
                ' Datatype, DatatypeRef and RecordItemInfo are passed on in this order, followed
                ' by the Name text reference.
                WriteIODDDatatype(x, ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(ind).Datatype)
                WriteIODDDatatypeRef(x, ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(ind).DatatypeRef)
                WriteIODDRecordItemInfos(x, ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(ind).RecordItemInfo)
                xLib.WriteElementWithTextRef(x, "Name", ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(ind).Name)
                x.WriteEndElement()
            Next
        End If
        If Not IsNothing(ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For i = 0 To ProfileBody.DeviceFunction.VariableCollection.Variable.Length - 1
                x.WriteStartElement("Variable")
                ind = i
                x.WriteAttributeString("id", ProfileBody.DeviceFunction.VariableCollection.Variable(ind).id)
                ' index is numeric and is converted with CStr before it is written as an
                ' attribute.
                x.WriteAttributeString("index", CStr(ProfileBody.DeviceFunction.VariableCollection.Variable(ind).index))
                x.WriteAttributeString("accessRights", ProfileBody.DeviceFunction.VariableCollection.Variable(ind).accessRights)
                If ProfileBody.DeviceFunction.VariableCollection.Variable(ind).defaultValue <> "" Then _
                    x.WriteAttributeString("defaultValue", ProfileBody.DeviceFunction.VariableCollection.Variable(ind).defaultValue)
                ' dynamic is a Boolean. ToString gives "True" or "False", and LCase turns that
                ' into "true" or "false", so True becomes the attribute value "true".
                x.WriteAttributeString("dynamic", Microsoft.VisualBasic.LCase(ProfileBody.DeviceFunction.VariableCollection.Variable(ind).dynamic.ToString))
                WriteIODDDatatype(x, ProfileBody.DeviceFunction.VariableCollection.Variable(ind).Datatype)
                WriteIODDDatatypeRef(x, ProfileBody.DeviceFunction.VariableCollection.Variable(ind).DatatypeRef)
                WriteIODDRecordItemInfos(x, ProfileBody.DeviceFunction.VariableCollection.Variable(ind).RecordItemInfo)
                xLib.WriteElementWithTextRef(x, "Name", ProfileBody.DeviceFunction.VariableCollection.Variable(ind).Name)
                ' Name is always written. Description is written only when its textId is
                ' non-empty.
                If ProfileBody.DeviceFunction.VariableCollection.Variable(ind).Description.textId <> "" Then _
                    xLib.WriteElementWithTextRef(x, "Description", ProfileBody.DeviceFunction.VariableCollection.Variable(ind).Description)
                x.WriteEndElement()
            Next
        End If
        ' This closes VariableCollection, which was opened before the three optional sections.
        x.WriteEndElement()
        'ProcessDataCollection
        If Not IsNothing(ProfileBody.DeviceFunction.ProcessDataCollection) Then
            x.WriteStartElement("ProcessDataCollection")
            ' Each ProcessData gets its id, then its Condition, then its input and output halves.
            ' Both halves use the same helper, with the element name passed in.
            For i = 0 To ProfileBody.DeviceFunction.ProcessDataCollection.Length - 1
                x.WriteStartElement("ProcessData")
                ind = i
                x.WriteAttributeString("id", ProfileBody.DeviceFunction.ProcessDataCollection(ind).id)
                WriteIODDCondition(x, ProfileBody.DeviceFunction.ProcessDataCollection(ind).Condition)
                WriteIODDProcessDataIO(x, ProfileBody.DeviceFunction.ProcessDataCollection(ind).ProcessDataIn, "ProcessDataIn")
                WriteIODDProcessDataIO(x, ProfileBody.DeviceFunction.ProcessDataCollection(ind).ProcessDataOut, "ProcessDataOut")
                x.WriteEndElement()
            Next
            x.WriteEndElement()
        End If
        'EventCollection
        If Not IsNothing(ProfileBody.DeviceFunction.EventCollection) Then
            x.WriteStartElement("EventCollection")
            For i = 0 To ProfileBody.DeviceFunction.EventCollection.Length - 1
                x.WriteStartElement("Event")
                ind = i
                ' The event code is converted with CStr. type and mode are optional and are
                ' skipped when empty.
                x.WriteAttributeString("code", CStr(ProfileBody.DeviceFunction.EventCollection(ind).code))
                If ProfileBody.DeviceFunction.EventCollection(ind).type <> "" Then x.WriteAttributeString("type", ProfileBody.DeviceFunction.EventCollection(ind).type)
                If ProfileBody.DeviceFunction.EventCollection(ind).mode <> "" Then x.WriteAttributeString("mode", ProfileBody.DeviceFunction.EventCollection(ind).mode)
                xLib.WriteElementWithTextRef(x, "Name", ProfileBody.DeviceFunction.EventCollection(ind).Name)
                ' As with variables, an event's Name is always written, but its Description only
                ' when its textId is set. UI references come last.
                If ProfileBody.DeviceFunction.EventCollection(ind).Description.textId <> "" Then _
                    xLib.WriteElementWithTextRef(x, "Description", ProfileBody.DeviceFunction.EventCollection(ind).Description)
                WriteIODDUIRefs(x, ProfileBody.DeviceFunction.EventCollection(ind).UIRef)
                x.WriteEndElement()
            Next
            x.WriteEndElement()
        End If
        'UserInterface
        x.WriteStartElement("UserInterface")
        'MenuCollection
        If Not IsNothing(ProfileBody.DeviceFunction.UserInterface.MenuCollection) Then
            x.WriteStartElement("MenuCollection")
            For i = 0 To ProfileBody.DeviceFunction.UserInterface.MenuCollection.Length - 1
                x.WriteStartElement("Menu")
                ind = i
                x.WriteAttributeString("id", ProfileBody.DeviceFunction.UserInterface.MenuCollection(ind).id)
                ' Unlike Event and Variable, a Menu's Name is also optional: it is skipped when
                ' its textId is empty.
                If ProfileBody.DeviceFunction.UserInterface.MenuCollection(ind).Name.textId <> "" Then xLib.WriteElementWithTextRef(x, "Name", ProfileBody.DeviceFunction.UserInterface.MenuCollection(ind).Name)
                WriteIODDUIRefs(x, ProfileBody.DeviceFunction.UserInterface.MenuCollection(ind).UIRef)
                x.WriteEndElement()
            Next
            x.WriteEndElement()
        End If
        'ObserverRoleMenuSet
        x.WriteStartElement("ObserverRoleMenuSet")
        xLib.WriteElementWithMenuId(x, "IdentificationMenu", ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.identificationMenuId)
        If ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.parameterMenuId <> "" Then xLib.WriteElementWithMenuId(x, "ParameterMenu", ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.parameterMenuId)
        If ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.observationMenuId <> "" Then xLib.WriteElementWithMenuId(x, "ObservationMenu", ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.observationMenuId)
        If ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.diagnosisMenuId <> "" Then xLib.WriteElementWithMenuId(x, "DiagnosisMenu", ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.diagnosisMenuId)
        x.WriteEndElement()
        'MaintenanceRoleMenuSet
        x.WriteStartElement("MaintenanceRoleMenuSet")
        xLib.WriteElementWithMenuId(x, "IdentificationMenu", ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.identificationMenuId)
        If ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.parameterMenuId <> "" Then xLib.WriteElementWithMenuId(x, "ParameterMenu", ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.parameterMenuId)
        If ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.observationMenuId <> "" Then xLib.WriteElementWithMenuId(x, "ObservationMenu", ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.observationMenuId)
        If ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.diagnosisMenuId <> "" Then xLib.WriteElementWithMenuId(x, "DiagnosisMenu", ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.diagnosisMenuId)
        x.WriteEndElement()
        'SpecialistRoleMenuSet
        x.WriteStartElement("SpecialistRoleMenuSet")
        xLib.WriteElementWithMenuId(x, "IdentificationMenu", ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.identificationMenuId)
        If ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.parameterMenuId <> "" Then xLib.WriteElementWithMenuId(x, "ParameterMenu", ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.parameterMenuId)
        If ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.observationMenuId <> "" Then xLib.WriteElementWithMenuId(x, "ObservationMenu", ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.observationMenuId)
        If ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.diagnosisMenuId <> "" Then xLib.WriteElementWithMenuId(x, "DiagnosisMenu", ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.diagnosisMenuId)
        x.WriteEndElement()

        ' These three calls close UserInterface, DeviceFunction and ProfileBody, in that order.
        ' Each WriteEndElement closes the innermost open element, so removing one would shift
        ' every later element to the wrong level.
        x.WriteEndElement()
        x.WriteEndElement()
        x.WriteEndElement()
        'CommNetworkProfile
        x.WriteStartElement("CommNetworkProfile")
        ' The xsitype value is written as an attribute and also picks the branch below.
        x.WriteAttributeString("xsi:type", CommNetworkProfile.xsitype)
        ' Only the value "IOLinkCommNetworkProfileT" adds iolinkRevision and TransportLayers. Any
        ' other value leaves CommNetworkProfile holding just its type attribute.
        Select Case CommNetworkProfile.xsitype
            Case "IOLinkCommNetworkProfileT"
                x.WriteAttributeString("iolinkRevision", CommNetworkProfile.iolinkRevision)
                x.WriteStartElement("TransportLayers")
                x.WriteStartElement("PhysicalLayer")
                ' physics, baudrate and minCycleTime are optional strings and are skipped when
                ' empty.
                If CommNetworkProfile.TransportLayers.PhysicalLayer.physics <> "" Then x.WriteAttributeString("physics", CommNetworkProfile.TransportLayers.PhysicalLayer.physics)
                If CommNetworkProfile.TransportLayers.PhysicalLayer.baudrate <> "" Then x.WriteAttributeString("baudrate", CommNetworkProfile.TransportLayers.PhysicalLayer.baudrate)
                If CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime <> "" Then x.WriteAttributeString("minCycleTime", CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime)
                ' sioSupported is lowercased the same way as dynamic, so False is written as
                ' "false".
                x.WriteAttributeString("sioSupported", Microsoft.VisualBasic.LCase(CommNetworkProfile.TransportLayers.PhysicalLayer.sioSupported.ToString))
                x.WriteEndElement()
                ' These calls close PhysicalLayer and then TransportLayers. CommNetworkProfile
                ' itself is closed after End Select, so every branch closes it.
                x.WriteEndElement()
        End Select
        x.WriteEndElement()
        'ExternalTextCollection
        x.WriteStartElement("ExternalTextCollection")
        x.WriteStartElement("PrimaryLanguage")
        ' The first entry of Language is treated as the primary language. It is written as
        ' PrimaryLanguage with all its texts, whatever Languages contains.
        Dim pri As Int32 = 0
        Dim t As Int32
        x.WriteAttributeString("xml:lang", ExternalTextCollection.Language(pri).xmllang)
        ' Each text entry becomes a Text element with an id and a value attribute. No entries are
        ' skipped or filtered.
        For t = 0 To ExternalTextCollection.Language(0).Text.Length - 1
            Dim index As Int32 = t
            x.WriteStartElement("Text")
            x.WriteAttributeString("id", ExternalTextCollection.Language(pri).Text(index).id)
            x.WriteAttributeString("value", ExternalTextCollection.Language(pri).Text(index).value)
            x.WriteEndElement()
        Next
        x.WriteEndElement()
        If Not IsNothing(ExternalTextCollection.Language) Then
            ' The secondary languages start at index 1, so the primary language is not written a
            ' second time as a Language element.
            For t = 1 To ExternalTextCollection.Language.Length - 1
                ' Or evaluates both operands, which causes no harm because IsElementOfList returns
                ' False for a Nothing list. For example, Languages {"DE"} and xml:lang "de" both
                ' lowercase to "de", so that language is written, while "fr" is skipped.
                If IsNothing(Languages) Or IsElementOfList(Languages, ExternalTextCollection.Language(t).xmllang) Then
                    x.WriteStartElement("Language")
                    Dim index As Int32 = t
                    x.WriteAttributeString("xml:lang", ExternalTextCollection.Language(index).xmllang)
                    ' ind is reused here as the loop variable over this language's texts.
                    For ind = 0 To ExternalTextCollection.Language(t).Text.Length - 1
                        Dim indexII As Int32 = ind
                        x.WriteStartElement("Text")
                        x.WriteAttributeString("id", ExternalTextCollection.Language(index).Text(indexII).id)
                        x.WriteAttributeString("value", ExternalTextCollection.Language(index).Text(indexII).value)
                        x.WriteEndElement()
                    Next
                    x.WriteEndElement()
                End If
            Next
        End If
        ' This closes ExternalTextCollection, the last of the sibling elements this method writes.
        x.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Returns True when any entry of s equals match, ignoring case; both sides are lowercased with
    ''' LCase before comparing. A Nothing list or no match returns False. An empty but non-Nothing
    ''' Languages array therefore makes the writer emit no secondary languages at all.
    ''' </summary>
    Private Function IsElementOfList(ByVal s() As String, ByVal match As String) As Boolean
        Dim i As Int32
        If Not IsNothing(s) Then
            For i = 0 To s.Length - 1
                If LCase(s(i)) = LCase(match) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function


#End Region


End Class
