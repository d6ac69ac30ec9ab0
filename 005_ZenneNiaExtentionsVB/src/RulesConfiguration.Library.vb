Partial Public Class RulesConfiguration
    ''' <summary>The folder of the rules library the configuration was read for.</summary>
    Friend ReadOnly Property LibraryLocation As String
        Get
            Return _libraryLocation
        End Get
    End Property
End Class
