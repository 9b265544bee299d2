' Sorts the main game and the DLC components found under a game directory into valid and invalid
' sets. Create evaluates the main game first and only examines DLCs when the main game is valid.
' GetMissingFolderPaths then reports the absent folders of each invalid component.
Imports UPK.Utils.GameProfiles

Namespace Installations
    Public Class GameInstance

        Private ReadOnly _gameDir As System.IO.DirectoryInfo
        Private ReadOnly _mainGame As GameComponentInstance
        Private ReadOnly _validComponents As IEnumerable(Of GameComponentInstance) = New GameComponentInstance() {}
        Private ReadOnly _invalidComponents As IEnumerable(Of GameComponentInstance) = New GameComponentInstance() {}


        Public Sub New(gameDir As System.IO.DirectoryInfo, mainGame As GameComponentInstance, validComponents As IEnumerable(Of GameComponentInstance), invalidComponents As IEnumerable(Of GameComponentInstance))
            _gameDir = gameDir
            _mainGame = mainGame
            _validComponents = validComponents
            _invalidComponents = invalidComponents
        End Sub

        Public ReadOnly Property GameDir As System.IO.DirectoryInfo
            Get
                Return _gameDir
            End Get
        End Property

        Public ReadOnly Property MainGame As GameComponentInstance
            Get
                Return _mainGame
            End Get
        End Property

        Public ReadOnly Property ValidComponents As IEnumerable(Of GameComponentInstance)
            Get
                Return _validComponents
            End Get
        End Property

        Public ReadOnly Property InValidComponents As IEnumerable(Of GameComponentInstance)
            Get
                Return _invalidComponents
            End Get
        End Property


        ''' <summary>
        ''' MainGame holds the main game's instance whether or not it is valid, so callers must
        ''' check MainGame.IsValid or the lists.
        ''' </summary>
        Public Shared Function Create(gameDir As System.IO.DirectoryInfo, gameConf As IGame) As GameInstance
            Dim gamePath As String = gameDir.FullName
            Dim validComponents As New List(Of GameComponentInstance)
            Dim invalidComponents As New List(Of GameComponentInstance)


            Dim mainGame As GameComponentInstance = GameComponentInstance.Create(gamePath, gameConf.Game)
            ' If the main game is invalid, it becomes the only invalid entry, no DLC is checked,
            ' and ValidComponents stays empty.
            If mainGame.IsValid Then
                validComponents.Add(mainGame)
                For Each dlc As IDLC In gameConf.DLCs
                    Dim dlcInstance As GameComponentInstance = GameComponentInstance.Create(gamePath, dlc)
                    ' DLCs with no root folder present are dropped from both lists. Only installed
                    ' DLCs that have a missing folder count as invalid.
                    If dlcInstance.IsInstalled Then
                        If dlcInstance.IsValid Then
                            validComponents.Add(dlcInstance)
                        Else
                            invalidComponents.Add(dlcInstance)
                        End If
                    End If
                Next
            Else
                invalidComponents.Add(mainGame)
            End If

            Return New GameInstance(gameDir, mainGame, validComponents, invalidComponents)
        End Function

        ''' <summary>
        ''' MissingFolders holds DirectoryInfo.FullName values, which are rooted, so Path.Combine
        ''' returns each one unchanged and gamePath does not change the result. A component's
        ''' display name appears once for each of its missing folders.
        ''' </summary>
        Public Function GetMissingFolderPaths(gamePath As String) As IEnumerable(Of KeyValuePair(Of String, String))
            Dim res As New List(Of KeyValuePair(Of String, String))
            For Each compInstance In _invalidComponents
                For Each folder In compInstance.MissingFolders
                    res.Add(New KeyValuePair(Of String, String)(compInstance.DisplayName, System.IO.Path.Combine(gamePath, folder)))
                Next
            Next
            Return res
        End Function

    End Class
End Namespace
