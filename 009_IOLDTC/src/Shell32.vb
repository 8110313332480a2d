Imports System.Runtime.InteropServices

''' <summary>
''' Declarations of the Windows shell's automation types (shell32, "Microsoft Shell Controls And
''' Automation") that UnzipTo uses, called through IDispatch; only the members UnzipTo calls.
''' </summary>
Namespace Shell32

    <ComImport(), Guid("A4C6892C-3BA9-11D2-9DEA-00C04FB16162"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface IShellDispatch2
        <DispId(&H60020002)> Function [NameSpace](<[In](), MarshalAs(UnmanagedType.Struct)> ByVal vDir As Object) As Folder
    End Interface

    <ComImport(), Guid("BBCBDE60-C3FF-11CE-8350-444553540000"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface Folder
        <DispId(&H60020004)> Function Items() As FolderItems
        <DispId(&H60020008)> Sub CopyHere(<[In](), MarshalAs(UnmanagedType.Struct)> ByVal vItem As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByVal vOptions As Object)
    End Interface

    <ComImport(), Guid("744129E0-CBE5-11CE-8350-444553540000"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface FolderItems
    End Interface

End Namespace
