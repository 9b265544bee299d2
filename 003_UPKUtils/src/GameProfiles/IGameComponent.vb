Namespace GameProfiles
    ''' <summary>
    ''' Shared members of game profiles. Each component reports IsDLC and HasDedicatedTFCFolder for
    ''' itself.
    ''' </summary>
    Public Interface IGameComponent

#Region "Properties"
        ReadOnly Property PackageFolders As IEnumerable(Of IPackageFolder)
        ReadOnly Property IsDLC As Boolean
        ReadOnly Property HasDedicatedTFCFolder As Boolean
        ''' <summary>
        ''' The game this component belongs to (the game itself for a game). Set by Initialize.
        ''' </summary>
        ReadOnly Property Game As IGame
        ReadOnly Property DisplayName As String
        ReadOnly Property TFCMappingFileName As String
#End Region

#Region "Methods"
        Sub Initialize(game As IGame)
        Function ContainsRelativePath(relativePath As String) As Boolean
#End Region

    End Interface
End Namespace
