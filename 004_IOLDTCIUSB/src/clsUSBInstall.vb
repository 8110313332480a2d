Option Explicit On

Imports System.IO

Public Class clsUSBInstall

    Public Sub InstallUSB()
        Dim nP As String

        ' --- Calls the Windows installation program of the FTDI USB Drivers (Windows).
        nP = My.Application.Info.DirectoryPath & "\Driver\USB\Spawndpinst.exe"
        ' Without the installer file nothing starts and the caller gets no error; otherwise it
        ' runs from its own folder.
        If Not My.Computer.FileSystem.FileExists(nP) Then
            Exit Sub
        Else
            Dim nPinfo = New ProcessStartInfo(nP)
            nPinfo.WorkingDirectory = Path.GetDirectoryName(nP)
            Process.Start(nPinfo)
        End If
    End Sub

End Class
