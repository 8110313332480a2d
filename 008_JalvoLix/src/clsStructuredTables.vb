''' <summary>
''' Builds and refreshes the DataGridView tables for a device's parameters and process data, and
''' moves values between grid, device model and communication interface. The Write...StructureToGrid
''' methods create the rows and fill the row-parallel arrays VariableInRow and ProcessDataInRow,
''' where index j describes grid row j. Later transfers find rows by matching VariableId in those
''' arrays, so a grid must be built before values are copied into it. Reads go from device bytes
''' through DTYPES.WriteBytesToVar into the model and then to display text; writes go from the model
''' through DTYPES.ReadBytesFromVar to the device. Upload, UploadDynamic and Download drive these
''' steps for each variable list.
''' </summary>
Public Class clsStructuredTables
    ''' <summary>
    ''' Shared converter between raw bytes, the values held in the device model and display text;
    ''' every read, write and display step in this class goes through it.
    ''' </summary>
    Private DTYPES As New clsDataTypes
    'Process Data
    Private ColorItem As Color = Color.White
    ''' <summary>
    ''' Together with ColorItem above: ColorItem is used for process data rows, ColorVariable for
    ''' parameter rows and for process rows whose received length matched, ColorHeadline for section
    ''' rows, and ColorNotEqual to mark a mismatch between stored and device values or a short
    ''' process data read.
    ''' </summary>
    Private ColorVariable As Color = Color.White
    Private ColorHeadline As Color = Color.LightGray
    Private ColorNotEqual As Color = Color.LightSalmon
    Private Const AnzBlanksProHir As Integer = 4
    ''' <summary>
    ''' Describes what one grid row shows. VariableId plus subindex select the value in the device
    ''' model: 0 for a whole variable, a record item's subindex, or a 1-based array element. RW is
    ''' the access string such as "ro", "rw" or "wo". Gradient and offset scale raw values for
    ''' display. Edited marks a user change not yet downloaded, and it is carried over when the
    ''' parameter grid is rebuilt.
    ''' </summary>
    Structure s_VariableInRow
        Dim VariableId As String
        Dim subindex As Integer
        Dim RW As String
        Dim Edited As Boolean     'Betrifft nur Write Daten
        Dim buttonValue As String
        Dim displayFormat As String
        Dim gradient As Double
        Dim offset As Double
        Dim unit As String
    End Structure
    ''' <summary>
    ''' One flat process data element for consumers other than the grid. IsInput separates inputs
    ''' from outputs, xsitype is the element's own simple type, Value is the numeric value filled by
    ''' TransferVariableFromIODToSPD, and Min/Max are the allowed range worked out in
    ''' WriteProcessDataStructureToSPD.
    ''' </summary>
    Structure sProcessData
        Dim Variable As s_VariableInRow
        Dim IsInput As Boolean
        Dim Text As String
        Dim xsitype As String
        Dim Value As Double
        Dim Min As Double
        Dim Max As Double
        Dim MinU As Double
        Dim MaxU As Double
    End Structure
    ''' <summary>
    ''' Entry j belongs to row j of the process data grid. Headline rows keep default entries with
    ''' an empty VariableId, so lookups by a non-empty VariableId skip them. Output rows are stored
    ''' here as well, with RW "rw".
    ''' </summary>
    Public ProcessDataInRow As s_VariableInRow() 'For Display purposes only, each row is an variable
    ''' <summary>
    ''' Same row-parallel rule for the parameter grid built by WriteMenuStructureToGrid;
    ''' UploadDynamic and the edit-flag methods use it once that grid exists.
    ''' </summary>
    Public VariableInRow As s_VariableInRow()
    Public WriteDirect As Boolean = True


    ''' <summary>
    ''' Rebuilds the process data grid: one headline row for each direction whose bit length is
    ''' above zero, then one row per record item, one per array element, or a single row for a
    ''' simple type. Column 0 holds the indented name and column 2 the unit; values are filled in
    ''' later by ReadProcessData. Row r and ProcessDataInRow(r) advance together, so the array stays
    ''' parallel to the grid. With neither input nor output data, the grid and the array stay empty.
    ''' </summary>
    Public Sub WriteProcessDataStructureToGrid(ByRef D As clsDevice, ByRef Grid As DataGridView, ByRef VariablesContextMenuStrip As ContextMenuStrip)
        Grid.ShowCellToolTips = True
        Grid.RowCount = 0
        ' ReDim to -1 gives an empty array rather than Nothing, so the later ReDim Preserve calls
        ' can grow it row by row.
        ReDim Me.ProcessDataInRow(-1)
        Dim r As Integer = 0

        If D.ProcessDataInBitLength > 0 Then
            ' The template colour applies to rows added after it is set, so the headline colour is
            ' set just before this row is added and switched back to ColorItem for the item rows
            ' that follow.
            Grid.RowTemplate.DefaultCellStyle.BackColor = ColorHeadline
            Grid.Rows.Add()
            Grid(0, r).Value = "[-] Process Data Inputs"
            Grid.RowTemplate.DefaultCellStyle.BackColor = ColorItem
            r += 1
            ' The layout depends on the data type name: records and arrays are expanded into one
            ' row per part, and any other type becomes one row.
            Select Case D.ProcessDataIn.Datatype.xsitype
                Case "RecordT"
                    ' A record gets one row per item. The item's own subindex is stored so that
                    ' only that item's value is shown, and unit, display format, offset and
                    ' gradient come from that item's info.
                    For i As Integer = 0 To D.ProcessDataIn.Datatype.RecordItem.Length - 1
                        Grid.Rows.Add()
                        Grid(0, r).Value = HirTab(2) & D.GetText(D.ProcessDataIn.Datatype.RecordItem(i).Name.textId)
                        Grid(0, r).ToolTipText = D.GetText(D.ProcessDataIn.Datatype.RecordItem(i).Name.textId)
                        Grid(2, r).Value = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, D.ProcessDataIn.Datatype.RecordItem(i).subindex).unitCode)
                        Grid(2, r).ToolTipText = D.GetUnitText(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, D.ProcessDataIn.Datatype.RecordItem(i).subindex).unitCode)
                        ' Headline rows get no entries of their own, so ReDim Preserve up to index
                        ' r leaves them as default entries and keeps the array index equal to the
                        ' grid row index.
                        ReDim Preserve Me.ProcessDataInRow(r)
                        Me.ProcessDataInRow(r).VariableId = D.ProcessDataIn.id
                        Me.ProcessDataInRow(r).subindex = D.ProcessDataIn.Datatype.RecordItem(i).subindex
                        Me.ProcessDataInRow(r).RW = "ro"
                        Me.ProcessDataInRow(r).Edited = False
                        Me.ProcessDataInRow(r).displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, D.ProcessDataIn.Datatype.RecordItem(i).subindex).displayFormat
                        ' Val turns the offset and gradient texts into numbers; text that does not
                        ' start with a number yields 0.
                        Me.ProcessDataInRow(r).offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, D.ProcessDataIn.Datatype.RecordItem(i).subindex).offset)
                        Me.ProcessDataInRow(r).gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, D.ProcessDataIn.Datatype.RecordItem(i).subindex).gradient)
                        r += 1
                    Next
                Case "ArrayT"
                    ' An array gets count rows named with a 1-based element number. For example,
                    ' count 3 gives name(1), name(2) and name(3) with subindexes 1 to 3. Unit and
                    ' scaling are taken from subindex 0 and shared by all elements.
                    For i As Integer = 0 To D.ProcessDataIn.Datatype.count - 1
                        Grid.Rows.Add()
                        Grid(0, r).Value = HirTab(2) & D.GetText(D.ProcessDataIn.Name.textId) & "(" & i + 1 & ")"
                        Grid(0, r).ToolTipText = D.GetText(D.ProcessDataIn.Name.textId) & "(" & i + 1 & ")"
                        Grid(2, r).Value = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).unitCode)
                        Grid(2, r).ToolTipText = D.GetUnitText(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).unitCode)
                        ReDim Preserve Me.ProcessDataInRow(r)
                        Me.ProcessDataInRow(r).VariableId = D.ProcessDataIn.id
                        Me.ProcessDataInRow(r).subindex = i + 1
                        Me.ProcessDataInRow(r).RW = "ro"
                        Me.ProcessDataInRow(r).Edited = False
                        Me.ProcessDataInRow(r).displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).displayFormat
                        Me.ProcessDataInRow(r).offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).offset)
                        Me.ProcessDataInRow(r).gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).gradient)
                        r += 1
                    Next
                Case Else
                    ' Any other type is shown as a single row with subindex 0, meaning the whole
                    ' variable.
                    Grid.Rows.Add()
                    Grid(0, r).Value = HirTab(2) & D.GetText(D.ProcessDataIn.Name.textId)
                    Grid(0, r).ToolTipText = D.GetText(D.ProcessDataIn.Name.textId)
                    Grid(2, r).Value = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).unitCode)
                    Grid(2, r).ToolTipText = D.GetUnitText(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).unitCode)
                    ReDim Preserve Me.ProcessDataInRow(r)
                    Me.ProcessDataInRow(r).VariableId = D.ProcessDataIn.id
                    Me.ProcessDataInRow(r).subindex = 0
                    Me.ProcessDataInRow(r).RW = "ro"
                    Me.ProcessDataInRow(r).Edited = False
                    Me.ProcessDataInRow(r).displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).displayFormat
                    Me.ProcessDataInRow(r).offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).offset)
                    Me.ProcessDataInRow(r).gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).gradient)
                    r += 1
            End Select
        End If

        ' Outputs follow the same layout as inputs but are marked "rw". They continue the same row
        ' counter and the same ProcessDataInRow array right after the input rows.
        If D.ProcessDataOutBitLength > 0 Then
            Grid.RowTemplate.DefaultCellStyle.BackColor = ColorHeadline
            Grid.Rows.Add()
            Grid(0, r).Value = "[-] Process Data Outputs"
            Grid.RowTemplate.DefaultCellStyle.BackColor = ColorItem
            r += 1
            Select Case D.ProcessDataOut.Datatype.xsitype
                Case "RecordT"
                    For i As Integer = 0 To D.ProcessDataOut.Datatype.RecordItem.Length - 1
                        Grid.Rows.Add()
                        Grid(0, r).Value = HirTab(2) & D.GetText(D.ProcessDataOut.Datatype.RecordItem(i).Name.textId)
                        Grid(0, r).ToolTipText = D.GetText(D.ProcessDataOut.Datatype.RecordItem(i).Name.textId)
                        Grid(2, r).Value = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, D.ProcessDataOut.Datatype.RecordItem(i).subindex).unitCode)
                        Grid(2, r).ToolTipText = D.GetUnitText(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, D.ProcessDataOut.Datatype.RecordItem(i).subindex).unitCode)
                        ' Operator precedence makes this (Not TCI) Or Project.Simulation, so the
                        ' value column gets the context menu either without TCI or in simulation.
                        If Not TCI Or Project.Simulation Then
                            Grid(1, r).ContextMenuStrip = VariablesContextMenuStrip
                        End If
                        ReDim Preserve Me.ProcessDataInRow(r)
                        Me.ProcessDataInRow(r).VariableId = D.ProcessDataOut.id
                        Me.ProcessDataInRow(r).subindex = D.ProcessDataOut.Datatype.RecordItem(i).subindex
                        Me.ProcessDataInRow(r).RW = "rw"
                        Me.ProcessDataInRow(r).Edited = False
                        Me.ProcessDataInRow(r).displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, D.ProcessDataOut.Datatype.RecordItem(i).subindex).displayFormat
                        Me.ProcessDataInRow(r).offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, D.ProcessDataOut.Datatype.RecordItem(i).subindex).offset)
                        Me.ProcessDataInRow(r).gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, D.ProcessDataOut.Datatype.RecordItem(i).subindex).gradient)
                        r += 1
                    Next
                Case "ArrayT"
                    For i As Integer = 0 To D.ProcessDataOut.Datatype.count - 1
                        Grid.Rows.Add()
                        Grid(0, r).Value = HirTab(2) & D.GetText(D.ProcessDataOut.Name.textId) & "(" & i + 1 & ")"
                        Grid(0, r).ToolTipText = D.GetText(D.ProcessDataOut.Name.textId) & "(" & i + 1 & ")"
                        Grid(2, r).Value = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).unitCode)
                        Grid(2, r).ToolTipText = D.GetUnitText(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).unitCode)
                        If Not TCI Or Project.Simulation Then
                            Grid(1, r).ContextMenuStrip = VariablesContextMenuStrip
                        End If
                        ReDim Preserve Me.ProcessDataInRow(r)
                        Me.ProcessDataInRow(r).VariableId = D.ProcessDataOut.id
                        Me.ProcessDataInRow(r).subindex = i + 1
                        Me.ProcessDataInRow(r).RW = "rw"
                        Me.ProcessDataInRow(r).Edited = False
                        Me.ProcessDataInRow(r).displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).displayFormat
                        Me.ProcessDataInRow(r).offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).offset)
                        Me.ProcessDataInRow(r).gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).gradient)
                        r += 1
                    Next
                Case Else
                    Grid.Rows.Add()
                    Grid(0, r).Value = HirTab(2) & D.GetText(D.ProcessDataOut.Name.textId)
                    Grid(0, r).ToolTipText = D.GetText(D.ProcessDataOut.Name.textId)
                    Grid(2, r).Value = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).unitCode)
                    Grid(2, r).ToolTipText = D.GetUnitText(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).unitCode)
                    If Not TCI Or Project.Simulation Then
                        Grid(1, r).ContextMenuStrip = VariablesContextMenuStrip
                    End If
                    ReDim Preserve Me.ProcessDataInRow(r)
                    Me.ProcessDataInRow(r).VariableId = D.ProcessDataOut.id
                    Me.ProcessDataInRow(r).subindex = 0
                    Me.ProcessDataInRow(r).RW = "rw"
                    Me.ProcessDataInRow(r).Edited = False
                    Me.ProcessDataInRow(r).displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).displayFormat
                    Me.ProcessDataInRow(r).offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).offset)
                    Me.ProcessDataInRow(r).gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).gradient)
                    r += 1
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Reads input and output process data from the device, decodes the bytes into the model and
    ''' shows the values in column 1 of the process data grid. Returns False as soon as a read gives
    ''' Nothing, so a failed input read leaves the outputs unread. Needs the grid and
    ''' ProcessDataInRow from WriteProcessDataStructureToGrid, because rows are found there by
    ''' VariableId.
    ''' </summary>
    Public Function ReadProcessData(ByRef D As clsProject.s_Device, ByRef DGV_ProcessData As DataGridView, ByRef CSInterface As ClsTopMaster) As Boolean
        ReadProcessData = True
        ' Skipped when the device model has no input variable id.
        If Not IsNothing(D.IOD1.ProcessDataIn.id) Then
            Dim Data_byte As Byte()
            Data_byte = CSInterface.ReadProcessInputs(D.Config.Port, 4)
            If IsNothing(Data_byte) Then
                Return False
            End If
            Dim EqualLength As Boolean = True
            ' The expected byte count is the bit length rounded up to whole bytes: 10 bits give
            ' (10 + 7) \ 8 = 2 bytes. A shorter answer is still shown, but its rows are coloured
            ' ColorNotEqual.
            If Data_byte.Length < (D.IOD1.ProcessDataInBitLength + 7) \ 8 Then
                EqualLength = False
            End If
            ' Fits the buffer to exactly the expected length: extra bytes are dropped and missing
            ' ones are added as zeros, so WriteBytesToVar gets the size the data type needs. For
            ' example, 3 bytes received for 2 expected keep the first 2, and 1 byte received gets
            ' one zero byte appended.
            ReDim Preserve Data_byte((D.IOD1.ProcessDataInBitLength + 7) \ 8 - 1)
            'Normally you use form.getprocessdata, but you need to avoid missunderstandings between tool and module.
            DTYPES.WriteBytesToVar(D.IOD1, D.IOD1.ProcessDataIn, Data_byte) 'ProzessDaten -> Module -> Datei
            TransferVariableFromIODToDGV(D.IOD1, D.IOD1.ProcessDataIn.id, ProcessDataInRow, DGV_ProcessData, 1, EqualLength)    'Datei -> DatenGRIDvIEW
        End If
        If Not IsNothing(D.IOD1.ProcessDataOut.id) Then
            Dim Data_byte As Byte()
            Data_byte = CSInterface.ReadProcessOutputs(D.Config.Port, 4)
            If IsNothing(Data_byte) Then
                Return False
            End If
            Dim EqualLength As Boolean = True
            If Data_byte.Length < (D.IOD1.ProcessDataOutBitLength + 7) \ 8 Then
                EqualLength = False
            End If
            ReDim Preserve Data_byte((D.IOD1.ProcessDataOutBitLength + 7) \ 8 - 1)
            DTYPES.WriteBytesToVar(D.IOD1, D.IOD1.ProcessDataOut, Data_byte) 'ProzessDaten -> Module -> Datei
            ' Output rows are looked up in ProcessDataInRow too, since
            ' WriteProcessDataStructureToGrid put them there.
            TransferVariableFromIODToDGV(D.IOD1, D.IOD1.ProcessDataOut.id, ProcessDataInRow, DGV_ProcessData, 1, EqualLength)    'Datei -> DatenGRIDvIEW
        End If
        Return ReadProcessData
    End Function


    'Can replace WriteProcessDataStructureToGrid because CreateSPD is used both for grid and Synonyms.xml
    Public Sub WriteProcessDataStructureToSPD(ByRef D As clsDevice, ByRef PD As sProcessData())
        ' Builds a flat array of process data elements, inputs first and then outputs, using the
        ' same three layouts as the grid builder but without touching any grid. PD is replaced by
        ' a fresh empty array, so its earlier contents are lost. Each element grows the array by
        ' one slot and is filled through With on that last slot.
        ReDim PD(-1)

        'Inputs
        If D.ProcessDataInBitLength > 0 Then
            Select Case D.ProcessDataIn.Datatype.xsitype
                Case "RecordT"
                    For i As Integer = 0 To D.ProcessDataIn.Datatype.RecordItem.Length - 1
                        ' ReDim Preserve PD(PD.Length) adds exactly one slot, because the upper
                        ' bound passed is the old length; the new element is PD(PD.Length - 1).
                        ReDim Preserve PD(PD.Length)
                        With PD(PD.Length - 1)
                            .IsInput = True
                            .Variable.VariableId = D.ProcessDataIn.id
                            .Variable.subindex = D.ProcessDataIn.Datatype.RecordItem(i).subindex
                            .Text = D.GetText(D.ProcessDataIn.Datatype.RecordItem(i).Name.textId)
                            .xsitype = D.ProcessDataIn.Datatype.RecordItem(i).SimpleDatatype.xsitype

                            'The variable in returned in IODD-De-Informationsanteil and may be translated
                            .Variable.unit = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, D.ProcessDataIn.Datatype.RecordItem(i).subindex).unitCode)
                            .Variable.displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, D.ProcessDataIn.Datatype.RecordItem(i).subindex).displayFormat
                            .Variable.buttonValue = ""
                            .Variable.gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, D.ProcessDataIn.Datatype.RecordItem(i).subindex).gradient)
                            ' A gradient of 0, which Val also returns for an empty or non-numeric
                            ' text, is replaced by 1. The scaling below then leaves values
                            ' unchanged instead of collapsing them all to the offset.
                            If .Variable.gradient = 0 Then .Variable.gradient = 1
                            .Variable.offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, D.ProcessDataIn.Datatype.RecordItem(i).subindex).offset)
                            .Variable.RW = "ro"

                            ' Without a declared value range, the limits are the whole range of
                            ' the simple type and bit length, taken as returned without gradient
                            ' or offset. With a range, only its first entry is used and it is
                            ' scaled like a displayed value: lower 0, upper 1000, gradient 0.1 and
                            ' offset -10 give Min -10 and Max 90.
                            If IsNothing(D.ProcessDataIn.Datatype.RecordItem(i).SimpleDatatype.ValueRange) Then
                                .Min = DTYPES.GetValueRangeOfType(D.ProcessDataIn.Datatype.RecordItem(i).SimpleDatatype.xsitype,
                                                                 D.ProcessDataIn.Datatype.RecordItem(i).SimpleDatatype.bitLength).Min
                                .Max = DTYPES.GetValueRangeOfType(D.ProcessDataIn.Datatype.RecordItem(i).SimpleDatatype.xsitype,
                                                                 D.ProcessDataIn.Datatype.RecordItem(i).SimpleDatatype.bitLength).Max
                            Else
                                .Min = D.ProcessDataIn.Datatype.RecordItem(i).SimpleDatatype.ValueRange(0).lowerValue * .Variable.gradient + .Variable.offset
                                .Max = D.ProcessDataIn.Datatype.RecordItem(i).SimpleDatatype.ValueRange(0).upperValue * .Variable.gradient + .Variable.offset
                            End If
                        End With
                    Next
                Case "ArrayT"
                    ' Array elements all share the element type, unit, scaling and value range of
                    ' the array; subindex is the 1-based element number, matching the grid
                    ' builder.
                    For i As Integer = 0 To D.ProcessDataIn.Datatype.count - 1
                        ReDim Preserve PD(PD.Length)
                        With PD(PD.Length - 1)
                            .IsInput = True
                            .Variable.VariableId = D.ProcessDataIn.id
                            .Variable.subindex = i + 1
                            .Text = D.GetText(D.ProcessDataIn.Name.textId) & "(" & i + 1 & ")"
                            ' Inside Case "ArrayT" this stores the element type, not the
                            ' array's own type name.
                            .xsitype = D.ProcessDataIn.Datatype.SimpleDatatype.xsitype

                            'The variable in returned in IODD-De-Informationsanteil and may be translated
                            .Variable.unit = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).unitCode)
                            .Variable.displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).displayFormat
                            .Variable.buttonValue = ""
                            .Variable.gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).gradient)
                            If .Variable.gradient = 0 Then .Variable.gradient = 1
                            .Variable.offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).offset)
                            .Variable.RW = "ro"

                            If IsNothing(D.ProcessDataIn.Datatype.SimpleDatatype.ValueRange) Then
                                .Min = DTYPES.GetValueRangeOfType(D.ProcessDataIn.Datatype.SimpleDatatype.xsitype,
                                                                 D.ProcessDataIn.Datatype.SimpleDatatype.bitLength).Min
                                .Max = DTYPES.GetValueRangeOfType(D.ProcessDataIn.Datatype.SimpleDatatype.xsitype,
                                                                 D.ProcessDataIn.Datatype.SimpleDatatype.bitLength).Max
                            Else
                                .Min = D.ProcessDataIn.Datatype.SimpleDatatype.ValueRange(0).lowerValue * .Variable.gradient + .Variable.offset
                                .Max = D.ProcessDataIn.Datatype.SimpleDatatype.ValueRange(0).upperValue * .Variable.gradient + .Variable.offset
                            End If
                        End With
                    Next
                ' A simple variable becomes one element with subindex 0, and its range comes from
                ' the variable's own data type.
                Case Else
                    ReDim Preserve PD(PD.Length)
                    With PD(PD.Length - 1)
                        .IsInput = True
                        .Variable.VariableId = D.ProcessDataIn.id
                        .Variable.subindex = 0
                        .Text = D.GetText(D.ProcessDataIn.Name.textId)
                        .xsitype = D.ProcessDataIn.Datatype.xsitype

                        'The variable in returned in IODD-De-Informationsanteil and may be translated
                        .Variable.unit = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).unitCode)
                        .Variable.displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).displayFormat
                        .Variable.buttonValue = ""
                        .Variable.gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).gradient)
                        If .Variable.gradient = 0 Then .Variable.gradient = 1
                        .Variable.offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataIn.id, 0).offset)
                        .Variable.RW = "ro"

                        If IsNothing(D.ProcessDataIn.Datatype.ValueRange) Then
                            .Min = DTYPES.GetValueRangeOfType(D.ProcessDataIn.Datatype.xsitype,
                                                             D.ProcessDataIn.Datatype.bitLength).Min
                            .Max = DTYPES.GetValueRangeOfType(D.ProcessDataIn.Datatype.xsitype,
                                                             D.ProcessDataIn.Datatype.bitLength).Max
                        Else
                            .Min = D.ProcessDataIn.Datatype.ValueRange(0).lowerValue * .Variable.gradient + .Variable.offset
                            .Max = D.ProcessDataIn.Datatype.ValueRange(0).upperValue * .Variable.gradient + .Variable.offset
                        End If
                    End With
            End Select
        End If

        'Outputs
        If D.ProcessDataOutBitLength > 0 Then
            ' Outputs are appended after all inputs with IsInput set to False; the rest follows
            ' the same rules as for inputs.
            Select Case D.ProcessDataOut.Datatype.xsitype
                Case "RecordT"
                    For i As Integer = 0 To D.ProcessDataOut.Datatype.RecordItem.Length - 1
                        ReDim Preserve PD(PD.Length)
                        With PD(PD.Length - 1)
                            .IsInput = False
                            .Variable.VariableId = D.ProcessDataOut.id
                            .Variable.subindex = D.ProcessDataOut.Datatype.RecordItem(i).subindex
                            .Text = D.GetText(D.ProcessDataOut.Datatype.RecordItem(i).Name.textId)
                            .xsitype = D.ProcessDataOut.Datatype.RecordItem(i).SimpleDatatype.xsitype

                            'The variable in returned in IODD-De-Informationsanteil and may be translated
                            .Variable.unit = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, D.ProcessDataOut.Datatype.RecordItem(i).subindex).unitCode)
                            .Variable.displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, D.ProcessDataOut.Datatype.RecordItem(i).subindex).displayFormat
                            .Variable.buttonValue = ""
                            .Variable.gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, D.ProcessDataOut.Datatype.RecordItem(i).subindex).gradient)
                            If .Variable.gradient = 0 Then .Variable.gradient = 1
                            .Variable.offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, D.ProcessDataOut.Datatype.RecordItem(i).subindex).offset)
                            .Variable.RW = "ro"

                            If IsNothing(D.ProcessDataOut.Datatype.RecordItem(i).SimpleDatatype.ValueRange) Then
                                .Min = DTYPES.GetValueRangeOfType(D.ProcessDataOut.Datatype.RecordItem(i).SimpleDatatype.xsitype,
                                                                 D.ProcessDataOut.Datatype.RecordItem(i).SimpleDatatype.bitLength).Min
                                .Max = DTYPES.GetValueRangeOfType(D.ProcessDataOut.Datatype.RecordItem(i).SimpleDatatype.xsitype,
                                                                 D.ProcessDataOut.Datatype.RecordItem(i).SimpleDatatype.bitLength).Max
                            Else
                                .Min = D.ProcessDataOut.Datatype.RecordItem(i).SimpleDatatype.ValueRange(0).lowerValue * .Variable.gradient + .Variable.offset
                                .Max = D.ProcessDataOut.Datatype.RecordItem(i).SimpleDatatype.ValueRange(0).upperValue * .Variable.gradient + .Variable.offset
                            End If
                        End With
                    Next
                Case "ArrayT"
                    For i As Integer = 0 To D.ProcessDataOut.Datatype.count - 1
                        ReDim Preserve PD(PD.Length)
                        With PD(PD.Length - 1)
                            .IsInput = False
                            .Variable.VariableId = D.ProcessDataOut.id
                            .Variable.subindex = i + 1
                            .Text = D.GetText(D.ProcessDataOut.Name.textId) & "(" & i + 1 & ")"
                            .xsitype = D.ProcessDataOut.Datatype.SimpleDatatype.xsitype

                            'The variable in returned in IODD-De-Informationsanteil and may be translated
                            .Variable.unit = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).unitCode)
                            .Variable.displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).displayFormat
                            .Variable.buttonValue = ""
                            .Variable.gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).gradient)
                            If .Variable.gradient = 0 Then .Variable.gradient = 1
                            .Variable.offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).offset)
                            .Variable.RW = "ro"

                            If IsNothing(D.ProcessDataOut.Datatype.SimpleDatatype.ValueRange) Then
                                .Min = DTYPES.GetValueRangeOfType(D.ProcessDataOut.Datatype.SimpleDatatype.xsitype,
                                                                 D.ProcessDataOut.Datatype.SimpleDatatype.bitLength).Min
                                .Max = DTYPES.GetValueRangeOfType(D.ProcessDataOut.Datatype.SimpleDatatype.xsitype,
                                                                 D.ProcessDataOut.Datatype.SimpleDatatype.bitLength).Max
                            Else
                                .Min = D.ProcessDataOut.Datatype.SimpleDatatype.ValueRange(0).lowerValue * .Variable.gradient + .Variable.offset
                                .Max = D.ProcessDataOut.Datatype.SimpleDatatype.ValueRange(0).upperValue * .Variable.gradient + .Variable.offset
                            End If
                        End With
                    Next
                Case Else
                    ReDim Preserve PD(PD.Length)
                    With PD(PD.Length - 1)
                        .IsInput = False
                        .Variable.VariableId = D.ProcessDataOut.id
                        .Variable.subindex = 0
                        .Text = D.GetText(D.ProcessDataOut.Name.textId)
                        .xsitype = D.ProcessDataOut.Datatype.xsitype
                        'The variable in returned in IODD-De-Informationsanteil and may be translated
                        .Variable.unit = D.GetUnitAbbr(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).unitCode)
                        .Variable.displayFormat = D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).displayFormat
                        .Variable.buttonValue = ""
                        .Variable.gradient = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).gradient)
                        If .Variable.gradient = 0 Then .Variable.gradient = 1
                        .Variable.offset = Val(D.GetProcessDataRecordItemInfo(D.ProcessDataOut.id, 0).offset)
                        .Variable.RW = "ro"
                        If IsNothing(D.ProcessDataOut.Datatype.ValueRange) Then
                            .Min = DTYPES.GetValueRangeOfType(D.ProcessDataOut.Datatype.xsitype,
                                                             D.ProcessDataOut.Datatype.bitLength).Min
                            .Max = DTYPES.GetValueRangeOfType(D.ProcessDataOut.Datatype.xsitype,
                                                             D.ProcessDataOut.Datatype.bitLength).Max
                        Else
                            .Min = D.ProcessDataOut.Datatype.ValueRange(0).lowerValue * .Variable.gradient + .Variable.offset
                            .Max = D.ProcessDataOut.Datatype.ValueRange(0).upperValue * .Variable.gradient + .Variable.offset
                        End If
                    End With
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Reads input process data, and outputs unless OnlyInputs is set, decodes them into the model
    ''' and copies numeric values into the matching PD elements. Returns False when a read gives
    ''' Nothing and True otherwise. Unlike ReadProcessData, a short answer is only padded and not
    ''' reported. The device port comes from D.Config.Port.
    ''' </summary>
    Public Function ReadProcessDataToSPD(ByRef D As clsProject.s_Device, ByRef PD As sProcessData(), ByRef CSInterface As ClsTopMaster, Port As Integer, OnlyInputs As Boolean) As Boolean
        If Not IsNothing(D.IOD1.ProcessDataIn) Then
            Dim Data_byte() As Byte = CSInterface.ReadProcessInputs(D.Config.Port, 4)
            If IsNothing(Data_byte) Then Return False
            ' Same rounding as in ReadProcessData: the bit length is rounded up to whole bytes,
            ' and the buffer is padded with zeros or cut to that size.
            ReDim Preserve Data_byte((D.IOD1.ProcessDataInBitLength + 7) \ 8 - 1)
            'Normally you use form.getprocessdata, but you need to avoid missunderstandings between tool and module.
            DTYPES.WriteBytesToVar(D.IOD1, D.IOD1.ProcessDataIn, Data_byte) 'ProzessDaten -> Module -> Datei
            ' PD must already hold the elements from WriteProcessDataStructureToSPD; elements that
            ' match no VariableId keep their old values.
            TransferVariableFromIODToSPD(D.IOD1, D.IOD1.ProcessDataIn, PD)
        End If
        If Not OnlyInputs Then
            If Not IsNothing(D.IOD1.ProcessDataOut) Then
                Dim Data_byte() As Byte = CSInterface.ReadProcessOutputs(D.Config.Port, 4)
                If IsNothing(Data_byte) Then Return False
                ReDim Preserve Data_byte((D.IOD1.ProcessDataOutBitLength + 7) \ 8 - 1)
                DTYPES.WriteBytesToVar(D.IOD1, D.IOD1.ProcessDataOut, Data_byte) 'ProzessDaten -> Module -> Datei
                TransferVariableFromIODToSPD(D.IOD1, D.IOD1.ProcessDataOut, PD)
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Sets Value of every PD element whose VariableId equals var.id. Each element's own subindex
    ''' picks the record item or array element, so one call refreshes all elements of that variable.
    ''' A Nothing array is left alone.
    ''' </summary>
    Public Sub TransferVariableFromIODToSPD(ByRef vIOD As clsDevice, ByRef var As clsIODD.s_Variable, ByRef PD As sProcessData())
        If Not IsNothing(PD) Then
            For j As Integer = 0 To PD.Length - 1
                If PD(j).Variable.VariableId = var.id Then
                    'Need the value as number because of the need for max comvalue and comvalue (on single variables).
                    PD(j).Value = DTYPES.GetIODtoDisplay(vIOD, PD(j).Variable, clsDataTypes.e_Value.ValueNumeric, clsDataTypes.e_GetIODtoDisplayMode.ShowAll)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns (Level - 1) * 4 leading spaces cut from a blank literal: level 1 gives none, level 2
    ''' gives four and level 3 gives eight. GetMenuHir turns such counts back into levels.
    ''' </summary>
    Private Function HirTab(ByVal Level As Integer) As String        'Menuename
        'Level 1 wird  nicht eingerückt
        Return Mid("                                              ", 1, (Level - 1) * 4)
    End Function
    ''' <summary>
    ''' Rebuilds the parameter grid from D.MenuStructure for the given user role. Variable rows show
    ''' the name indented one step deeper than their level, the default value in column 2 and the
    ''' current value in column 3. In Check mode, column 4 shows the device value and differing
    ''' cells are coloured. Headline rows get "[-]" and their level's indentation. VariableInRow
    ''' grows with each variable row, and headline rows leave default entries, which keeps the array
    ''' parallel to the grid.
    ''' </summary>
    Public Sub WriteMenuStructureToGrid(ByRef D As clsDevice, ByRef Grid As DataGridView, Check As Boolean, ByRef VariablesContextMenuStrip As ContextMenuStrip, UserRole As clsDevice.e_UserRole)
        Grid.ShowCellToolTips = True
        Grid.RowCount = 0
        ' Edits not yet written stay marked on the new rows of their variable.
        Dim OldRows() As s_VariableInRow = Me.VariableInRow
        ReDim Me.VariableInRow(-1)
        ' The unit column is found by its name "C_Unit", while the value columns are addressed by
        ' fixed index.
        Dim UnitColumn As Integer = Grid.Columns("C_Unit").Index

        Dim Row As Integer = 0
        Dim Menu As clsDevice.s_Menu()
        ' Rows follow the order of the returned menu entries.
        Menu = D.MenuStructure(UserRole)
        For i As Integer = 0 To Menu.Length - 1
            ' A menu entry is a variable row when it has a subindex or a variable id; everything
            ' else is a headline.
            If Menu(i).subindex > 0 Or Menu(i).VariableId <> "" Then    'Die Var.
                Grid.RowTemplate.DefaultCellStyle.BackColor = ColorVariable
                ' The template makes each variable row added from here on read-only.
                Grid.RowTemplate.ReadOnly = True
                Grid.Rows.Add()
                Grid.Item(0, Row).Value = FLZ(Menu(i)) & Menu(i).Name
                ' The tooltip shows the variable's description text, while column 0 shows the menu
                ' name.
                Grid.Item(0, Row).ToolTipText = D.GetText(D.GetVariable(Menu(i).VariableId).Description.textId)
                Grid.Item(1, Row).Value = Menu(i).accessRightRestriction

                'Die Variable in der Zeile
                ReDim Preserve Me.VariableInRow(Row)
                Me.VariableInRow(Row).VariableId = Menu(i).VariableId
                Me.VariableInRow(Row).subindex = Menu(i).subindex
                ' The menu's access restriction is stored as RW; further down it decides whether
                ' the value cell gets the context menu.
                Me.VariableInRow(Row).RW = Menu(i).accessRightRestriction
                Me.VariableInRow(Row).buttonValue = Menu(i).buttonValue
                Me.VariableInRow(Row).displayFormat = Menu(i).displayFormat
                Me.VariableInRow(Row).gradient = Menu(i).gradient
                Me.VariableInRow(Row).offset = Menu(i).offset
                ' A new row is marked edited when any old row with the same VariableId was edited,
                ' regardless of subindex, so a pending change to one item keeps every row of that
                ' variable marked.
                If Not IsNothing(OldRows) Then
                    For Each o As s_VariableInRow In OldRows
                        If o.Edited And o.VariableId = Menu(i).VariableId Then Me.VariableInRow(Row).Edited = True
                    Next
                End If

                ' Button entries have no value to show, so their value cells are set to empty
                ' text.
                If Menu(i).displayFormat <> "Button" Then
                    If Not Check Then
                        Grid.Item(2, Row).Value = DTYPES.GetIODtoDisplay(D, Me.VariableInRow(Row), clsDataTypes.e_Value.DefaultValue, clsDataTypes.e_GetIODtoDisplayMode.ShowAll)
                        Grid.Item(3, Row).Value = DTYPES.GetIODtoDisplay(D, Me.VariableInRow(Row), clsDataTypes.e_Value.Value, clsDataTypes.e_GetIODtoDisplayMode.ShowAll)
                    Else
                        Grid.Item(2, Row).Value = DTYPES.GetIODtoDisplay(D, Me.VariableInRow(Row), clsDataTypes.e_Value.DefaultValue, clsDataTypes.e_GetIODtoDisplayMode.ShowAll)
                        ' txt is the stored value and txt2 the value read from the device in Check
                        ' mode. They are compared as display text, so two raw values that format
                        ' the same count as equal.
                        Dim txt As String = DTYPES.GetIODtoDisplay(D, Me.VariableInRow(Row), clsDataTypes.e_Value.Value, clsDataTypes.e_GetIODtoDisplayMode.ShowAll)
                        Grid.Item(3, Row).Value = txt    'Value As shown on Device (or Basevalue)
                        Dim txt2 As String = DTYPES.GetIODtoDisplay(D, Me.VariableInRow(Row), clsDataTypes.e_Value.Device, clsDataTypes.e_GetIODtoDisplayMode.ShowAll)
                        Grid.Item(4, Row).Value = txt2    'Value As shown on Device with actual parameter
                        If txt <> txt2 Then
                            Grid.Item(3, Row).Style.BackColor = ColorNotEqual
                            Grid.Item(4, Row).Style.BackColor = ColorNotEqual
                        End If
                    End If
                Else                                       'use the pre-filled Gridcolumn(4) for the text
                    If Not Check Then
                        Grid.Item(2, Row).Value = ""
                        Grid.Item(3, Row).Value = ""
                    Else
                        Grid.Item(2, Row).Value = ""
                        Grid.Item(3, Row).Value = ""
                        Grid.Item(4, Row).Value = ""
                    End If

                End If
                ' The unit abbreviation and its full text come from the menu entry's unit code.
                Grid.Item(UnitColumn, Row).Value = D.GetUnitAbbr(Menu(i).unitCode)
                Grid.Item(UnitColumn, Row).ToolTipText = D.GetUnitText(Menu(i).unitCode)

                ' Only writable rows, or every row when the IgnoreRO setting is on, get the
                ' context menu on the value column.
                If Me.VariableInRow(Row).RW = "rw" Or Me.VariableInRow(Row).RW = "wo" Or
                    INI.DTini.IgnoreRO Then
                    Grid(3, Row).ContextMenuStrip = VariablesContextMenuStrip
                End If

                Row += 1
            Else    'a headline
                ' The deepest non-empty level name decides the indentation: an entry with Level3
                ' set but no Level4 or Level5 gets HirTab(3). Level 1 headlines take their text
                ' from msg instead of the device texts. An entry with no level name adds no row,
                ' and Row is not advanced.
                Dim Menuzeile As String = ""
                If Menu(i).Level5 <> "" Then
                    Menuzeile = HirTab(5) & "[-] " & D.GetText(Menu(i).TextId)
                ElseIf Menu(i).Level4 <> "" Then
                    Menuzeile = HirTab(4) & "[-] " & D.GetText(Menu(i).TextId)
                ElseIf Menu(i).Level3 <> "" Then
                    Menuzeile = HirTab(3) & "[-] " & D.GetText(Menu(i).TextId)
                ElseIf Menu(i).Level2 <> "" Then
                    Menuzeile = HirTab(2) & "[-] " & D.GetText(Menu(i).TextId)
                ElseIf Menu(i).Level1 <> "" Then
                    Menuzeile = HirTab(1) & "[-] " & msg(Menu(i).TextId)
                End If
                If Menuzeile <> "" Then
                    Grid.RowTemplate.DefaultCellStyle.BackColor = ColorHeadline
                    Grid.Rows.Add()
                    Grid.Item(0, Row).Value = Menuzeile
                    ' Set on the row itself because the template is only made read-only once a
                    ' variable row has been added, which may not have happened yet.
                    Grid.Rows.Item(Row).ReadOnly = True
                    Row += 1
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Indentation for variable names: the level's headline indentation plus four more spaces, so
    ''' eight spaces under a level 2 headline. An entry with no level name gets no indentation.
    ''' </summary>
    Private Function FLZ(ByRef menu As clsDevice.s_Menu) As String
        If menu.Level5 <> "" Then
            Return HirTab(5) & "    "
        ElseIf menu.Level4 <> "" Then
            Return HirTab(4) & "    "
        ElseIf menu.Level3 <> "" Then
            Return HirTab(3) & "    "
        ElseIf menu.Level2 <> "" Then
            Return HirTab(2) & "    "
        ElseIf menu.Level1 <> "" Then
            Return HirTab(1) & "    "
        Else : Return ""
        End If

    End Function
    ''' <summary>
    ''' Turns a row's text back into a level number. For headlines, the marker position p gives (p -
    ''' 1) / 4 + 1, so "[-]" at position 1 is level 1 and at position 5 is level 2. For variable
    ''' rows, the count n of leading spaces gives (n - 4) / 4 + 2, so the four spaces FLZ adds at
    ''' level 1 give 2 and eight spaces give 3, one deeper than their headline. A text of only
    ''' spaces counts all of them, and an empty text gives 1.
    ''' </summary>
    Public Function GetMenuHir(ByVal menu As String) As Integer     'Menuename
        'Level 1 wird  nicht eingerückt
        Dim pos As Integer
        pos = InStr(menu, "[+]")
        If pos > 0 Then Return (pos - 1) / 4 + 1
        pos = InStr(menu, "[-]")
        If pos > 0 Then Return (pos - 1) / 4 + 1
        For pos = 0 To menu.Length - 1
            If menu(pos) <> " " Then Exit For
        Next
        Return (pos - 4) / 4 + 2
    End Function
    ''' <summary>
    ''' A headline is any text whose first three characters after trimming are "[+]" or "[-]".
    ''' </summary>
    Public Function IsHeadline(ByVal menu As String) As Boolean    'Menuename
        Dim kopf As String = Left(Trim(menu), 3)
        If kopf = "[+]" OrElse kopf = "[-]" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Switches the first "[-]" in Text to "[+]" or, if there is none, the first "[+]" to "[-]";
    ''' Text is unchanged when neither is present. Indentation before the marker is copied when pos
    ''' is above 2, and Mid keeps at most 100 characters after the marker.
    ''' </summary>
    Public Sub ToggleAufZu(ByRef Text As String)
        Dim pos As Integer
        Dim temp As String = ""
        pos = InStr(Text, "[-]")
        If pos > 0 Then
            If pos > 2 Then
                temp = Mid(Text, 1, pos - 1)
            End If
            temp &= "[+]" & Mid(Text, pos + 3, 100)
            Text = temp
        Else
            pos = InStr(Text, "[+]")
            If pos > 0 Then
                If pos > 2 Then
                    temp = Mid(Text, 1, pos - 1)
                End If
                temp &= "[-]" & Mid(Text, pos + 3, 100)
                Text = temp
            End If
        End If

    End Sub
    ''' <summary>
    ''' One-way form of ToggleAufZu: it only turns "[+]" into "[-]" and leaves text with "[-]" or no
    ''' marker as it is.
    ''' </summary>
    Public Sub MenuAuf(ByRef Text As String)
        Dim pos As Integer
        Dim temp As String = ""
        pos = InStr(Text, "[+]")
        If pos > 0 Then
            If pos > 2 Then
                temp = Mid(Text, 1, pos - 1)
            End If
            temp &= "[-]" & Mid(Text, pos + 3, 100)
            Text = temp
        End If
    End Sub

    ''' <summary>
    ''' Writes the display text of every row whose VariableId matches into the given column and
    ''' colours the whole row: ColorVariable when Equal is set, ColorNotEqual otherwise. Grid row j
    ''' is taken to be InRow(j), so InRow must be the array built together with that grid.
    ''' </summary>
    Public Sub TransferVariableFromIODToDGV(ByRef D As clsDevice, ByVal VarId As String, ByVal InRow As s_VariableInRow(), ByRef DGV As DataGridView, ByVal Column As Integer, ByVal Equal As Boolean)
        If Not IsNothing(InRow) Then
            For j As Integer = 0 To InRow.Length - 1
                If InRow(j).VariableId = VarId Then
                    DGV(Column, j).Value = DTYPES.GetIODtoDisplay(D, InRow(j), clsDataTypes.e_Value.Value, clsDataTypes.e_GetIODtoDisplayMode.ShowAll)
                    Dim c As Color
                    If Equal Then
                        c = ColorVariable
                    Else
                        c = ColorNotEqual
                    End If
                    For spalte As Integer = 0 To DGV.ColumnCount - 1
                        DGV(spalte, j).Style.BackColor = c
                    Next
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Empties the given column in each row whose VariableId matches, leaving colours and the model
    ''' unchanged.
    ''' </summary>
    Public Sub TransferBlankToDGV(ByVal VarId As String, ByVal InRow As s_VariableInRow(), ByRef DGV As DataGridView, ByVal Column As Integer)
        If Not IsNothing(InRow) Then
            For j As Integer = 0 To InRow.Length - 1
                If InRow(j).VariableId = VarId Then
                    DGV(Column, j).Value = ""
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Parses the text typed into a cell into the model through GetDisplayToIOD and returns its
    ''' result. An empty result counts as success and marks the project as changed; any other text
    ''' is passed back to the caller.
    ''' </summary>
    Public Function TransferVariableOrItemFromDGVToIOD(ByRef D As clsDevice, ByVal InRow As s_VariableInRow, ByVal Value As String) As String
        '--- Variable hat geset werden
        TransferVariableOrItemFromDGVToIOD = DTYPES.GetDisplayToIOD(D, InRow, Value)
        If TransferVariableOrItemFromDGVToIOD = "" Then Project.FlagEdited = True
    End Function
    ''' <summary>
    ''' Serializes the variable from the model and writes it to the device. Without an interface
    ''' nothing is sent and True is returned, but the serialization still runs. Otherwise the result
    ''' is the answer of the interface's WriteParameter.
    ''' </summary>
    Public Function WriteVariableFromIODToDevice(ByRef D As clsDevice, ByRef Var As clsIODD.s_Variable, ByRef CSInterface As ClsTopMaster, ByVal Port As Integer) As Boolean
        Dim data_byte As Byte()
        WriteVariableFromIODToDevice = True
        data_byte = Nothing
        DTYPES.ReadBytesFromVar(data_byte, Var, D)    'Datei -> Module
        If Not IsNothing(CSInterface) Then 'Write to Device
            'Workaround for devices with IODD version 1.0.1
            If Var.index = 1 AndAlso Not IsNothing(data_byte) AndAlso data_byte.Length <> 16 AndAlso D.IODDVersion = "1.0.1" Then
                Dim length As Integer = data_byte.Length
                ReDim Preserve data_byte(15)    'Set the length to 16
                ' Copies from the highest index down, so each source byte is read before the
                ' zeroing of an earlier step could reach it.
                For i As Integer = 15 To 16 - length Step -1
                    data_byte(i) = data_byte(i - 16 + length)
                    data_byte(i - 16 + length) = 0
                Next
                ReDim Preserve data_byte(11)    'remove the 4 Byte Device-ID
            End If

            ' Parameter writes use subindex 0, which writes the whole variable.
            WriteVariableFromIODToDevice = CSInterface.WriteParameter(Port, Var.index, 0, data_byte)
            If Not WriteVariableFromIODToDevice Then
                Dim ErrorCode As ClsIIolinkCommunication.eIOL_Error = CSInterface.LastComError
            End If
        End If
    End Function
    ''' <summary>
    ''' Serializes an output process data variable and sends it with WriteProcessOutputs; without an
    ''' interface nothing is sent and True is returned.
    ''' </summary>
    Public Function WriteProcessDataFromIODToDevice(ByRef D As clsDevice, ByRef Var As clsIODD.s_Variable, ByRef CSInterface As ClsTopMaster, ByVal Port As Integer) As Boolean
        Dim data_byte As Byte()

        WriteProcessDataFromIODToDevice = True
        data_byte = Nothing
        DTYPES.ReadBytesFromVar(data_byte, Var, D)    'Datei -> Module
        If Not IsNothing(CSInterface) Then 'Write to Device
            WriteProcessDataFromIODToDevice = CSInterface.WriteProcessOutputs(Port, data_byte)
        End If
    End Function

    ''' <summary>
    ''' Result of one read-and-compare. Equal is False when stored and device bytes differ or the
    ''' read failed. ErrorCode is 0 on success, 1 for a failed read or for an answer too short for a
    ''' non-string type, and 2 for an answer that is too long.
    ''' </summary>
    Structure s_CheckVariable
        Dim Equal As Boolean
        Dim ErrorCode As Integer  '1=lese Fehler, 2= len incompatible.
    End Structure

    ''' <summary>
    ''' Reads one variable from the device, compares the answer byte by byte with the model's
    ''' current serialization, and then stores the device bytes in the model, passing Check on to
    ''' WriteBytesToVar and VariableValue. Failed reads and length mismatches show a message, store
    ''' "####" as the variable's value and return early with an error code. The project is marked as
    ''' changed before anything else, even when the read fails.
    ''' </summary>
    Public Function ReadVariableFromDeviceToIOD(ByRef D As clsDevice, ByVal VariableId As String, ByVal Check As Boolean, ByRef CSInterface As ClsTopMaster, ByVal Port As Integer) As s_CheckVariable
        Dim Data_byte_current As Byte()
        Dim Data_byte_current_read As Byte()
        Dim Var As clsIODD.s_Variable
        Dim ErrorCode As ClsIIolinkCommunication.eIOL_Error
        Dim msgText As String

        Project.FlagEdited = True
        Var = D.GetVariable(VariableId)

        ' Subindex 0 reads the whole variable.
        Data_byte_current_read = CSInterface.ReadParameter(Port, Var.index, 0)
        ReadVariableFromDeviceToIOD.Equal = True
        ReadVariableFromDeviceToIOD.ErrorCode = 0

        If IsNothing(Data_byte_current_read) Then
            ErrorCode = CSInterface.LastComError
            msgText = ErrorCode.ToString
            msgText = msg(msgText)
            ReadVariableFromDeviceToIOD.ErrorCode = 1
            MsgBox(msg("ReadError") & " '" & D.GetText(Var.Name.textId) & "'" & vbNewLine & msgText &
                   ": Index = " & CStr(Var.index), MsgBoxStyle.Critical)
            ' The stored value is replaced by the marker "####" at subindex 0, so the old value no
            ' longer stands.
            D.VariableValue(Var.id, 0, Check) = "####"       'Error in Normal Coding => anderes Kennzeichen
            Return ReadVariableFromDeviceToIOD
        End If
        'erstmal nur die Strings, danach die Bytes,da die IODD noch für das Schreiben der Bytes notwendig ist.
        Data_byte_current = Nothing
        ' The model's bytes are taken before the device answer is stored, because they serve both
        ' as the reference for the comparison and as the expected length. A Nothing result becomes
        ' an empty array so the length checks below still work.
        DTYPES.ReadBytesFromVar(Data_byte_current, Var, D)
        If IsNothing(Data_byte_current) Then Data_byte_current = New Byte() {}
        '-------------------------------------------------------------------------------------
        'Workaround for devices with IODD version 1.0.1 (auch andere?), Weiß nicht ob bei IOLINK Ready Events
        'könnte als Konzept noch bei anderen Versionen nachgerüstet werden, da dann auch 16 Byte geschickt werden.
        If D.IODDVersion = "1.0.1" And Var.index = 1 Then
            ReDim Preserve Data_byte_current_read(Data_byte_current_read.Length + 3)
            For i As Integer = 0 To Data_byte_current.Length - 1
                Data_byte_current_read(i) = Data_byte_current_read(i + 16 - Data_byte_current.Length)
            Next
            ReDim Preserve Data_byte_current_read(Data_byte_current.Length - 1)
            '-------------------------------------------------------------------------------------
        End If
        ' A short answer is padded with zero bytes for OctetStringT and StringT; every other type
        ' fails with error 1 and Equal False.
        If Data_byte_current.Length > Data_byte_current_read.Length Then
            If Var.Datatype.xsitype = "OctetStringT" OrElse
                Var.Datatype.xsitype = "StringT" Then
                ReDim Preserve Data_byte_current_read(Data_byte_current.Length - 1)
            Else
                MsgBox(msg("WrongLength") & " '" & D.GetText(Var.Name.textId) & "'", MsgBoxStyle.Critical)
                D.VariableValue(Var.id, 0, Check) = "####"
                ReadVariableFromDeviceToIOD.ErrorCode = 1
                ReadVariableFromDeviceToIOD.Equal = False
                Return ReadVariableFromDeviceToIOD
            End If
        End If
        ' A longer answer is cut to the stored length for index 1 only; for any other index it
        ' fails with error 2.
        If Data_byte_current.Length < Data_byte_current_read.Length Then
            If Var.index = 1 Then
                ReDim Preserve Data_byte_current_read(Data_byte_current.Length - 1)
            Else
                Dim msgg As String
                msgg = msg("WrongLength")
                msgg &= " '" & D.GetText(Var.Name.textId) & "'"
                MsgBox(msgg, MsgBoxStyle.Critical)
                D.VariableValue(Var.id, 0, Check) = "####"
                ReadVariableFromDeviceToIOD.ErrorCode = 2
                ReadVariableFromDeviceToIOD.Equal = False
                Return ReadVariableFromDeviceToIOD
            End If
        End If

        'Equal    -->    Compare strings
        'Write back in var
        For i As Integer = 0 To Data_byte_current.Length - 1
            ' After the checks, both arrays have the same length, so every byte is compared; a
            ' single differing byte makes Equal False.
            ReadVariableFromDeviceToIOD.Equal = ReadVariableFromDeviceToIOD.Equal And Data_byte_current_read(i) = Data_byte_current(i)
        Next

        ' The device bytes replace the model's value even when they differ, so the model
        ' afterwards holds what the device reported.
        DTYPES.WriteBytesToVar(D, Var, Data_byte_current_read, Check)    'ProzessDaten -> Module -> Datei
        Return ReadVariableFromDeviceToIOD
    End Function

    Public Sub ShowErrorInDGV(ByRef vIOD As clsDevice, ByRef var As clsIODD.s_Variable, ByVal InRow As s_VariableInRow(), ByRef DGV As DataGridView, ByVal Column As Integer, ByVal Equal As Boolean)
    End Sub

    Public Sub WriteVariableItemToDevice(ByRef vIOD As clsDevice, ByRef Var As clsIODD.s_Variable, ByRef CSInterface As ClsTopMaster, ByVal Port As Integer)
        Stop
    End Sub
    Public Function ReadVariableItemFromDeviceToIOD() As s_CheckVariable
        Project.FlagEdited = True
        ReadVariableItemFromDeviceToIOD.Equal = False
        ReadVariableItemFromDeviceToIOD.ErrorCode = 1
    End Function
    ''' <summary>
    ''' True when any row of the parameter grid holds a change not yet downloaded; False when there
    ''' are no rows.
    ''' </summary>
    Public Function RowsEdited() As Boolean
        If Not IsNothing(VariableInRow) Then
            For i As Integer = 0 To VariableInRow.Length - 1
                If VariableInRow(i).Edited Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Clears every Edited flag in the parameter rows.
    ''' </summary>
    Public Sub ResetRowEditFlags()
        If Not IsNothing(VariableInRow) Then
            For i As Integer = 0 To VariableInRow.Length - 1
                VariableInRow(i).Edited = False
            Next
        End If
    End Sub
    ''' <summary>
    ''' When ONLINE, reads the user's variable list from the device, then rebuilds the parameter
    ''' grid and, outside Check mode, the process data grid. In Check mode the device values are
    ''' compared with the stored ones, and the user sees either a message that they are equal or the
    ''' check dialog. Marks the port's simulation as initialized. Returns True in every case.
    ''' </summary>
    Public Function Upload(ByRef D As clsDevice, ByRef DGV_Parameter As DataGridView, ByRef DGV_ProcessData As DataGridView, ByRef CMS As ContextMenuStrip, ByRef CSInterface As ClsTopMaster, ByVal Port As Integer, ByVal Check As Boolean) As Boolean
        Upload = True
        Dim Equal As Boolean = True
        If ONLINE Then
            Dim Vars() As String
            If Check Then
                Vars = D.VariableListForUpDownload(INI.DTini.User, clsDevice.e_UpDown.ReadCheck)
            Else
                Vars = D.VariableListForUpDownload(INI.DTini.User, clsDevice.e_UpDown.Read)
            End If

            If Not IsNothing(Vars) Then
                Dim InfoC As s_CheckVariable
                For i As Integer = 0 To Vars.Length - 1
                    InfoC = ReadVariableFromDeviceToIOD(D, Vars(i), Check, CSInterface, Port)    'Datei -> Module -> Datei
                    ' A read error counts as a difference, so the overall result cannot report
                    ' equality after a failure.
                    If InfoC.ErrorCode > 0 Then InfoC.Equal = False

                    Equal = Equal And InfoC.Equal
                    ' Progress in percent of variables started: with 50 variables, i = 25 shows
                    ' 50. The bar is reset to 0 after the loop.
                    frmMain.TSProgressbar.Value = i * 100 / Vars.Length
                    ' In simulation, each variable adds a 100 ms pause.
                    If Project.Simulation Then
                        Threading.Thread.Sleep(100)
                    End If
                Next i
            End If

            ' The grids are rebuilt even when some reads failed, so they show whatever the model
            ' now holds.
            WriteMenuStructureToGrid(D, DGV_Parameter, Check, CMS, INI.DTini.User)      'Process Data and Parameter
            If Not Check Then WriteProcessDataStructureToGrid(D, DGV_ProcessData, CMS)
            ' Once set, Download uses the user's write list for this port instead of the
            ' InitSimulation list.
            SimulationInitialized(Port) = True
            frmMain.TSProgressbar.Value = 0
            If Check Then
                If Equal Then
                    MsgBox(msg("ParameterEqual"), MsgBoxStyle.Information)
                Else
                    frmCheckParameter.ShowDialog()
                End If
            End If
        End If

        Return Upload
    End Function
    ''' <summary>
    ''' Refreshes values that can change at runtime. Dynamic variables are read and written straight
    ''' into column 3 of the existing parameter grid. Condition variables are read, and if any of
    ''' them differs from the stored bytes or fails to read, both grids are rebuilt from the updated
    ''' model. Returns True in every case, also offline, where nothing is read.
    ''' </summary>
    Public Function UploadDynamic(ByRef D As clsDevice, ByRef DGV_Parameter As DataGridView, ByRef DGV_ProcessData As DataGridView, ByRef CMS As ContextMenuStrip, ByRef CSInterface As ClsTopMaster, ByVal Port As Integer) As Boolean
        If Not ONLINE Then
            Return True
        End If

        '--- Dynamische Var
        Dim Vars() As String = D.VariableListForUpDownload(INI.DTini.User, clsDevice.e_UpDown.ReadDynamic)

        If Not IsNothing(Vars) Then
            Dim InfoC As s_CheckVariable
            For i As Integer = 0 To Vars.Length - 1
                InfoC = ReadVariableFromDeviceToIOD(D, Vars(i), False, CSInterface, Port)    'Datei -> Module -> Datei
                ' Relies on VariableInRow matching the current parameter grid. The read result is
                ' not checked here; whatever the model holds afterwards is shown and coloured as
                ' equal.
                TransferVariableFromIODToDGV(D, Vars(i), VariableInRow, DGV_Parameter, 3, True)    'Datei -> DatenGRIDvIEW
            Next i
        End If

        '--- Bedingte Variable
        Dim InfoD As s_CheckVariable, Equal As Boolean
        Equal = True
        Vars = D.VariableListForUpDownload(INI.DTini.User, clsDevice.e_UpDown.ReadConditions)

        If Not IsNothing(Vars) Then
            For i As Integer = 0 To Vars.Length - 1
                InfoD = ReadVariableFromDeviceToIOD(D, Vars(i), False, CSInterface, Port)    'Datei -> Module -> Datei
                If InfoD.ErrorCode > 0 Then InfoD.Equal = False
                Equal = Equal And InfoD.Equal
            Next i

        End If


        ' The grids are rebuilt only when a condition variable changed or failed; the dynamic
        ' values were already written into the existing rows.
        If Not Equal Then
            WriteMenuStructureToGrid(D, DGV_Parameter, False, CMS, INI.DTini.User)      'Process Data and Parameter
            WriteProcessDataStructureToGrid(D, DGV_ProcessData, CMS)
        End If
        Return True

    End Function
    ''' <summary>
    ''' When ONLINE, clears all edit marks and writes a list of variables from the model to the
    ''' device. For a simulated port that is not yet initialized, the InitSimulation list is used
    ''' instead of the user's write list, and the port is then marked initialized. The results of
    ''' single writes are not checked.
    ''' </summary>
    Public Sub Download(ByRef D As clsDevice, ByRef CSInterface As ClsTopMaster, ByVal Port As Integer)
        If ONLINE Then
            Dim Vars() As String
            'Clear all
            If Not IsNothing(VariableInRow) Then
                For j As Integer = 0 To VariableInRow.Length - 1
                    VariableInRow(j).Edited = False
                Next
            End If
            '--- Variable holen   
            If Project.Simulation And Not SimulationInitialized(Port) Then
                ' The InitSimulation role and list fill a fresh simulated port once, before any
                ' upload or download has marked it initialized.
                Vars = D.VariableListForUpDownload(clsDevice.e_UserRole.InitSimulation, clsDevice.e_UpDown.InitSimulation)
            Else
                Vars = D.VariableListForUpDownload(INI.DTini.User, clsDevice.e_UpDown.Write)
            End If
            If Not IsNothing(Vars) Then
                'Write to Device
                For i As Integer = 0 To Vars.Length - 1
                    ' Each variable is looked up by id and written whole with subindex 0, through
                    ' the same path as a single parameter write.
                    WriteVariableFromIODToDevice(D, D.GetVariable(Vars(i)), CSInterface, Port)
                    frmMain.TSProgressbar.Value = i * 100 / Vars.Length
                    If Project.Simulation Then
                        Threading.Thread.Sleep(100)
                    End If
                Next i
            End If
            SimulationInitialized(Port) = True
            frmMain.TSProgressbar.Value = 0

        End If
    End Sub


End Class
