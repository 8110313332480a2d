' Stands in for the Windows Shell's COM type library (Shell32, "Microsoft Shell Controls And
' Automation"), with only the members JalvoLix's CreateShortcut calls: a folder's item gives its
' link object, whose target, arguments, description and working directory Save writes into the
' link file as plain "Key=Value" lines (there are no .lnk shortcuts here); and the members
' IOLDT_C's UnzipTo calls (CreateObject("Shell.Application"), NameSpace, Items, CopyHere), which
' copy a folder's files into another folder.

Public Interface IShellDispatch2
    Function [NameSpace](ByVal dir As Object) As Folder
End Interface

<System.Runtime.InteropServices.ProgId("Shell.Application")>
Public Class Shell
    Implements IShellDispatch2
    Public Function [NameSpace](ByVal dir As Object) As Folder Implements IShellDispatch2.NameSpace
        If Not Directory.Exists(CStr(dir)) Then Return Nothing
        Return New Folder(CStr(dir))
    End Function
End Class

Public Class Folder
    Private ReadOnly Dir As String
    Public Sub New(ByVal path As String)
        Dir = path
    End Sub
    Public Function Items() As FolderItems
        Return New FolderItems(Dir)
    End Function
    Public Sub CopyHere(ByVal item As Object, Optional ByVal options As Object = Nothing)
        For Each f As String In Directory.GetFiles(CType(item, FolderItems).Dir)
            System.IO.File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)), True)
        Next
    End Sub
End Class

Public Class FolderItems
    Friend ReadOnly Dir As String
    Public Sub New(ByVal path As String)
        Dir = path
    End Sub
    Public Function Item(ByVal name As Object) As FolderItem
        Dim file As String = Path.Combine(Dir, CStr(name))
        If Not System.IO.File.Exists(file) Then Return Nothing
        Return New FolderItem(file)
    End Function
End Class

Public Class FolderItem
    Private ReadOnly File As String
    Public Sub New(ByVal path As String)
        File = path
    End Sub
    Public Function GetLink() As Object
        Return New ShellLinkObject(File)
    End Function
End Class

Public Class ShellLinkObject
    Private ReadOnly LinkFile As String
    Public Property Path As String = ""
    Public Property Arguments As String = ""
    Public Property Description As String = ""
    Public Property WorkingDirectory As String = ""
    Public Sub New(ByVal file As String)
        LinkFile = file
    End Sub
    Public Sub Save()
        System.IO.File.WriteAllLines(LinkFile, {"Path=" & Path, "Arguments=" & Arguments, "Description=" & Description, "WorkingDirectory=" & WorkingDirectory})
    End Sub
End Class
