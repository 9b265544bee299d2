' Exports one texture instance as a DDS file into the workspace. The constructor works out the
' target path from the game component, object id and pixel format, and treats an existing file as
' already exported. ExportDDS checks CanExport, loads the first used mipmap through the resolver,
' wraps it as DDS and writes it. It then releases the mipmap data and the package cache. WriteDDS
' updates IsExported and raises Exported.
Imports System.IO
Imports UPK.Explorer.Repositories
Imports UPK.Utils
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages

Namespace Utils
    Public Class TextureExporter
        Private ReadOnly _instance As IReadOnlyTextureInstance
        Private ReadOnly _exportFile As FileInfo
        Private _isExported As Boolean

        Public Event Exported As EventHandler

        Public Sub New(instance As IReadOnlyTextureInstance, gameComponent As IGameComponent)
            _instance = instance
            _exportFile = Workspace.GetExportTextureFileInfo(gameComponent, _instance.Texture.ExportObject.ObjectId, _instance.Texture.PixelFormat)
            ' The file's existence is checked only here. A file created later by other means is
            ' not noticed.
            _isExported = _exportFile.Exists
        End Sub

        Public ReadOnly Property IsExported As Boolean
            Get
                Return _isExported
            End Get
        End Property

        Public ReadOnly Property CanExport As Boolean
            Get
                ' Blocks re-export and skips textures whose file cache is missing or whose format
                ' is unsupported.
                Return Not _isExported AndAlso Not _instance.Data.IsMissingTFC AndAlso _instance.Data.IsSupported
            End Get
        End Property

        Public Sub ExportDDS(resolver As IExternalStorageResolver)
            If Not CanExport Then
                Return
            End If

            If _instance.Data.FirstUsedMipmap IsNot Nothing Then
                Dim mipmap = _instance.Texture.GetMipmaps(MipLoadMode.FirstUsed, AccessMode.[ReadOnly], False).First()
            End If
            If _instance.Data.FirstUsedMipmap IsNot Nothing Then
                Dim mipmapImageData = _instance.Data.FirstUsedMipmap.GetImageData(resolver, True)
                ' On a loading error nothing is written and IsExported stays False, but the caches
                ' below are still cleared.
                If Not mipmapImageData.HasLoadingError Then
                    Dim dds As Byte() = TextureConverter.GetDDS(_instance.Data.FirstUsedMipmap.SizeX, _instance.Data.FirstUsedMipmap.SizeY, _instance.Texture.PixelFormat, _instance.Texture.EncodingProfile, mipmapImageData.Data)
                    WriteDDS(dds)
                End If

                _instance.Data.FirstUsedMipmap.ClearImageData(resolver, False)
                _instance.Package.ClearCache()
            End If
        End Sub

        Private Sub WriteDDS(dds As Byte())
            If Not _exportFile.Directory.Exists Then
                _exportFile.Directory.Create()
            End If

            ' FileMode.Create overwrites any existing file at the target path.
            Using str As BinaryWriter = New BinaryWriter(File.Open(_exportFile.FullName, FileMode.Create))
                str.Write(dds)
            End Using
            ' The flag is set only after a successful write. An exception while writing leaves the
            ' exporter marked as not exported.
            _isExported = True

            If ExportedEvent IsNot Nothing Then
                RaiseEvent Exported(Me, EventArgs.Empty)
            End If
        End Sub

    End Class
End Namespace
