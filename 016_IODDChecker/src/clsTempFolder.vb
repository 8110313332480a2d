''' <summary>
''' The folder TempPath with the standard definitions and the IODD V1.1 schema set, written from
''' My.Resources under the names the test cases and the schema's includes use.
''' </summary>
Public Class clsTempFolder
    Public Function CreateTempFolder() As Boolean
        ' The folder is rebuilt from empty, since MkDir throws on an existing folder.
        If RemoveTempFolder() = False Then
            Return False
        End If

        Try
            MkDir(TempPath)
            WriteStringToFile(STDDEF, My.Resources.IODD_StandardDefinitions1_1_XML)
            WriteStringToFile(UNITDEF, My.Resources.IODD_StandardUnitDefinitions1_1_XML)
            WriteStringToFile("IODD1.1.xsd", My.Resources.IODD1_1)
            WriteStringToFile("IODD-Primitives1.1.xsd", My.Resources.IODD_Primitives1_1)
            WriteStringToFile("IODD-Datatypes1.1.xsd", My.Resources.IODD_Datatypes1_1)
            WriteStringToFile("IODD-Variables1.1.xsd", My.Resources.IODD_Variables1_1)
            WriteStringToFile("IODD-Events1.1.xsd", My.Resources.IODD_Events1_1)
            WriteStringToFile("IODD-UserInterface1.1.xsd", My.Resources.IODD_UserInterface1_1)
            WriteStringToFile("IODD-Communication1.1.xsd", My.Resources.IODD_Communication1_1)
            WriteStringToFile("IODD-WirelessCommunication1.1.xsd", My.Resources.IODD_WirelessCommunication1_1)
            WriteStringToFile("IODD-StandardDefinitions1.1.xsd", My.Resources.IODD_StandardDefinitions1_1)
            WriteStringToFile("xml.xsd", My.Resources.xml)
        Catch
            Return False
        End Try

        Return True
    End Function

    Private Sub WriteStringToFile(ByVal Datei As String, ByVal Text As String)
        My.Computer.FileSystem.WriteAllText(IO.Path.Combine(TempPath, Datei), Text, False)
    End Sub

    Public Function RemoveTempFolder() As Boolean
        Try
            If My.Computer.FileSystem.DirectoryExists(TempPath) Then
                My.Computer.FileSystem.DeleteDirectory(TempPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
        Catch
            Return False
        End Try

        Return True
    End Function
End Class
