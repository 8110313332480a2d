''' <summary>
''' Shows a parameter grid whose last column fills the remaining width. Open runs the resize logic
''' once, then applies the language texts. The vIOD argument is not used here.
''' </summary>
Public Class frmCheckParameter
    Dim STAB As New clsStructuredTables

    Public Sub Open(ByRef vIOD As clsDevice)
        DGV_Parameter_Resize(Nothing, Nothing)

        Texts.SetLanguage([Name], Me)
    End Sub

    Private Sub DGV_Parameter_Resize(ByVal sender As System.Object, _
                                     ByVal e As System.EventArgs) _
                                     Handles DGV_Parameter.Resize
        ' Column 5 gets what is left after columns 0–4 and a 24-pixel margin, e.g. a 600-pixel
        ' grid with 400 pixels of other columns gives 176.
        DGV_Parameter.Columns(5).Width = DGV_Parameter.Width - 24 _
        - DGV_Parameter.Columns(0).Width - DGV_Parameter.Columns(1).Width _
        - DGV_Parameter.Columns(2).Width - DGV_Parameter.Columns(3).Width _
        - DGV_Parameter.Columns(4).Width
    End Sub

End Class
