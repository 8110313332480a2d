Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class for the embedded IODD standard and unit definitions.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("IOLDT_DC.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardDefinitions1_0_1() As String
            Get
                Return ResourceManager.GetString("IODD_StandardDefinitions1_0_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardDefinitions1_0_1_de() As String
            Get
                Return ResourceManager.GetString("IODD_StandardDefinitions1_0_1_de", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardDefinitions1_1() As String
            Get
                Return ResourceManager.GetString("IODD_StandardDefinitions1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardDefinitions1_1_de() As String
            Get
                Return ResourceManager.GetString("IODD_StandardDefinitions1_1_de", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardDefinitions1_1_fr() As String
            Get
                Return ResourceManager.GetString("IODD_StandardDefinitions1_1_fr", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardUnitDefinitions1_0_1() As String
            Get
                Return ResourceManager.GetString("IODD_StandardUnitDefinitions1_0_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardUnitDefinitions1_0_1_de() As String
            Get
                Return ResourceManager.GetString("IODD_StandardUnitDefinitions1_0_1_de", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardUnitDefinitions1_1() As String
            Get
                Return ResourceManager.GetString("IODD_StandardUnitDefinitions1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardUnitDefinitions1_1_de() As String
            Get
                Return ResourceManager.GetString("IODD_StandardUnitDefinitions1_1_de", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IODD_StandardUnitDefinitions1_1_fr() As String
            Get
                Return ResourceManager.GetString("IODD_StandardUnitDefinitions1_1_fr", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
