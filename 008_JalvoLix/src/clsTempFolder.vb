Public Class clsTempFolder
    ''' <summary>
    ''' Returns False at the first failed step, whether the clear, the folder creation or a resource
    ''' write fails; a failed write can leave a partly filled folder behind.
    ''' </summary>
    Public Function CreateTempFolder(ByVal TPATH As String) As Boolean
        ' Any existing folder is emptied and removed first, because MkDir throws if the folder
        ' still exists.
        If RemoveTempFolder(TPATH) = False Then
            Return False
        End If

        Try
            MkDir(TPATH)
        Catch
            Return False
        End Try

        ' The separator is added once here, so each file name below can be appended directly.
        Dim punkt As String = TPATH & "\"

        Try
            Dim temp As String
            temp = My.Resources.IODD_StandardDefinitions1_0.ToString
            ' Append is False, so an existing file of the same name is overwritten.
            WriteStringToFile(punkt & "IODD-StandardDefinitions1.0.xml", temp, False)
            temp = My.Resources.IODD_StandardDefinitions1_0_de.ToString
            WriteStringToFile(punkt & "IODD-StandardDefinitions1.0-de.xml", temp, False)
            temp = My.Resources.IODD_StandardUnitDefinitions1_0.ToString
            WriteStringToFile(punkt & "IODD-StandardUnitDefinitions1.0.xml", temp, False)
            temp = My.Resources.IODD_StandardUnitDefinitions1_0_de.ToString
            WriteStringToFile(punkt & "IODD-StandardUnitDefinitions1.0-de.xml", temp, False)

            temp = My.Resources.IODD_StandardDefinitions1_0_1.ToString
            WriteStringToFile(punkt & "IODD-StandardDefinitions1.0.1.xml", temp, False)
            temp = My.Resources.IODD_StandardDefinitions1_0_1_de.ToString
            WriteStringToFile(punkt & "IODD-StandardDefinitions1.0.1-de.xml", temp, False)
            temp = My.Resources.IODD_StandardUnitDefinitions1_0_1.ToString
            WriteStringToFile(punkt & "IODD-StandardUnitDefinitions1.0.1.xml", temp, False)
            temp = My.Resources.IODD_StandardUnitDefinitions1_0_1_de.ToString
            WriteStringToFile(punkt & "IODD-StandardUnitDefinitions1.0.1-de.xml", temp, False)


        Catch
            Return False
        End Try

        Return True
    End Function
    Private Sub WriteStringToFile(ByVal Datei As String, ByVal Text As String, ByVal append As Boolean)

        My.Computer.FileSystem.WriteAllText(Datei, Text, append)
    End Sub
    Public Function RemoveTempFolder(ByVal TPATH As String) As Boolean
        Try
            ' Dir returns an empty string when nothing matches. Kill deletes only files, so a
            ' leftover subfolder makes RmDir throw and the method return False.
            If Dir(TPATH & "\*.*") <> "" Then Kill(TPATH & "\*.*")

            ' A missing folder is not an error here, so the method returns True when there is
            ' nothing to remove.
            If Dir(TPATH, Microsoft.VisualBasic.FileAttribute.Directory) <> "" Then RmDir(TPATH)
        Catch
            Return False
        End Try

        Return True
    End Function
End Class
