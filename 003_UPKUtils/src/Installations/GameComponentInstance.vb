' Records whether a game component's package folders are present under a game directory. Create
' probes each folder on disk and stores two things: whether any root folder exists, and the full
' paths of every absent root or dedicated TFC folder. IsValid then requires the component to be
' installed and to have no missing paths.
Imports UPK.Utils.GameProfiles

Namespace Installations
    Public Class GameComponentInstance


        Private _component As IGameComponent
        Private _isInstalled As Boolean
        Private _missingFolders As IEnumerable(Of String)

        ''' <summary>
        ''' A component with two folders, one present and one absent, counts as installed but not
        ''' valid.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Me._isInstalled AndAlso Not Me._missingFolders.Any()
            End Get
        End Property

        Public Sub New(ByVal component As IGameComponent, ByVal isInstalled As Boolean, ByVal missingFolders As IEnumerable(Of String))
            Me._component = component
            Me._isInstalled = isInstalled
            Me._missingFolders = missingFolders
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return Me._component.DisplayName
            End Get
        End Property

        Public ReadOnly Property Component As IGameComponent
            Get
                Return Me._component
            End Get
        End Property

        Public ReadOnly Property IsInstalled As Boolean
            Get
                Return Me._isInstalled
            End Get
        End Property

        Public ReadOnly Property MissingFolders As IEnumerable(Of String)
            Get
                Return Me._missingFolders
            End Get
        End Property

        Public Shared Function Create(ByVal gamePath As String, ByVal component As IGameComponent) As GameComponentInstance
            Dim isInstalled As Boolean = False
            Dim missingFolders As List(Of String) = New List(Of String)()

            ' A component with no package folders is never installed, because isInstalled only
            ' turns True when a root folder exists.
            For Each packageFolder As IPackageFolder In component.PackageFolders
                ' Path.Combine returns RootPath unchanged when it is rooted, and gamePath is then
                ' ignored.
                Dim folderPath As String = System.IO.Path.Combine(gamePath, packageFolder.RootPath)
                Dim folderInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(folderPath)

                If folderInfo.Exists Then
                    isInstalled = True
                Else
                    missingFolders.Add(folderInfo.FullName)
                End If

                ' A missing TFC folder adds a path to the list but does not affect isInstalled.
                If packageFolder.HasDedicatedTFCFolder Then
                    Dim tfcFolderPath As String = System.IO.Path.Combine(gamePath, packageFolder.TFCPath)
                    folderInfo = New System.IO.DirectoryInfo(tfcFolderPath)
                    If Not folderInfo.Exists Then missingFolders.Add(folderInfo.FullName)
                End If
            Next

            Return New GameComponentInstance(component, isInstalled, missingFolders)
        End Function

    End Class
End Namespace
