' Loads a project topology into a tree view and keeps a per-project folder of IO-Link description
' files in step with the application's Devices\IO-Link folder. Load_Topologie either merges a TPF
' file with the saved project file (TCI mode) or loads the project file alone, copies the project
' folder's files into the device folder, fills the tree and registers FNL gateways.
' WriteProjectFolder does the reverse: it empties the project folder and copies into it the IODD
' files, vendor logos, icons and symbols that the current devices use. The state is shared through
' the global Project and Ctg objects, and the private Prj holds the saved project file while
' Combine_ProjectFile_TPF merges it into Project.
#Region "Imports"

Imports System.Xml
Imports System.IO
Imports System.Collections.ObjectModel
#End Region

Public Class clsTopologie

#Region "Variables"

    ''' <summary>
    ''' Holds the saved project file read in TCI mode. It is created once per instance and is read
    ''' only by Combine_ProjectFile_TPF.
    ''' </summary>
    Dim Prj As New clsProject
#End Region

#Region "Functions & Subs"

    ''' <summary>
    ''' Returns False only when the non-TCI load reports a non-zero code, and then the tree is left
    ''' as it was. In TCI mode a TPF with no related project path ends the whole application.
    ''' </summary>
    Function Load_Topologie(ByRef TV As TreeView, ByVal TPFile As String) As Boolean

        Cursor.Current = Cursors.WaitCursor

        ' In TCI mode Project is first filled from the TPF, and its ProjectRelatedPath then names
        ' the project file that gets merged into it.
        If TCI = True And TPFile <> "" Then : Project.LoadFromTPF(TPFile)

            If Project.ProjectRelatedPath = "" Then
                MsgBox(msg("NoProjectWithTCI"), MsgBoxStyle.Critical)
                End
            End If

            LoadProjectFolder(Project.ProjectRelatedPath)

            ' Only result 2 is reported. Any other result still goes on to the merge with whatever
            ' Prj now holds.
            Select Case Prj.LoadProjectFile(Project.ProjectRelatedPath)

                Case Is = 2 : MsgBox(msg("NotValidProjectFormat"), MsgBoxStyle.Exclamation)

            End Select

            ' This must follow both loads, because it copies from Prj into the TPF data already in
            ' Project.
            Combine_ProjectFile_TPF()
            ' The merged state differs from the saved file, so it is marked as edited.
            Project.FlagEdited = True

        Else

            ' TPFile is ignored on this path, and the path already held in
            ' Project.ProjectRelatedPath is used.
            LoadProjectFolder(Project.ProjectRelatedPath)

            Select Case Project.LoadProjectFile(Project.ProjectRelatedPath)

                ' Zero means the file loaded, so the project starts out unedited.
                Case Is = 0 : Project.FlagEdited = False
                Case Else : Return (False)

            End Select

        End If


        ' A locked simulation menu (demo) stays on whatever the project file says.
        frmMain.SimulationOnOff(Project.Simulation Or Not frmMain.TSM_Simulation.Enabled)
        ' The tree and the FNL entries are built from Project only after it has been loaded or
        ' merged.
        Project.LoadTopologyTreeview(TV)
        WriteFNLToRegistry()

        Cursor.Current = Cursors.Default

        Return (True)

    End Function

    ''' <summary>
    ''' Always returns True, and returns early without error when the path or the derived folder
    ''' does not exist. Outside TCI mode the last four characters are cut off, so "C:\P\Plant.xml"
    ''' gives the folder "C:\P\Plant".
    ''' </summary>
    Private Function LoadProjectFolder(ByVal ProjectFile As String) As Boolean


        ' Dir with the Directory attribute returns an empty string when nothing of that name
        ' exists.
        If Dir(ProjectFile, FileAttribute.Directory) = "" Then : Return (True) : End If


        Dim file As String
        If TCI = True Then

            file = ProjectFile + "\" + GetFile(ProjectFile) + " Project"

        Else
            file = Mid(ProjectFile, 1, ProjectFile.Length - 4)
        End If

        If Dir(file, FileAttribute.Directory) = "" Then : Return (True) : End If

        Dim Paths As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(file)
        Dim path As String
        For Each path In Paths

            ' A file already in the device folder is never replaced, so the installed copy wins
            ' over the project's copy.
            If My.Computer.FileSystem.FileExists(Application.StartupPath & "\Devices\IO-Link\" & GetFile(path)) = False Then
                My.Computer.FileSystem.CopyFile(path, Application.StartupPath & "\Devices\IO-Link\" & GetFile(path), True)
            End If

        Next path

        'KAT
        With frmMain
            ' The catalog is rebuilt so that description files copied from the project show up in
            ' the catalog tree.
            Ctg.ActuateCatalog(.TreeViewKatalog)
        End With

        Return (True)

    End Function

    ''' <summary>
    ''' Always returns True. For an .XML path the folder is the file name without its extension, for
    ''' example "C:\P\Plant.xml" gives "C:\P\Plant". Any other path is treated as a directory, and
    ''' the folder "IO-Link Device Tool Project" is made inside it.
    ''' </summary>
    Public Function WriteProjectFolder(ByVal ProjectFile As String)


        Dim Write As String
        Dim Read As String

        If UCase(Right(ProjectFile, 4)) = ".XML" Then
            Write = Left(ProjectFile, ProjectFile.Length - 4)
        Else : Write = ProjectFile + "\" + Left("IO-Link Device Tool Project.xml", "IO-Link Device Tool Project.xml".Length - 4)
        End If

        Read = Application.StartupPath & "\Devices\IO-Link"

        If Dir(Write, FileAttribute.Directory) = "" Then : MkDir(Write) : End If
        ' Every file is deleted first, so the folder holds only what the current devices need.
        ' Files of removed devices do not linger.
        If Dir(Write & "\*.*") <> "" Then : Kill(Write & "\*.*") : End If
        ' With no devices, the folder stays empty.
        If IsNothing(Project.Devices) = True Then : Return (True) : End If

        Dim Device As clsProject.s_Device, File As ClsCatalog.s_IODD_File, e As Exception, i As Integer
        For Each Device In Project.Devices

            ' Only entries with an IO-Link path part carry IODD files to copy.
            If Device.Path.IOLink = "" Then : Continue For : End If

            For Each File In Device.CatalogInfo.IODD_Files

                Try

                    ' Overwriting lets several devices that share one IODD copy it again without
                    ' error.
                    My.Computer.FileSystem.CopyFile(Read & "\" & File.IODD, Write & "\" & File.IODD, True)

                Catch

                    ' A failed copy is reported only when the target is still missing, so an older
                    ' copy already in place is accepted silently.
                    If My.Computer.FileSystem.FileExists(Write & "\" & File.IODD) = False Then
                        MsgBox(msg("ContentIOLFolderCorrupt"), MsgBoxStyle.Critical)
                    End If

                End Try

            Next File

            If Device.CatalogInfo.VendorLogo <> "" Then

                Try

                    My.Computer.FileSystem.CopyFile(Read & "\" & Device.CatalogInfo.VendorLogo, Write & "\" & Device.CatalogInfo.VendorLogo, True)

                Catch e

                    If My.Computer.FileSystem.FileExists(Write & "\" & Device.CatalogInfo.VendorLogo) = False Then
                        MsgBox(msg("ContentIOLFolderCorrupt"), MsgBoxStyle.Critical)
                    End If

                End Try

            End If

            ' Icons and symbols are not stored on the project device. They come from every catalog
            ' entry whose DeviceId and VendorId both match it.
            If IsNothing(Ctg.IOL_Devices) = False Then

                For i = 0 To Ctg.IOL_Devices.Length - 1

                    With Ctg.IOL_Devices(i).CatalogInfo

                        If .DeviceId = Device.CatalogInfo.DeviceId And .VendorId = Device.CatalogInfo.VendorId Then
                            If Ctg.IOL_Devices(i).CatalogInfo.deviceIcon <> "" Then
                                Try
                                    My.Computer.FileSystem.CopyFile(Read & "\" & Ctg.IOL_Devices(i).CatalogInfo.deviceIcon, Write & "\" & Ctg.IOL_Devices(i).CatalogInfo.deviceIcon, True)

                                Catch e

                                    If My.Computer.FileSystem.FileExists(Write & "\" & Ctg.IOL_Devices(i).CatalogInfo.deviceIcon) = False Then
                                        MsgBox(msg("ContentIOLFolderCorrupt"), MsgBoxStyle.Critical)
                                    End If

                                End Try
                            End If
                            If Ctg.IOL_Devices(i).CatalogInfo.deviceSymbol <> "" Then
                                Try
                                    My.Computer.FileSystem.CopyFile(Read & "\" & Ctg.IOL_Devices(i).CatalogInfo.deviceSymbol, Write & "\" & Ctg.IOL_Devices(i).CatalogInfo.deviceSymbol, True)

                                Catch e

                                    If My.Computer.FileSystem.FileExists(Write & "\" & Ctg.IOL_Devices(i).CatalogInfo.deviceSymbol) = False Then
                                        MsgBox(msg("ContentIOLFolderCorrupt"), MsgBoxStyle.Critical)
                                    End If

                                End Try
                            End If
                        End If
                    End With

                Next

            End If

        Next Device

        Return (True)

    End Function


    ''' <summary>
    ''' Merges the saved project file (Prj) into the TPF-based Project. Settings, change history and
    ''' bus configuration come from the file, and so do the IO-Link port data and the IO-Link child
    ''' devices.
    ''' </summary>
    Private Sub Combine_ProjectFile_TPF()

        Dim i As Integer, j As Integer, Dev As clsProject.s_Device, DevOld As clsProject.s_Device

        Project.Simulation = Prj.Simulation
        Project.Info = Prj.Info


        If IsNothing(Prj.Changes) = False Then

            ' Changes is replaced only when the file has some. Otherwise Project keeps its own.
            ReDim Project.Changes(Prj.Changes.Length - 1)

            For i = 0 To Prj.Changes.Length - 1
                Project.Changes(i) = Prj.Changes(i)
            Next

        End If

        ' The selected path is cleared and then set from the selected device. If several devices
        ' are selected, the last one in the array wins.
        With Project.SelectedPathAtTCII
            .CPU = ""
            .SubSystem = ""
            .Device = ""
            .LocalBS = ""
            .LBSModule = ""
            .IOLink = ""
        End With

        If IsNothing(Project.Devices) = False Then

            For i = 0 To Project.Devices.Length - 1

                If IsNothing(Project.Devices(i).Path.IsSelected) = True Then : Project.Devices(i).Path.IsSelected = False : End If
                If Project.Devices(i).Path.IsSelected = True Then
                    With Project.SelectedPathAtTCII
                        .CPU = Project.Devices(i).Path.CPU
                        .SubSystem = Project.Devices(i).Path.SubSystem
                        .Device = Project.Devices(i).Path.Device
                        .LocalBS = Project.Devices(i).Path.LocalBS
                        .LBSModule = Project.Devices(i).Path.LBSModule
                        .IOLink = Project.Devices(i).Path.IOLink
                    End With
                End If


                If IsNothing(Prj.Devices) = False Then

                    For Each Dev In Prj.Devices

                        ' Entries from the file are matched to TPF devices by Name alone.
                        If Project.Devices(i).Path.Name = Dev.Path.Name Then

                            ' A node whose SubSystem equals its own Name takes its gateway, bus
                            ' address, baud rate and IP address from the file.
                            If Project.Devices(i).Path.SubSystem = Project.Devices(i).Path.Name Then
                                Project.Devices(i).Config.Gateway = Dev.Config.Gateway
                                Project.Devices(i).Config.BusAddress = Dev.Config.BusAddress
                                Project.Devices(i).Config.Baudrate = Dev.Config.Baudrate
                                Project.Devices(i).Config.IPAddress = Dev.Config.IPAddress
                            End If

                            ' The condition applies to a matching file entry that is not itself an
                            ' IO-Link device and sits at system, device or LBS-module level. Port
                            ' data is then copied by index. If the TPF device has 8 ports and the
                            ' file entry has 4, ports 0 to 3 are copied and ports 4 to 7 are
                            ' cleared.
                            If (Dev.Path.SubSystem = "" Or (Project.Devices(i).Path.Name = Dev.Path.Device And Dev.Path.LocalBS = "") Or Project.Devices(i).Path.Name = Dev.Path.LBSModule) And Dev.Path.IOLink = "" Then

                                If IsNothing(Project.Devices(i).IOL_Master_Ports) = False Then
                                    For j = 0 To Project.Devices(i).IOL_Master_Ports.Length - 1
                                        If IsNothing(Dev.IOL_Master_Ports) = False AndAlso Dev.IOL_Master_Ports.Length > j Then
                                            With Project.Devices(i).IOL_Master_Ports(j).Pin4
                                                .DeviceID = Dev.IOL_Master_Ports(j).Pin4.DeviceID
                                                .VendorID = Dev.IOL_Master_Ports(j).Pin4.VendorID
                                                .IOLname = Dev.IOL_Master_Ports(j).Pin4.IOLname
                                                .IOLtext = Dev.IOL_Master_Ports(j).Pin4.IOLtext
                                                .MinCycleTime = Dev.IOL_Master_Ports(j).Pin4.MinCycleTime
                                                .NbOfInputDataIOLD = Dev.IOL_Master_Ports(j).Pin4.NbOfInputDataIOLD
                                                .NbOfOutputDataIOLD = Dev.IOL_Master_Ports(j).Pin4.NbOfOutputDataIOLD
                                                .sioSupported = Dev.IOL_Master_Ports(j).Pin4.sioSupported
                                            End With
                                        Else
                                            With Project.Devices(i).IOL_Master_Ports(j).Pin4
                                                .DeviceID = ""
                                                .VendorID = ""
                                                .IOLname = ""
                                                .IOLtext = ""
                                                .MinCycleTime = ""
                                                .NbOfInputDataIOLD = 0
                                                .NbOfOutputDataIOLD = 0
                                                .sioSupported = False
                                            End With
                                        End If
                                    Next j
                                End If


                                ' IO-Link devices from the file whose CPU, SubSystem, Device,
                                ' LocalBS and LBSModule all equal this device's are appended to
                                ' Project. The For i limit was evaluated at loop start, so the
                                ' appended entries are not visited again.
                                For Each DevOld In Prj.Devices
                                    If DevOld.Path.CPU = Project.Devices(i).Path.CPU And _
                                       DevOld.Path.SubSystem = Project.Devices(i).Path.SubSystem And _
                                       DevOld.Path.Device = Project.Devices(i).Path.Device And _
                                       DevOld.Path.LocalBS = Project.Devices(i).Path.LocalBS And _
                                       DevOld.Path.LBSModule = Project.Devices(i).Path.LBSModule And _
                                       DevOld.Path.IOLink <> "" Then

                                        ' The array grows by one element per appended device.
                                        ReDim Preserve Project.Devices(Project.Devices.Length)
                                        Project.Devices(Project.Devices.Length - 1) = DevOld
                                        ' Appended devices are unselected, so they cannot override
                                        ' SelectedPathAtTCII.
                                        Project.Devices(Project.Devices.Length - 1).Path.IsSelected = False

                                    End If
                                Next DevOld

                            End If
                        End If

                    Next Dev

                End If

            Next i
        End If

    End Sub


    ''' <summary>
    ''' Creates an FNL entry for each subsystem-level device (SubSystem set, Device empty) with the
    ''' DP icon, the FNL gateway and a non-empty IP address, passing its bus address and baud rate.
    ''' </summary>
    Sub WriteFNLToRegistry()

        If IsNothing(Project.Devices) = False Then

            For i As Integer = 0 To Project.Devices.Length - 1

                If Project.Devices(i).Path.Device = "" And Project.Devices(i).Path.SubSystem <> "" Then
                    If Project.Devices(i).CatalogInfo.Icon_sel = "DP" Then
                        If Project.Devices(i).Config.Gateway = clsProject.e_Gateway.FNL Then
                            If Project.Devices(i).Config.IPAddress <> "" Then
                                INI.FNL_Create(Project.Devices(i).Config.IPAddress, Project.Devices(i).Config.BusAddress, Project.Devices(i).Config.Baudrate)
                            End If
                        End If
                    End If
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Uses the same filter as WriteFNLToRegistry, so it removes exactly the entries that call
    ''' would create for the current devices, keyed by IP address.
    ''' </summary>
    Sub DeleteFNLFromRegistry()

        If IsNothing(Project.Devices) = False Then

            For i As Integer = 0 To Project.Devices.Length - 1

                If Project.Devices(i).Path.Device = "" And Project.Devices(i).Path.SubSystem <> "" Then
                    If Project.Devices(i).CatalogInfo.Icon_sel = "DP" Then
                        If Project.Devices(i).Config.Gateway = clsProject.e_Gateway.FNL Then
                            If Project.Devices(i).Config.IPAddress <> "" Then
                                INI.FNL_Destroy(Project.Devices(i).Config.IPAddress)
                            End If
                        End If
                    End If
                End If
            Next

        End If

    End Sub

#End Region

End Class
