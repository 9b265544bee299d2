' Maps a game component to folders under My.Settings.WorkingFolder for texture imports and
' exports, package exports, binary data, meshes and the MyMod folder, and holds the global Mode
' setting. All state is Shared. The import texture set, the export texture root and the per-format
' export folders are computed on first use and then reused, even for a different game component,
' until Clear resets them. Some helpers create their folder on demand, while others only return a
' path.
Imports System.IO
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.GameProfiles
Imports UPK.Explorer.Repositories

Namespace Utils
    ''' <summary>
    ''' Extended and GameMod share the value of Advanced, and Debug shares the value of Development,
    ''' so each alias compares equal to its target; for example, Mode.Debug = Mode.Development is
    ''' True.
    ''' </summary>
    Public Enum Mode
        Standard
        Advanced
        Development
        Extended = Advanced
        GameMod = Advanced
        Debug = Development
    End Enum


    Public Class Workspace
        ' ========================================================================================================================
        ' Attributes
        ' ========================================================================================================================
        '  Folders
        Private Shared _textureImportSubFolder As String = "Imports"
        ''' <summary>
        ''' These are subfolder names placed under each game's working folder.
        ''' </summary>
        Private Shared _textureExportSubFolder As String = "Exports"
        Private Shared _packageExportSubFolder As String = "Packages"
        ''' <summary>
        ''' Used only as the source folder that GetExportTexturePackFolderPath renames to
        ''' _myModSubFolder.
        ''' </summary>
        Private Shared _texturePackExportSubFolder As String = "TexturePacks"
        Private Shared _myModSubFolder As String = "MyMod"
        Private Shared _binaryDataExportSubFolder As String = "ObjectBinaryData"
        Private Shared _fbxExportSubFolder As String = "Meshes"

        ''' <summary>
        ''' Caches full export folder paths per pixel format; they are built lazily under
        ''' _textureExportFolderRoot and emptied by Clear.
        ''' </summary>
        Private Shared _textureExportFolders As New Dictionary(Of UPixelFormat, String)

        ' Cache
        Private Shared _importTextures As IDictionary(Of String, FileInfo)
        ''' <summary>
        ''' Root of the export texture folders, taken from the gameComponent of the first
        ''' GetExportTextureFileInfo call.
        ''' </summary>
        Private Shared _textureExportFolderRoot As String


        ' ========================================================================================================================
        ' Properties
        ' ========================================================================================================================
        Public Shared Property Mode As Mode


        ' ========================================================================================================================
        ' Methods
        ' ========================================================================================================================
        '  Import Textures
        Public Shared Function GetImportTextures(ByVal gameComponent As IGameComponent, ByVal textureRepo As ITextureRepository) As IDictionary(Of String, FileInfo)
            ' Built once. Later calls return the cached dictionary whatever gameComponent and
            ' textureRepo they pass, until Clear sets it back to Nothing.
            If _importTextures Is Nothing Then
                Dim [imports] As New Dictionary(Of String, FileInfo)

                ' Scans one import folder per supported pixel format, as laid out by
                ' GetImportTextureFolderInfo.
                For Each pixelFormat In UConstants.SupportedPixelFormats
                    Dim textureFolder = GetImportTextureFolderInfo(gameComponent, pixelFormat)

                    ' Missing folders are skipped rather than created;
                    ' CreateImportTextureDirectoryInfos is what creates them.
                    If textureFolder.Exists Then
                        ' Only .dds files at the top level of each folder are considered.
                        For Each texture In textureFolder.EnumerateFiles("*.dds")
                            Dim id = ObjectIdentifier.GetObjectId(texture)

                            ' A file counts only if the repository holds that id in this same
                            ' pixel format, so a file placed in the wrong format folder is
                            ' ignored.
                            If textureRepo.HasTexture(id, pixelFormat) Then
                                ' Dictionary.Add throws if the same id passes the check in two
                                ' format folders.
                                [imports].Add(id, texture)
                            End If
                        Next
                    End If
                Next
                ' Assigned only after the full scan, so an exception during scanning leaves the
                ' cache as Nothing and the next call scans again.
                _importTextures = [imports]
            End If

            Return _importTextures
        End Function

        Public Shared Sub CreateImportTextureDirectoryInfos(ByVal gameComponent As IGameComponent)
            For Each pixelFormat In UConstants.SupportedPixelFormats
                Dim textureFolder = GetImportTextureFolderInfo(gameComponent, pixelFormat)

                ' Creates each missing per-format import folder and leaves existing ones as they
                ' are.
                If Not textureFolder.Exists Then textureFolder.Create()
            Next
        End Sub


        '  Export Textures
        Public Shared Function GetExportTextureFileInfo(ByVal gameComponent As IGameComponent, ByVal id As IObjectIdentifier, ByVal pixelFormat As UPixelFormat) As FileInfo
            ' The root is fixed by the first call's gameComponent and reused afterwards until
            ' Clear.
            If String.IsNullOrEmpty(_textureExportFolderRoot) Then _textureExportFolderRoot = Path.Combine(GetGameWorkingFolder(gameComponent), _textureExportSubFolder)

            Dim textureExportFolder As String

            ' Each per-format path is computed once and cached. Nothing is created on disk, so the
            ' returned FileInfo may point into a folder that does not exist yet.
            If Not _textureExportFolders.ContainsKey(pixelFormat) Then
                Dim folder = Path.Combine(_textureExportFolderRoot, UPixelFormatUtils.GetPixelFormatFolder(pixelFormat))

                _textureExportFolders.Add(pixelFormat, folder)
            End If

            ' The file name comes from the identifier plus the DDS extension, giving root, then
            ' the format folder, then the file name.
            Dim filename = id.GetFileName(UConstants.DDSExtension)

            textureExportFolder = Path.Combine(_textureExportFolders(pixelFormat), filename)

            Return New FileInfo(textureExportFolder)
        End Function


        '  Binary Data Export
        Public Shared Function GetExportBinaryDataFolderPath(ByVal gameComponent As IGameComponent) As String
            ' Passes gameComponent.Game instead of the component itself, unlike the texture and
            ' package paths, so this folder is resolved from the game object.
            Dim folderPath = Path.Combine(GetGameWorkingFolder(gameComponent.Game), _binaryDataExportSubFolder)
            Dim dirInfo As New DirectoryInfo(folderPath)

            ' Created on demand, so callers can write into the returned path straight away.
            If Not dirInfo.Exists Then dirInfo.Create()

            Return folderPath
        End Function


        '  Fbx Export
        Public Shared Function GetMeshesFolderPath(ByVal gameComponent As IGameComponent) As String
            ' Same game-level resolution and on-demand creation as the binary data folder.
            Dim folderPath = Path.Combine(GetGameWorkingFolder(gameComponent.Game), _fbxExportSubFolder)
            Dim dirInfo As New DirectoryInfo(folderPath)

            If Not dirInfo.Exists Then dirInfo.Create()

            Return folderPath
        End Function


        '  Texture Pack Export
        Public Shared Function GetExportTexturePackFolderPath(ByVal gameComponent As IGameComponent) As String
            Dim texturePacKFolder As New System.IO.DirectoryInfo(Path.Combine(GetGameWorkingFolder(gameComponent.Game), _texturePackExportSubFolder))
            Dim modFolder As New System.IO.DirectoryInfo(Path.Combine(GetGameWorkingFolder(gameComponent.Game), _myModSubFolder))

            ' If a TexturePacks folder exists and MyMod does not, the whole folder is renamed to
            ' MyMod with its contents; if both exist, nothing moves.
            If texturePacKFolder.Exists AndAlso Not modFolder.Exists Then
                System.IO.Directory.Move(texturePacKFolder.FullName, modFolder.FullName)
            End If

            ' The MyMod path is returned even when neither folder exists; it is not created here.
            Return modFolder.FullName
        End Function


        '  Package Export
        Public Shared Function GetExportPackageFolderPath(ByVal gameComponent As IGameComponent) As String
            ' Returns a path only; the Packages folder is not created here.
            Return Path.Combine(GetGameWorkingFolder(gameComponent), _packageExportSubFolder)
        End Function

        Public Shared Function GetExportPackageFileInfo(ByVal gameComponent As IGameComponent, ByVal sourcePackage As FileInfo) As FileInfo
            ' Keeps the source package's file name, so the export goes to the component's working
            ' folder, then Packages, then that name.
            Dim targetPackagePath = Path.Combine(GetExportPackageFolderPath(gameComponent), sourcePackage.Name)

            Return New FileInfo(targetPackagePath)
        End Function


        ' ========================================================================================================================
        ' Methods
        ' ========================================================================================================================
        Public Shared Sub Clear()
            ' Resets every cache so later calls rebuild the import textures and export paths, for
            ' example after a switch of game component or repository.
            _importTextures = Nothing
            _textureExportFolderRoot = Nothing
            _textureExportFolders.Clear()
        End Sub


        ' ========================================================================================================================
        ' Helper Methods
        ' ========================================================================================================================
        '  For Textures
        Private Shared Function GetGameWorkingFolder(ByVal gameComponent As IGameComponent) As String
            ' Layout is WorkingFolder\[Platform]\game mapping name\DLC mapping name. The platform
            ' part is skipped for Platforms.Unknown and the DLC part for components that are not DLC.
            Dim gameFolder = My.Settings.WorkingFolder

            ' Platform
            If gameComponent.Game.Platform <> Platforms.Unknown Then gameFolder = Path.Combine(gameFolder, $"[{gameComponent.Game.Platform}]")

            ' Game
            gameFolder = Path.Combine(gameFolder, gameComponent.Game.TFCMappingFileName)

            ' DLC
            If gameComponent.IsDLC Then gameFolder = Path.Combine(gameFolder, gameComponent.TFCMappingFileName)

            ' Returns a path only; nothing is created on disk.
            Return gameFolder
        End Function

        Private Shared Function GetImportTextureFolderInfo(ByVal gameComponent As IGameComponent, ByVal pixelFormat As UPixelFormat) As DirectoryInfo
            ' Builds the game working folder, then Imports, then the pixel format folder; it is
            ' rebuilt on every call and not cached.
            Dim textureFolder = Path.Combine(GetGameWorkingFolder(gameComponent), _textureImportSubFolder)

            textureFolder = Path.Combine(textureFolder, UPixelFormatUtils.GetPixelFormatFolder(pixelFormat))

            ' Returned whether or not the folder exists; callers check Exists themselves.
            Return New DirectoryInfo(textureFolder)
        End Function
    End Class
End Namespace
