''' <summary>Einstellungsordner und -dateien neben config.json.</summary>
Public Module Paths
    Public ReadOnly Property Settings As String
        Get
            Return AppPaths.HomeDirectory
        End Get
    End Property

    Public ReadOnly Property SavedSearches As String
        Get
            Return IO.Path.Combine(Settings, "savedsearches.json")
        End Get
    End Property
End Module
