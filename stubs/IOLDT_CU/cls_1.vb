''' <summary>
''' Stands in for the customisation add-in (IOLDT_CU*.dll) that IOLDT_C's clsCustom loads from
''' the program's folder; the add-in itself is not available. It supplies this installation's own
''' title, folders, tool-calling GUID, features and supported masters. It holds no licence: C1
''' never gives the copyright text of a valid installation, so clsCustom's evaluation check keeps
''' refusing.
''' </summary>
Public Class cls_1
    Inherits IOLDT_C.cls1

    Private Const Title As String = "IO-Link Device Tool"
    Private Const Company As String = "IOLDT"

    Public Overrides Function C1(ByVal Id As Integer) As String
        Return "Customisation stand-in " & Id & ": not licensed"
    End Function

    Public Overrides ReadOnly Property C2() As String
        Get
            Return Title
        End Get
    End Property

    Public Overrides ReadOnly Property C3() As String
        Get
            Return Company
        End Get
    End Property

    Public Overrides ReadOnly Property C21() As String
        Get
            Return Title
        End Get
    End Property

    Private WithEvents SplashTimer As Timer
    Private Splash As Form

    ''' <summary>
    ''' 0: splash screen for two seconds; 2: about box.
    ''' </summary>
    Public Overrides Sub C4(ByVal Screen As Integer)
        Dim Version As String = System.Reflection.Assembly.GetEntryAssembly()?.GetName().Version?.ToString
        Select Case Screen
            Case 0
                Splash = New Form With {.Text = Title, .FormBorderStyle = FormBorderStyle.FixedDialog,
                    .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(360, 120), .ShowInTaskbar = False}
                Splash.Controls.Add(New Label With {.Text = Title & " " & Version & vbCrLf & Company, .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleCenter})
                SplashTimer = New Timer With {.Interval = 2000}
                Splash.Show()
                SplashTimer.Start()
            Case 2
                MsgBox(Title & vbCrLf & "Version " & Version & vbCrLf & Company, MsgBoxStyle.Information, Title)
        End Select
    End Sub

    Private Sub SplashTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles SplashTimer.Tick
        SplashTimer.Stop()
        Splash.Close()
    End Sub

    Public Overrides ReadOnly Property C5() As String
        Get
            Return "{65B51B44-6AD1-41BE-8D4A-57834C667F5C}"
        End Get
    End Property

    Public Overrides ReadOnly Property C8() As Integer
        Get
            Return CustomFeatureMasterImport Or CustomFeatureSafety Or CustomFeatureWireless Or
                   CustomFunctionBlock Or CustomTechnologyInterfaces Or CustomV5 Or CustomImport31
        End Get
    End Property

    ''' <summary>
    ''' One entry with an empty vendor ID: every master is supported.
    ''' </summary>
    Public Overrides Function C9() As clsSupportedMaster()
        Return {New clsSupportedMaster}
    End Function

End Class
