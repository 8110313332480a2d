''' <summary>
''' Type of the customisation add-in that clsCustom loads from "IOLDT_CU*.dll" beside the
''' program (its type name contains "cls_1").
''' </summary>
Public MustInherit Class cls1

    ''' <summary>Feature bits of C8.</summary>
    Public Const CustomFeatureMasterImport As Integer = &H1
    Public Const CustomFeatureSafety As Integer = &H2
    Public Const CustomFeatureWireless As Integer = &H4
    Public Const CustomFunctionBlock As Integer = &H8
    Public Const CustomTechnologyInterfaces As Integer = &H10
    Public Const CustomV5 As Integer = &H20
    Public Const CustomImport31 As Integer = &H40

    ''' <summary>
    ''' A master the customisation supports; an empty VendorID stands for every master, an empty
    ''' DeviceID for every master of that vendor.
    ''' </summary>
    Public Class clsSupportedMaster
        Public VendorID As String = ""
        Public DeviceID As String = ""
    End Class

    ''' <summary>Text of the given number (2661: the copyright of a valid installation).</summary>
    Public MustOverride Function C1(ByVal Id As Integer) As String
    ''' <summary>Title of the program.</summary>
    Public MustOverride ReadOnly Property C2() As String
    ''' <summary>Company folder of the user data.</summary>
    Public MustOverride ReadOnly Property C3() As String
    ''' <summary>Product folder of the user data (below C3).</summary>
    Public MustOverride ReadOnly Property C21() As String
    ''' <summary>Shows the splash screen (0) or the about box (2).</summary>
    Public MustOverride Sub C4(ByVal Screen As Integer)
    ''' <summary>GUID of the tool calling interface registration.</summary>
    Public MustOverride ReadOnly Property C5() As String
    ''' <summary>Feature bits (Custom... constants).</summary>
    Public MustOverride ReadOnly Property C8() As Integer
    ''' <summary>Masters the customisation supports.</summary>
    Public MustOverride Function C9() As clsSupportedMaster()

End Class
