''' <summary>
''' Scope page of ucDT_IODTgen. The parent hands itself over (New1) and reports the online state;
''' Halt stops the recording when the parent leaves the page or stops polling.
''' </summary>
Public Class ucScope
    Inherits System.Windows.Forms.UserControl

    Public Parent_IODTgen As ucDT_IODTgen
    Public IsOnline As Boolean
    Public WithEvents TimerScope As New Timer With {.Interval = 100}

    Public Sub New()
        Name = "ucScope"
    End Sub

    Sub New1(ByVal parent As ucDT_IODTgen)
        Parent_IODTgen = parent
    End Sub

    Sub GoOnline(ByVal online As Boolean)
        IsOnline = online
        If Not online Then Halt()
    End Sub

    Sub Halt()
        TimerScope.Enabled = False
    End Sub
End Class
