Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("IODDChecker.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property IODD_Communication1_1() As String
            Get
                Return ResourceManager.GetString("IODD_Communication1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_Datatypes1_1() As String
            Get
                Return ResourceManager.GetString("IODD_Datatypes1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_Events1_1() As String
            Get
                Return ResourceManager.GetString("IODD_Events1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_Primitives1_1() As String
            Get
                Return ResourceManager.GetString("IODD_Primitives1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardDefinitions1_1() As String
            Get
                Return ResourceManager.GetString("IODD_StandardDefinitions1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardDefinitions1_1_XML() As String
            Get
                Return ResourceManager.GetString("IODD_StandardDefinitions1_1_XML", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardUnitDefinitions1_1_XML() As String
            Get
                Return ResourceManager.GetString("IODD_StandardUnitDefinitions1_1_XML", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_UserInterface1_1() As String
            Get
                Return ResourceManager.GetString("IODD_UserInterface1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_Variables1_1() As String
            Get
                Return ResourceManager.GetString("IODD_Variables1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_WirelessCommunication1_1() As String
            Get
                Return ResourceManager.GetString("IODD_WirelessCommunication1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD1_1() As String
            Get
                Return ResourceManager.GetString("IODD1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property xml() As String
            Get
                Return ResourceManager.GetString("xml", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
