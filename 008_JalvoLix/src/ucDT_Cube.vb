''' <summary>
''' Panel of a Cube IO-Link master (Profibus head with modules): the same "Config" page as the BNI
''' panel; it keeps its own name and its own selected tab.
''' </summary>
Public Class ucDT_Cube
    Inherits ucDT_BNI_PBPN

    Public Sub New()
        Name = "ucDT_Cube"
    End Sub

    Protected Overrides Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        frmMain.vDTCUBE_SelectedTab = TabControl1.SelectedTab.Name
    End Sub
End Class
