Imports IOLDT_C

Public Class clsFirewall
    
    ''' <summary>
    ''' OpenFirewall - opens firewall for application
    ''' </summary>
    ''' <remarks>this works only if the application is running with elevated rights</remarks>
    Public Sub OpenFirewall()

        ' Chr(34) quotes the name and path so a directory containing spaces stays one netsh
        ' argument.
        Dim myApp As String = Chr(34) & My.Application.Info.AssemblyName & Chr(34)
        Dim myExe As String = Chr(34) & My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe" & Chr(34)
        Try
            'this works only in elevated mode
            Select Case Environment.OSVersion.Version.Major
                Case 5 'this works on XP
                    Shell("netsh firewall add allowedprogram mode=ENABLE profile=ALL name=" & myApp & " program=" & myExe, AppWinStyle.MinimizedFocus)
                Case 6 'this works on Windows 7, Vista
                    ' Each advfirewall rule covers one direction, so inbound and outbound each
                    ' need their own rule.
                    Shell("netsh advfirewall firewall add rule action=allow profile=any protocol=any enable=yes direction=in name=" & myApp & " program=" & myExe, AppWinStyle.MinimizedFocus)
                    Shell("netsh advfirewall firewall add rule action=allow profile=any protocol=any enable=yes direction=out name=" & myApp & " program=" & myExe, AppWinStyle.MinimizedFocus)
                ' Other major versions add no rule and show no message.
                Case Else
                    Exit Sub
            End Select
        Catch ex As Exception
            ' Shell does not wait for netsh, so only a failure to start it lands here.
            MsgBox(msg("ConfigureFirewall", "Automatic configuration of the firewall failed. Please ask you administrator for configuration."), MsgBoxStyle.Critical, cTitel)
        End Try
    End Sub
End Class
