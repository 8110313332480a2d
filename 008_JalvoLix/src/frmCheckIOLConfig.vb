''' <summary>
''' Compares the IO-Link device names configured on each master port with the devices found in the
''' catalog, and lists them in a grid. It colours each row by whether the names match, and shows the
''' OK button only when at least one port differs or holds a valid but unknown device. Call
''' ShowConfig before showing the form. After the dialog closes, the caller reads Übernehmen to
''' learn whether OK or Abbruch was pressed.
''' </summary>
Public Class frmCheckIOLConfig
    Public Übernehmen As Boolean = False

    Public Sub ShowConfig(ByVal DevFromCtg() As ClsCatalog.s_Device, ByVal IOLP() As clsProject.s_Device.s_IOL_Master_Ports)
        Texts.SetLanguage([Name], Me)
        Dim AnzPorts, ivon, ibis, X, tmp, width, height As Integer

        '<COM:4> l.Length = 8
        '<USB:1> l.Length = 1
        'USB: ivon =0, ibis=0
        'COM: ivon=4, ibis=7
        Select Case IOLP.Length
            ' The port array length chooses the range of port indexes to list. For any other
            ' length, ivon and ibis keep their default of 0, so only port 0 is shown.
            Case 8 'COM
                ivon = 4
                ibis = 7
            Case 1    'USB
                ivon = 0
                ibis = 0
            Case 2    'CP160
                ivon = 0
                ibis = 1
            Case 4
                ivon = 0
                ibis = 3
        End Select

        With DGV_Config
            .Rows.Clear()
            Dim n As Boolean = False
            For X = ivon To ibis
                ' Grid rows start at 0 whatever the first port is, e.g. a COM port X=5 goes to row
                ' 5-4=1.
                tmp = X - ivon
                Dim zweifel, Fehler As Boolean
                zweifel = True
                Fehler = False
                .Rows.Add()
                .Item(0, tmp).Value = X
                .Item(1, tmp).Value = IOLP(X).Pin4.IOLtext
                If DevFromCtg(X).CatalogInfo.ProductName = "" Then
                    If DevFromCtg(X).CatalogInfo.VendorId <> "" Then
                        Dim vid_str As String = DevFromCtg(X).CatalogInfo.VendorId
                        ' Hex digits are left-padded and cut to width, e.g. Hex "1A" gives
                        ' "0001A", then "001A".
                        vid_str = "0x" & Strings.Right("000" & Hex(vid_str), 4)

                        Dim id_str As String = DevFromCtg(X).CatalogInfo.DeviceId
                        id_str = "0x" & Strings.Right("00000" & Hex(id_str), 6)

                        ' A valid device with no product name counts as unknown and sets Fehler,
                        ' which forces OK visible. A device that is not valid is only labelled.
                        If Custom.IsValidDevice(DevFromCtg(X).CatalogInfo.DeviceId, DevFromCtg(X).CatalogInfo.VendorId) Then
                            .Item(2, tmp).Value = msg("Unknown") & vid_str & " - " & id_str & " "
                            Fehler = True
                        Else
                            .Item(2, tmp).Value = msg("NotAllowed") & vid_str & " - " & id_str & " "
                        End If
                        ' Clearing zweifel keeps devices identified only by IDs from ever turning
                        ' green.
                        zweifel = False
                    Else
                        .Item(2, tmp).Value = ""
                    End If
                Else
                    .Item(2, tmp).Value = DevFromCtg(X).CatalogInfo.ProductName
                End If

                ' A row is green only when the names match and the device was not identified by
                ' IDs alone.
                If IOLP(X).Pin4.IOLname = DevFromCtg(X).Name And zweifel Then
                    .Rows.Item(tmp).DefaultCellStyle.BackColor = Color.LightGreen
                Else
                    .Rows.Item(tmp).DefaultCellStyle.BackColor = Color.LightSalmon
                End If
                ' And binds tighter than Or, so this reads (names differ And zweifel) Or Fehler.
                If IOLP(X).Pin4.IOLname <> DevFromCtg(X).Name And zweifel Or Fehler = True Then
                    n = True
                End If
            Next
            cmdOk.Visible = n
        End With

        width = 0
        For X = 0 To DGV_Config.ColumnCount - 1
            width += DGV_Config.Columns.Item(X).Width
        Next X
        ' The form width is the sum of the column widths plus 10 pixels.
        Me.Width = width + 10

        height = 0
        ibis = DGV_Config.Rows.Count - 1
        For X = 0 To ibis
            height += DGV_Config.Rows.Item(0).Height
        Next X
        ' The form height is the row count times the height of row 0, plus 84 pixels.
        Me.Height = height + 84
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) _
                            Handles cmdOk.Click
        Übernehmen = True
        ' Close ends the dialog; the form stays alive so the caller can still read Übernehmen.
        Me.Close()
    End Sub

    Private Sub cmdAbbruch_Click(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) _
                                 Handles cmdAbbruch.Click
        Übernehmen = False
        Me.Close()
    End Sub


End Class
