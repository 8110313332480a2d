' Populates this object's IODD model from an XML document held in a string, using path queries
' such as "IODevice\ProfileBody\...". It walks the sections in a fixed order: document info,
' profile header, device identity and variants, datatypes, variables, process data, events, menus
' and role menu sets, communication profile, and finally the texts. For each repeated element it
' first counts the matches, then reads each one by a zero-based "(i)" suffix and grows the target
' array one slot at a time with ReDim Preserve. Nested parts are handed to the ReadIODD... helpers
' along with the same XML string and the element's path, and those helpers fill the passed member.
' Image file names found along the way are passed to AddToAssociatedFiles, which builds up the
' caller's AssociatedFiles array.
Option Strict Off
Option Explicit On

Partial Public Class clsIODD

    ' <summary>
    ' All information for a single file.
    ' </summary>

#Region "Read IODD Element"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Reads in the IODD Description File from XML Format
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Function ReadIODDAsElement(ByRef sIODD As String, ByRef AssociatedFiles() As s_AssociatedFiles) As clsErr.Code
        ' 
        '<DocumentInfo 
        '           version="1.0.1" 
        '           releaseDate="2010-01-08T20:02:00+01:00" 
        '           copyright="something about elnero" 
        '<ProfileHeader
        '           <ProfileIdentification>IO Device Profile<\ProfileIdentification>
        '           <ProfileRevision>1.1<\ProfileRevision>
        '           <ProfileName>ELNERO's special feature<\ProfileName>
        '           <ProfileSource>ELNERO GmbH<\ProfileSource>
        '           <ProfileClassID>Device</ProfileClassID>
        '           <ISO15745Reference>
        '                      <ISO15745Part>4</ISO15745Part>
        '                      <ISO15745Edition>1</ISO15745Edition>
        '                      <ProfileTechnology>IOLink</ProfileTechnology>
        '           <\ISO15745Reference>
        '<ProfileBody>
        '           <DeviceIdentity vendorId="123" vendorName="ELNERO GmbH" deviceId="1234">
        '                      <VendorText textId="TI_ELNEROText"/>
        '                      <VendorUrl textId="TI_VendorURL"/>
        '                      <VendorLogo name="logo.gif"/>
        '                      <DeviceFamily textId="TI_ELNERO"/>
        '                      <DeviceVariantCollection>
        '                                  <DeviceVariant productId="Feature001" hardwareRevision="H0" firmwareRevision="FW0">
        '                                             <DeviceSymbol name="symbol.gif"/>
        '                                             <DeviceIcon name="icon.gif"/>
        '                                             <ProductName textId="TI_ProductName"/>
        '                                             <ProductText textId="TI_ProductText"/>
        '                                  </DeviceVariant>
        '                      </DeviceVariantCollection>
        '           </DeviceIdentity>
        '</ProfileBody>
        '<ExternalTextCollection>
        '           <PrimaryLanguage xml:lang="en">
        '                      <Text id="TI_ELNEROText" value="www.ioddfinder.com"/>
        '           </PrimaryLanguage>
        '</ExternalTextCollection>

        Const IODEVICE As String = "IODevice"
        ' k, m, o, p and q are only ever copies of a loop counter, or the constant 0 for the
        ' primary language, so each one indexes the element that its loop is currently reading.
        Dim i As Integer
        Dim k As Integer
        Dim m As Integer
        Dim n As Integer
        Dim o As Integer
        Dim p As Integer
        Dim q As Integer
        ' iMaxElements is reused for every section's element count and is overwritten before each
        ' loop. iMaxTexts holds the text count for one translated language at a time.
        Dim iMaxElements As Integer
        Dim iMaxTexts As Integer
        ' xElement is the path handed to xLib. It is rebuilt before every read block, and inside
        ' loops it gains a "(index)" suffix to pick out one of several elements that share a name.
        Dim xElement As String
        Dim sTemp As String

        '*******************************************************************************************************************
        '***********************************************    DocumentInfo   *************************************************
        '*******************************************************************************************************************

        xElement = IODEVICE & "\DocumentInfo"

        '    <DocumentInfo 
        '               version="1.0.1" 
        '               releaseDate="2010-01-08T20:02:00+01:00" 
        '               copyright="something about elnero" 

        Me.DocumentInfo.version = xLib.XmlGetValue(sIODD, xElement, "version")

        'Default value for xml attribute releaseDate.
        sTemp = xLib.XmlGetValue(sIODD, xElement, "releaseDate")
        ' A missing releaseDate attribute gives an empty string, and the code then falls back to a
        ' fixed date string. That way releaseDate always receives a value parsed by
        ' GetDateAndTimeFromString and never an empty input.
        If sTemp <> "" Then
            Me.DocumentInfo.releaseDate = GetDateAndTimeFromString(sTemp)
        Else
            Me.DocumentInfo.releaseDate = GetDateAndTimeFromString("1.1.2000")
        End If

        Me.DocumentInfo.copyright = xLib.XmlGetValue(sIODD, xElement, "copyright")

        '*******************************************************************************************************************
        '***********************************************    ProfileHeader   ************************************************
        '*******************************************************************************************************************

        xElement = IODEVICE & "\ProfileHeader"

        '<ProfileHeader
        '               <ProfileIdentification>IO Device Profile<\ProfileIdentification>
        '               <ProfileRevision>1.1<\ProfileRevision>
        '               <ProfileName>ELNERO's special feature<\ProfileName>
        '               <ProfileSource>ELNERO GmbH<\ProfileSource>
        '               <ProfileClassID>Device</ProfileClassID>
        '               <ISO15745Reference>
        '                          <ISO15745Part>4</ISO15745Part>
        '                          <ISO15745Edition>1</ISO15745Edition>
        '                          <ProfileTechnology>IOLink</ProfileTechnology>
        '               <\ISO15745Reference>

        Me.ProfileHeader.ProfileIdentification = xLib.XmlGetValue(sIODD, xElement & "\ProfileIdentification", "")
        ' As the sample above shows, the header fields are given as element content rather than
        ' attributes. For that reason each of these reads passes an empty attribute name.
        Me.ProfileHeader.ProfileRevision = xLib.XmlGetValue(sIODD, xElement & "\ProfileRevision", "")
        Me.ProfileHeader.ProfileName = xLib.XmlGetValue(sIODD, xElement & "\ProfileName", "")
        Me.ProfileHeader.ProfileSource = xLib.XmlGetValue(sIODD, xElement & "\ProfileSource", "")
        Me.ProfileHeader.ProfileClassID = xLib.XmlGetValue(sIODD, xElement & "\ProfileClassID", "")

        xElement = IODEVICE & "\ProfileHeader\ISO15745Reference"
        ' Val turns the numeric header values into numbers and yields 0 when the element is
        ' missing or not numeric. For example, "4" gives 4 and "" gives 0.
        Me.ProfileHeader.ISO15745Reference.ISO15745Part = Val(xLib.XmlGetValue(sIODD, xElement & "\ISO15745Part", ""))
        Me.ProfileHeader.ISO15745Reference.ISO15745Edition = Val(xLib.XmlGetValue(sIODD, xElement & "\ISO15745Edition", ""))
        Me.ProfileHeader.ISO15745Reference.ProfileTechnology = xLib.XmlGetValue(sIODD, xElement & "\ProfileTechnology", "")

        '****************************************************************************************************************
        '***********************************************    ProfileBody   ***************************************************
        '****************************************************************************************************************

        xElement = IODEVICE & "\ProfileBody\DeviceIdentity"

        '         <DeviceIdentity vendorId="1" vendorName="" deviceId="12">
        '                    <VendorText textId="TI_ELNEROText"/>
        '                    <VendorUrl textId="TI_VendorURL"/>
        '                    <VendorLogo name="logo.gif"/>
        '                    <DeviceFamily textId="TI_ELNERO"/>
        '                    <DeviceVariantCollection>
        '                                <DeviceVariant productId="Feature001" hardwareRevision="H0" firmwareRevision="FW0">
        '                                           <DeviceSymbol name="symbol.gif"/>
        '                                           <DeviceIcon name="icon.gif"/>
        '                                           <ProductName textId="TI_ProductName"/>
        '                                           <ProductText textId="TI_ProductText"/>
        '                                </DeviceVariant>
        '                    </DeviceVariantCollection>
        '         </DeviceIdentity>

        Me.ProfileBody.DeviceIdentity.vendorId = Val(xLib.XmlGetValue(sIODD, xElement, "vendorId"))
        ' vendorId and deviceId go through Val, so "1234" becomes 1234 and a missing attribute
        ' becomes 0. vendorName stays text.
        Me.ProfileBody.DeviceIdentity.vendorName = xLib.XmlGetValue(sIODD, xElement, "vendorName")
        Me.ProfileBody.DeviceIdentity.deviceId = Val(xLib.XmlGetValue(sIODD, xElement, "deviceId"))
        ' VendorText, VendorUrl and DeviceFamily store only their textId keys. The actual strings
        ' are looked up later in the ExternalTextCollection that is read at the end of this
        ' function.
        Me.ProfileBody.DeviceIdentity.VendorText.textId = xLib.XmlGetValue(sIODD, xElement & "\VendorText", "textId")
        Me.ProfileBody.DeviceIdentity.VendorUrl.textId = xLib.XmlGetValue(sIODD, xElement & "\VendorUrl", "textId")
        ' VendorLogo keeps the file name from the child element's name attribute. That name is
        ' then passed on so it can be gathered with the other associated files.
        Me.ProfileBody.DeviceIdentity.VendorLogo = xLib.XmlGetValue(sIODD, xElement & "\VendorLogo", "name")
        ' AssociatedFiles is ByRef, so every call made while reading grows the caller's own list.
        ' The logo, symbol and icon names are all collected into it.
        Call AddToAssociatedFiles(Me.ProfileBody.DeviceIdentity.VendorLogo, AssociatedFiles, clsErr.Code.ok)
        Me.ProfileBody.DeviceIdentity.DeviceFamily.textId = xLib.XmlGetValue(sIODD, xElement & "\DeviceFamily", "textId")

        xElement = IODEVICE & "\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant"

        ' The number of DeviceVariant elements sets how many entries DeviceVariantCollection will
        ' get. When it is zero the loop body never runs, and the array is left as it was before
        ' the call.
        iMaxElements = xLib.XmlGetNumberOfElements(sIODD, xElement)
        'this should be 1 as we currently don't support more than 1 DeviceVariant


        For i = 0 To iMaxElements - 1
            ' Redimensioning to index i on each pass makes the array exactly iMaxElements long
            ' once the loop ends. For example, 3 variants give bounds 0 to 2. Preserve keeps the
            ' entries that earlier passes filled in.
            ReDim Preserve Me.ProfileBody.DeviceIdentity.DeviceVariantCollection(i)
            k = i
            ' The unindexed path counts the elements, and this indexed path, for example
            ' "...\DeviceVariant(0)", selects one of them. Loop indices run from 0 to count - 1.
            xElement = IODEVICE & "\ProfileBody\DeviceIdentity\DeviceVariantCollection\DeviceVariant" & "(" & i & ")"

            Me.ProfileBody.DeviceIdentity.DeviceVariantCollection(k).productId = xLib.XmlGetValue(sIODD, xElement, "productId")
            Me.ProfileBody.DeviceIdentity.DeviceVariantCollection(k).hardwareRevision = xLib.XmlGetValue(sIODD, xElement, "hardwareRevision")
            Me.ProfileBody.DeviceIdentity.DeviceVariantCollection(k).firmwareRevision = xLib.XmlGetValue(sIODD, xElement, "firmwareRevision")
            ' The symbol and icon names are read as attributes of DeviceVariant, and each one is
            ' also registered as an associated file.
            Me.ProfileBody.DeviceIdentity.DeviceVariantCollection(k).deviceSymbol = xLib.XmlGetValue(sIODD, xElement, "deviceSymbol")
            Call AddToAssociatedFiles(Me.ProfileBody.DeviceIdentity.DeviceVariantCollection(k).deviceSymbol, AssociatedFiles, clsErr.Code.ok)
            Me.ProfileBody.DeviceIdentity.DeviceVariantCollection(k).deviceIcon = xLib.XmlGetValue(sIODD, xElement, "deviceIcon")
            Call AddToAssociatedFiles(Me.ProfileBody.DeviceIdentity.DeviceVariantCollection(k).deviceIcon, AssociatedFiles, clsErr.Code.ok)
            Me.ProfileBody.DeviceIdentity.DeviceVariantCollection(k).ProductName.textId = xLib.XmlGetValue(sIODD, xElement & "\ProductName", "textId")
            Me.ProfileBody.DeviceIdentity.DeviceVariantCollection(k).ProductText.textId = xLib.XmlGetValue(sIODD, xElement & "\ProductText", "textId")
        Next i

        '****************************************************************************************************************
        '***********************************************    DeviceFunction   ***************************************************
        '****************************************************************************************************************

        '*************************************************************************************************
        '***********************************  DatatypeCollection   ***************************************
        '*************************************************************************************************

        xElement = IODEVICE & "\ProfileBody\DeviceFunction\DatatypeCollection\Datatype"
        ' Datatype entries are read one after another. ReadIODDDatatype gets the indexed path and
        ' fills the array slot that ReDim Preserve has just created.
        iMaxElements = xLib.XmlGetNumberOfElements(sIODD, xElement)

        For j As Integer = 0 To iMaxElements - 1
            ReDim Preserve Me.ProfileBody.DeviceFunction.DatatypeCollection(j)
            xElement = IODEVICE & "\ProfileBody\DeviceFunction\DatatypeCollection\Datatype" & "(" & j & ")"
            ' The slot must exist before the call, so the ReDim on the line above has to come
            ' first. Otherwise indexing DatatypeCollection(j) fails.
            Call ReadIODDDatatype(sIODD, xElement, Me.ProfileBody.DeviceFunction.DatatypeCollection(j))
        Next j


        '*************************************************************************************************
        '***********************************  VariableCollection   **************************************
        '*************************************************************************************************

        xElement = IODEVICE & "\ProfileBody\DeviceFunction\VariableCollection\StdVariableRef"
        ' StdVariableRef elements are counted under VariableCollection. Each one gets its own slot
        ' with id, defaultValue and fixedLengthRestriction kept as strings.
        iMaxElements = xLib.XmlGetNumberOfElements(sIODD, xElement)

        For j As Integer = 0 To iMaxElements - 1
            ReDim Preserve Me.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(j)
            k = j
            xElement = IODEVICE & "\ProfileBody\DeviceFunction\VariableCollection\StdVariableRef" & "(" & j & ")"

            Me.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(k).id = xLib.XmlGetValue(sIODD, xElement, "id")
            Me.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(k).defaultValue = xLib.XmlGetValue(sIODD, xElement, "defaultValue")
            Me.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(k).fixedLengthRestriction = xLib.XmlGetValue(sIODD, xElement, "fixedLengthRestriction")

            ' All five helper calls get the same StdVariableRef path. Each helper looks for its
            ' own child element kind below that path and fills the matching array member of the
            ' entry.
            Call ReadIODDStdSingleValueRefs(sIODD, xElement, Me.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(k).StdSingleValueRef)
            Call ReadIODDStdValueRangeRefs(sIODD, xElement, Me.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(k).StdValueRangeRef)
            Call ReadIODDSingleValues(sIODD, xElement, Me.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(k).SingleValue)
            Call ReadIODDValueRanges(sIODD, xElement, Me.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(k).ValueRange)
            Call ReadIODDStdRecordItemRefs(sIODD, xElement, Me.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(k).StdRecordItemRef)
        Next j

        '          <VariableCollection>
        '                     <StdDirectParameterRef id="FI-ObservationGroup" accessRights="ro" dynamic="true">
        '                                <Name textId="TI_FI-ObservationGroupHeading"/>
        '                                <ValueRange subindexAccessSupported="true" defaultValue="3">
        '                                            <MinValue>0</MinValue>
        '                                            <MaxValue>3</MaxValue>
        '                                </ValueRange>
        '                                <ByteOrder relationLink="BV0001"/>
        '                     </StdDirectParameterRef>

        xElement = IODEVICE & "\ProfileBody\DeviceFunction\VariableCollection\StdDirectParameterRef"
        ' StdDirectParameterRef entries are read in the same way, by counting first and then using
        ' indexed paths. Here they also carry access rights, a dynamic flag, a name key and
        ' optional datatype information.
        iMaxElements = xLib.XmlGetNumberOfElements(sIODD, xElement)

        For j As Integer = 0 To iMaxElements - 1
            ReDim Preserve Me.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(j)
            k = j
            xElement = IODEVICE & "\ProfileBody\DeviceFunction\VariableCollection\StdDirectParameterRef" & "(" & j & ")"

            Me.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(k).id = xLib.XmlGetValue(sIODD, xElement, "id")
            Me.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(k).defaultValue = xLib.XmlGetValue(sIODD, xElement, "defaultValue")
            Me.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(k).accessRights = xLib.XmlGetValue(sIODD, xElement, "accessRights")
            ' The dynamic flag is converted with StrToBool, with False as the second argument. The
            ' sioSupported read further down passes True there instead.
            Me.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(k).dynamic = xLib.StrToBool(xLib.XmlGetValue(sIODD, xElement, "dynamic"), False)

            Me.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(k).Name.textId = xLib.XmlGetValue(sIODD, xElement & "\Name", "textId")
            ' The xsi:type attribute is kept as a raw string next to the two datatype reads. The
            ' inline Datatype child is read from "...\Datatype", while DatatypeRef is read from
            ' the parameter's own path.
            Me.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(k).xsitype = xLib.XmlGetValue(sIODD, xElement, "xsi:type")
            Call ReadIODDDatatype(sIODD, xElement & "\Datatype", Me.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(k).Datatype)
            Call ReadIODDDatatypeRef(sIODD, xElement, Me.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(k).DatatypeRef)
            ' Only a single RecordItemInfo is read here, from the child path. The Variable loop
            ' below uses ReadIODDRecordItemInfos on the variable path instead.
            Call ReadIODDRecordItemInfo(sIODD, xElement & "\RecordItemInfo", Me.ProfileBody.DeviceFunction.VariableCollection.StdDirectParameterRef(k).RecordItemInfo)
        Next j

        xElement = IODEVICE & "\ProfileBody\DeviceFunction\VariableCollection\Variable"
        ' Variable elements are the device-specific variables. Their loop uses m, not k, as the
        ' copy of the counter.
        iMaxElements = xLib.XmlGetNumberOfElements(sIODD, xElement)

        For j As Integer = 0 To iMaxElements - 1
            ReDim Preserve Me.ProfileBody.DeviceFunction.VariableCollection.Variable(j)
            m = j
            xElement = IODEVICE & "\ProfileBody\DeviceFunction\VariableCollection\Variable" & "(" & j & ")"

            Me.ProfileBody.DeviceFunction.VariableCollection.Variable(m).id = xLib.XmlGetValue(sIODD, xElement, "id")
            ' Unlike the Val conversions elsewhere, CUShort needs the index attribute to be
            ' present and to be a whole number from 0 to 65535. If it is not, the conversion
            ' throws, and the exception leaves this function without a return code.
            Me.ProfileBody.DeviceFunction.VariableCollection.Variable(m).index = CUShort(xLib.XmlGetValue(sIODD, xElement, "index"))
            Me.ProfileBody.DeviceFunction.VariableCollection.Variable(m).accessRights = xLib.XmlGetValue(sIODD, xElement, "accessRights")
            Me.ProfileBody.DeviceFunction.VariableCollection.Variable(m).defaultValue = xLib.XmlGetValue(sIODD, xElement, "defaultValue")
            Me.ProfileBody.DeviceFunction.VariableCollection.Variable(m).dynamic = xLib.StrToBool(xLib.XmlGetValue(sIODD, xElement, "dynamic"), False)
            Call ReadIODDDatatype(sIODD, xElement & "\Datatype", Me.ProfileBody.DeviceFunction.VariableCollection.Variable(m).Datatype)
            Call ReadIODDDatatypeRef(sIODD, xElement, Me.ProfileBody.DeviceFunction.VariableCollection.Variable(m).DatatypeRef)
            ' The record item infos, name key and description key complete each Variable entry.
            ' The datatype is read both as an inline child and as a reference, matching the
            ' StdDirectParameterRef loop.
            Call ReadIODDRecordItemInfos(sIODD, xElement, Me.ProfileBody.DeviceFunction.VariableCollection.Variable(m).RecordItemInfo)
            Me.ProfileBody.DeviceFunction.VariableCollection.Variable(m).Name.textId = xLib.XmlGetValue(sIODD, xElement & "\Name", "textId")
            Me.ProfileBody.DeviceFunction.VariableCollection.Variable(m).Description.textId = xLib.XmlGetValue(sIODD, xElement & "\Description", "textId")
        Next j


        '*************************************************************************************************
        '***********************************  Process Data   *********************************************
        '*************************************************************************************************

        xElement = IODEVICE & "\ProfileBody\DeviceFunction\ProcessDataCollection\ProcessData"
        ' Each ProcessData element gives one entry with an id, an optional Condition, and separate
        ' input and output parts.
        iMaxElements = xLib.XmlGetNumberOfElements(sIODD, xElement)

        For j As Integer = 0 To iMaxElements - 1
            ReDim Preserve Me.ProfileBody.DeviceFunction.ProcessDataCollection(j)
            xElement = IODEVICE & "\ProfileBody\DeviceFunction\ProcessDataCollection\ProcessData" & "(" & j & ")"
            k = j
            Me.ProfileBody.DeviceFunction.ProcessDataCollection(k).id = xLib.XmlGetValue(sIODD, xElement, "id")
            ' The Condition's variableId, subindex and value are read directly from the Condition
            ' child. Its subindex goes through Val, so a missing attribute gives 0.
            Me.ProfileBody.DeviceFunction.ProcessDataCollection(k).Condition.variableId = xLib.XmlGetValue(sIODD, xElement & "\Condition" _
                              , "variableId")
            Me.ProfileBody.DeviceFunction.ProcessDataCollection(k).Condition.subindex = Val(xLib.XmlGetValue(sIODD, xElement & "\Condition" _
                              , "subindex"))
            Me.ProfileBody.DeviceFunction.ProcessDataCollection(k).Condition.value = xLib.XmlGetValue(sIODD, xElement & "\Condition" _
                              , "value")

            ' ReadIODDCondition is called only when the variableId read did not come back as
            ' Nothing. It gets the ProcessData path and the Condition that was already filled in
            ' above.
            If Not IsNothing(Me.ProfileBody.DeviceFunction.ProcessDataCollection(k).Condition.variableId) Then
                Call ReadIODDCondition(sIODD, xElement, Me.ProfileBody.DeviceFunction.ProcessDataCollection(k).Condition)
            End If

            ' The ProcessDataIn and ProcessDataOut children go through the same helper, each with
            ' its own child path and its own target member.
            Call ReadIODDProcessDataIO(sIODD, xElement & "\ProcessDataIn", Me.ProfileBody.DeviceFunction.ProcessDataCollection(k).ProcessDataIn)
            Call ReadIODDProcessDataIO(sIODD, xElement & "\ProcessDataOut", Me.ProfileBody.DeviceFunction.ProcessDataCollection(k).ProcessDataOut)


        Next j


        '*************************************************************************************************
        '****************************   Events   *********************************************************
        '*************************************************************************************************

        xElement = IODEVICE & "\ProfileBody\DeviceFunction\EventCollection\Event"
        ' Event entries keep code, type and mode as strings, exactly as they appear in the
        ' attributes.
        iMaxElements = xLib.XmlGetNumberOfElements(sIODD, xElement)

        For j As Integer = 0 To iMaxElements - 1
            ReDim Preserve Me.ProfileBody.DeviceFunction.EventCollection(j)
            xElement = IODEVICE & "\ProfileBody\DeviceFunction\EventCollection\Event" & "(" & j & ")"
            k = j
            Me.ProfileBody.DeviceFunction.EventCollection(k).code = xLib.XmlGetValue(sIODD, xElement, "code")
            Me.ProfileBody.DeviceFunction.EventCollection(k).type = xLib.XmlGetValue(sIODD, xElement, "type")
            Me.ProfileBody.DeviceFunction.EventCollection(k).mode = xLib.XmlGetValue(sIODD, xElement, "mode")

            Me.ProfileBody.DeviceFunction.EventCollection(k).Name.textId = xLib.XmlGetValue(sIODD, xElement & "\Name", "textId")
            Me.ProfileBody.DeviceFunction.EventCollection(k).Description.textId = xLib.XmlGetValue(sIODD, xElement & "\Description" _
                                       , "textId")

            ' The variable references and UI references of an event are read by the same helpers
            ' that the menu loop below uses. Each helper gets the event's indexed path.
            Call ReadIODDVariableRefs(sIODD, xElement, Me.ProfileBody.DeviceFunction.EventCollection(k).VariableRef)
            Call ReadIODDUIRefs(sIODD, xElement, Me.ProfileBody.DeviceFunction.EventCollection(k).UIRef)

        Next j

        '*************************************************************************************************
        '***********************************  UserInterface   ********************************************
        '*************************************************************************************************

        xElement = IODEVICE & "\ProfileBody\DeviceFunction\UserInterface\MenuCollection\Menu"
        ' Each Menu element becomes one MenuCollection entry, holding an id, a name key, and lists
        ' of variable, menu, record item and UI references.
        iMaxElements = xLib.XmlGetNumberOfElements(sIODD, xElement)

        For j As Integer = 0 To iMaxElements - 1
            ReDim Preserve Me.ProfileBody.DeviceFunction.UserInterface.MenuCollection(j)
            xElement = IODEVICE & "\ProfileBody\DeviceFunction\UserInterface\MenuCollection\Menu" & "(" & j & ")"
            k = j
            Me.ProfileBody.DeviceFunction.UserInterface.MenuCollection(k).id = xLib.XmlGetValue(sIODD, xElement, "id")
            Me.ProfileBody.DeviceFunction.UserInterface.MenuCollection(k).Name.textId = xLib.XmlGetValue(sIODD, xElement & "\Name" _
                                   , "textId")

            ' The four reference readers all receive the same menu path. Each one fills a
            ' different member of the menu entry.
            Call ReadIODDVariableRefs(sIODD, xElement, Me.ProfileBody.DeviceFunction.UserInterface.MenuCollection(k).VariableRef)
            Call ReadIODDMenuRefs(sIODD, xElement, Me.ProfileBody.DeviceFunction.UserInterface.MenuCollection(k).MenuRef)
            Call ReadIODDUIRecordItemRefs(sIODD, xElement, Me.ProfileBody.DeviceFunction.UserInterface.MenuCollection(k).RecordItemRef)
            Call ReadIODDUIRefs(sIODD, xElement, Me.ProfileBody.DeviceFunction.UserInterface.MenuCollection(k).UIRef)

        Next j

        ' Each role menu set holds four menu ids, taken from the menuId attribute of its
        ' IdentificationMenu, ObservationMenu, ParameterMenu and DiagnosisMenu children. These ids
        ' are meant to match Menu ids read above, but nothing here checks that.
        xElement = IODEVICE & "\ProfileBody\DeviceFunction\UserInterface\ObserverRoleMenuSet"

        Me.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.identificationMenuId = xLib.XmlGetValue(sIODD, xElement & "\IdentificationMenu" _
                    , "menuId")
        Me.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.observationMenuId = xLib.XmlGetValue(sIODD, xElement & "\ObservationMenu" _
                    , "menuId")
        Me.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.parameterMenuId = xLib.XmlGetValue(sIODD, xElement & "\ParameterMenu" _
                    , "menuId")
        Me.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.diagnosisMenuId = xLib.XmlGetValue(sIODD, xElement & "\DiagnosisMenu" _
                    , "menuId")

        ' The maintenance role set is read with the same four child names as the observer set,
        ' only under a different parent path.
        xElement = IODEVICE & "\ProfileBody\DeviceFunction\UserInterface\MaintenanceRoleMenuSet"

        Me.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.identificationMenuId = xLib.XmlGetValue(sIODD, xElement & "\IdentificationMenu" _
                    , "menuId")
        Me.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.observationMenuId = xLib.XmlGetValue(sIODD, xElement & "\ObservationMenu" _
                    , "menuId")
        Me.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.parameterMenuId = xLib.XmlGetValue(sIODD, xElement & "\ParameterMenu" _
                    , "menuId")
        Me.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.diagnosisMenuId = xLib.XmlGetValue(sIODD, xElement & "\DiagnosisMenu" _
                    , "menuId")

        ' The specialist role set follows the same pattern, which completes the three role menu
        ' sets.
        xElement = IODEVICE & "\ProfileBody\DeviceFunction\UserInterface\SpecialistRoleMenuSet"

        Me.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.identificationMenuId = xLib.XmlGetValue(sIODD, xElement & "\IdentificationMenu" _
                    , "menuId")
        Me.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.observationMenuId = xLib.XmlGetValue(sIODD, xElement & "\ObservationMenu" _
                    , "menuId")
        Me.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.parameterMenuId = xLib.XmlGetValue(sIODD, xElement & "\ParameterMenu" _
                    , "menuId")
        Me.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.diagnosisMenuId = xLib.XmlGetValue(sIODD, xElement & "\DiagnosisMenu" _
                    , "menuId")

        '****************************************************************************************************************
        '***********************************************    CommNetworkProfile   ***************************************************
        '****************************************************************************************************************

        xElement = IODEVICE & "\CommNetworkProfile"

        ' The xsi:type of CommNetworkProfile decides which fields below are read. It is stored
        ' even when no Case matches.
        Me.CommNetworkProfile.xsitype = xLib.XmlGetValue(sIODD, xElement, "xsi:type")

        ' Only the "IOLinkCommNetworkProfileT" type is handled. For any other value,
        ' iolinkRevision and the physical layer fields are not touched by this function.
        Select Case Me.CommNetworkProfile.xsitype

            Case "IOLinkCommNetworkProfileT"

                Me.CommNetworkProfile.iolinkRevision = xLib.XmlGetValue(sIODD, xElement, "iolinkRevision")

                xElement = IODEVICE & "\CommNetworkProfile\TransportLayers\PhysicalLayer"
                ' physics and minCycleTime go through Val, so a missing attribute gives 0.
                ' baudrate stays a string.
                Me.CommNetworkProfile.TransportLayers.PhysicalLayer.physics = Val(xLib.XmlGetValue(sIODD, xElement, "physics"))
                Me.CommNetworkProfile.TransportLayers.PhysicalLayer.baudrate = xLib.XmlGetValue(sIODD, xElement, "baudrate")
                Me.CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime = Val(xLib.XmlGetValue(sIODD, xElement, "minCycleTime"))
                ' sioSupported is converted by StrToBool with True as the second argument, unlike
                ' the False passed for the dynamic flags above.
                Me.CommNetworkProfile.TransportLayers.PhysicalLayer.sioSupported = xLib.StrToBool(xLib.XmlGetValue(sIODD, xElement, "sioSupported"), True)

        End Select
        '****************************************************************************************************************
        '***********************************************    ExternalTextCollection   ***************************************************
        '****************************************************************************************************************

        xElement = IODEVICE & "\ExternalTextCollection\PrimaryLanguage"

        ' Language(0) is kept for the primary language. ReDim Preserve to a single slot also drops
        ' any translated languages left over from an earlier read, and the translation loop below
        ' adds them back.
        ReDim Preserve Me.ExternalTextCollection.Language(0)
        Me.ExternalTextCollection.Language(0).xmllang = xLib.XmlGetValue(sIODD, xElement, "xml:lang")

        xElement = IODEVICE & "\ExternalTextCollection\PrimaryLanguage\Text"
        ' The primary language's Text elements are counted. Each id/value pair is stored in
        ' Language(0).Text at the same zero-based index.
        iMaxElements = xLib.XmlGetNumberOfElements(sIODD, xElement)

        For n = 0 To iMaxElements - 1
            ReDim Preserve Me.ExternalTextCollection.Language(0).Text(n)
            xElement = IODEVICE & "\ExternalTextCollection\PrimaryLanguage\Text" & "(" & n & ")"
            ' m is fixed at 0 and o copies n, so every text in this loop goes into the primary
            ' language slot.
            m = 0
            o = n
            Me.ExternalTextCollection.Language(m).Text(o).id = xLib.XmlGetValue(sIODD, xElement, "id")
            Me.ExternalTextCollection.Language(m).Text(o).value = xLib.XmlGetValue(sIODD, xElement, "value")
        Next n


        '****************************************************************************************************************
        '***********************************************    OtherTranslations   ***************************************************
        '****************************************************************************************************************

        xElement = IODEVICE & "\ExternalTextCollection\Language"
        ' The count of Language elements is the number of translations besides the primary
        ' language.
        iMaxElements = xLib.XmlGetNumberOfElements(sIODD, xElement)

        ' The loop runs from 1 instead of 0, so translations fill Language(1) upward without
        ' overwriting the primary language in slot 0. For example, two Language elements give
        ' Language(1) and Language(2).
        For n = 1 To iMaxElements
            ReDim Preserve Me.ExternalTextCollection.Language(n)

            ' The XML index is n - 1 because the XML elements are numbered from 0 while the array
            ' slots start at 1. So Language(1) in the array is read from "...\Language(0)".
            xElement = IODEVICE & "\ExternalTextCollection\Language" & "(" & n - 1 & ")"

            Me.ExternalTextCollection.Language(n).xmllang = xLib.XmlGetValue(sIODD, xElement, "xml:lang")

            xElement = IODEVICE & "\ExternalTextCollection\Language" & "(" & n - 1 & ")" & "\Text"
            ' Each translation has its own Text count, held in iMaxTexts for the inner loop.
            iMaxTexts = xLib.XmlGetNumberOfElements(sIODD, xElement)

            For o = 0 To iMaxTexts - 1
                ' The text array of language n grows to index o, so it ends with iMaxTexts
                ' entries. The XML path combines both indices, for example
                ' "...\Language(0)\Text(2)" for the third text of the first translation.
                ReDim Preserve Me.ExternalTextCollection.Language(n).Text(o)
                xElement = IODEVICE & "\ExternalTextCollection\Language" & "(" & n - 1 & ")" & "\Text" & "(" & o & ")"
                p = n
                q = o
                Me.ExternalTextCollection.Language(p).Text(q).id = xLib.XmlGetValue(sIODD, xElement, "id")

                Me.ExternalTextCollection.Language(p).Text(q).value = xLib.XmlGetValue(sIODD, xElement, "value")
            Next o

        Next n

        ' ok is returned on every path that reaches this point. Problems in individual reads are
        ' not reported through the return code.
        Return clsErr.Code.ok
    End Function
#End Region


End Class
