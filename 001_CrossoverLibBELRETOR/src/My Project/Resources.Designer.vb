Namespace My.Resources

    ''' <summary>Reads the strings of My Project\Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("CrossoverLibBELRETOR.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ResourceCatalogDefaultFileName() As String
            Get
                Return ResourceManager.GetString("ResourceCatalogDefaultFileName")
            End Get
        End Property

        Friend ReadOnly Property SourceCatalogDefaultFileName() As String
            Get
                Return ResourceManager.GetString("SourceCatalogDefaultFileName")
            End Get
        End Property

        Friend ReadOnly Property ResourceCatalogCurrentVersion() As String
            Get
                Return ResourceManager.GetString("ResourceCatalogCurrentVersion")
            End Get
        End Property

        Friend ReadOnly Property SourceCatalogCurrentVersion() As String
            Get
                Return ResourceManager.GetString("SourceCatalogCurrentVersion")
            End Get
        End Property

    End Module

End Namespace
