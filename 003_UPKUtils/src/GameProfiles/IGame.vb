' Declares a game profile covering its DLCs, package folders, default and custom TFC settings,
' platform, id remappings, package versions and switches for package updates. It selects package
' folders by TFC file index, builds a default package folder, tells excluded files apart and saves
' itself to XML.
Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles.IdRemappings

Namespace GameProfiles
    Public Interface IGame
        Inherits IGameComponent

#Region "Properties"
        ReadOnly Property DefaultTFC As String
        ReadOnly Property HasDefaultTFC As Boolean
        ReadOnly Property DLCs As IEnumerable(Of IDLC)
        ReadOnly Property SortedCustomTFCStartIndices As IEnumerable(Of Integer)
        ReadOnly Property AllFolders As IEnumerable(Of IPackageFolder)
        ReadOnly Property EnableCustomTFCs As Boolean
        ReadOnly Property EnableTFCNamePropertyCleanup As Boolean
        ReadOnly Property IdRemappings As IGameRemapping
        ReadOnly Property FileInfo As System.IO.FileInfo
        ReadOnly Property HasHashCheck As Boolean
        ReadOnly Property GameExeFilePath As String
        ReadOnly Property TOCFilePath As String
        ReadOnly Property Platform As Platforms
        ReadOnly Property LZXrecompression As CompressionFlag
        ''' <summary>
        ''' When True, the size properties of UI textures are updated along with their data.
        ''' </summary>
        ReadOnly Property UpdateUITextureSizeProperties As Boolean
        ''' <summary>
        ''' These three switches turn on shifting object data, expanding tables and adding new
        ''' compressed chunks.
        ''' </summary>
        ReadOnly Property EnableObjectDataShift As Boolean
        ReadOnly Property EnableExpandTables As Boolean
        ReadOnly Property EnableNewCompressedChunks As Boolean
        ''' <summary>
        ''' The package versions the profile is meant for.
        ''' </summary>
        ReadOnly Property PackageFileVersion As UShort
        ReadOnly Property PackageLicenseeVersion As UShort
        ''' <summary>
        ''' True for a profile made up for a package that matched no known game.
        ''' </summary>
        ReadOnly Property IsUnknownGame As Boolean
#End Region

#Region "Methods"
        Sub LoadIdRemappings(idRemappings As IGameRemapping)
        Function IsExcludedFile(packageFile As System.IO.FileInfo) As Boolean
        ''' <summary>
        ''' May return several folders for one TFC file index, since the result is a sequence.
        ''' </summary>
        Function GetPackageFolders(tfcFileIndex As Integer) As IEnumerable(Of IPackageFolder)
        Function CreateDefaultPackageFolder() As IPackageFolder
        Sub ToXmlFile(fileName As String)
#End Region

    End Interface
End Namespace
