Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.ExternalStorages.Packages
Imports UPK.Utils.ExternalStorages.TextureFileCaches
Imports UPK.Utils.Images
Imports UPK.Utils.GameProfiles

Namespace Repositories
''' <summary>
''' Derives the storage name shown for a texture and its support and error flags. Storage type comes
''' first, then the TFC lookup, then pixel format, then the duplicate id result, and each step can
''' override the one before.
''' </summary>
Public Class TextureData
    Implements ITextureData

    Private ReadOnly _isMissingTFC As Boolean = False
    Private ReadOnly _tfc As String
    Private ReadOnly _texture As ITexture2DAdapter
    Private ReadOnly _isMainGame As Boolean = True
    Private ReadOnly _isSupported As Boolean = True
    Private ReadOnly _hasWarning As Boolean = False
    Private ReadOnly _hasError As Boolean = False
    Private ReadOnly _textureType As TextureType
    Private _firstUsedMipmap As IMipmapAdapter

    Public Sub New(texture As ITexture2DAdapter, resolver As IExternalStorageResolver, gameComponent As IGameComponent, firstUsedMipmap As IMipmapAdapter, duplicateIdCheck As DuplicateIdCheck)
        If texture Is Nothing Then Throw New ArgumentNullException("texture")
        If gameComponent Is Nothing Then Throw New ArgumentNullException("gameComponent")

        _firstUsedMipmap = firstUsedMipmap
        _texture = texture
        ' Storage types not handled below keep this local storage name and stay supported.
        _tfc = UConstants.LocalStorageName
        _isMainGame = Not gameComponent.IsDLC

        ' Textures without mips are reported as unsupported but not as errors.
        If _texture.StorageType = StorageType.NoMipmaps Then
            _tfc = UConstants.NoMipmapStorageName
            _isSupported = False
            _hasError = False
        ElseIf _texture.StorageType = StorageType.ExternalPackage Then
            Dim shouldDeclareIsMissing As Boolean = True

            'VERY IMPORTANT NOTE
            'IN MGS V and Death Stranding, textures can have neither Bulk Data offset nor tfc name
            'This is very special. Data is found in the Package file Bulk Data.
            If firstUsedMipmap IsNot Nothing Then
                ' The resolver must be an IPackageResolver for this storage type; DirectCast
                ' throws otherwise.
                Dim externalPackage As IExternalPackage = DirectCast(resolver, IPackageResolver).GetTextureSourcePackage(texture.ObjectId, firstUsedMipmap.BulkDataOnDisk.Offset)
                If externalPackage IsNot Nothing Then
                    ' FileInfo can be Nothing, which leaves the storage name Nothing.
                    _tfc = externalPackage.FileInfo?.Name
                    _isMissingTFC = False
                    _isSupported = False
                    _hasError = False

                    shouldDeclareIsMissing = False
                End If
            End If

            ' Reached when there is no first used mipmap or no source package was found.
            If shouldDeclareIsMissing Then
                _tfc = UConstants.MissingExternalPackage
                _isMissingTFC = True
                _isSupported = False
                _hasError = True
            End If

        ElseIf _texture.StorageType = StorageType.PSF Then

            'In PlayStation Packages (MGS V), textures are located in .psf (Play station files) anywhere on the system
            'If found, the searched path is altered to the extracted dds folder of the .psf file
            Dim psfFile As System.IO.FileInfo = texture.PSFFileInfo
            ' PSFFileInfo must not be Nothing here.
            _tfc = psfFile.Name
            ' Stays supported even when the file is missing; the missing and error flags report
            ' that case.
            _isSupported = True

            If psfFile.Exists Then
                _isMissingTFC = False
                _hasError = False
            Else
                _isMissingTFC = True
                _hasError = True
            End If

        ElseIf _texture.StorageType = StorageType.EmptyMipmaps Then
            _tfc = UConstants.EmptyMipmapStorageName
            _isSupported = False
            _hasError = False
        ElseIf _texture.StorageType = StorageType.MipmapErrors Then
            _tfc = UConstants.MipmapErrorStorageName
            _isSupported = False
            _hasError = True
        ElseIf _texture.StorageType = StorageType.LocalSeparateData Then
            _tfc = UConstants.LocalSeparateDataStorageName
            _isSupported = True
            _hasError = False
        ElseIf _texture.StorageType = StorageType.LocalCompressedData Then
            _tfc = UConstants.LocalStorageName
            _isSupported = True
            _hasError = False
        End If

        'In this case, mipmap is In TFC which is not mandatory to have

        'Texture File Cache specificities:
        ' - The Texture File Cache is tightly related to the platform. For XBox, there is one file, for Playstation, there are 2
        ' - The PC version uses a single combined Texture File Cache for Core texture and DLC ones
        ' - In XBOX version, mips are spread over the TFC files. It is said that PS3 Players complained about this design which was changed in PS4 version with only one TFC
        ' - When a texture has tons of external mips, it must have their data in a TFC
        'So TFC Searching and handling should be done by core as we load mip data. A texture can have data from multiple TFC (for XBOX)
        If _isSupported AndAlso
           firstUsedMipmap IsNot Nothing AndAlso
           Not String.IsNullOrEmpty(texture.TextureFileCacheName) AndAlso
           firstUsedMipmap.StorageType = BulkDataStorageType.ExternalFile Then

            ' Index 0 is the first TFC. This only runs for supported textures whose first used mip
            ' lives in a named TFC, and it replaces the storage name chosen above.
            Dim firstUsedTFC As ITFC = texture.GetTFC(resolver, 0, False)
            If firstUsedTFC IsNot Nothing AndAlso firstUsedTFC.FileInfo.Exists Then
                _tfc = texture.GetTFCName(resolver, 0)
                _isMainGame = firstUsedTFC.IsMainGame
            Else
                ' When the cache file is absent, the expected file name is still shown; support is
                ' left unchanged.
                _tfc = $"{texture.TextureFileCacheName}{UConstants.TFCExtension}"
                _hasError = True
                _isMissingTFC = True
            End If
        End If

        ' Read before the duplicate override below, which can replace it.
        _textureType = _texture.TextureType

        ' Pixel format can only withdraw support, never grant it.
        If _isSupported Then _isSupported = UConstants.SupportedPixelFormats.Contains(_texture.PixelFormat)

        'Final overwrite on duplicate id state
        If duplicateIdCheck = DuplicateIdCheck.Error Then
            ' Applied last so that a duplicate id result wins over every storage and format
            ' result. Error and Checksum both mark the texture unsupported with an error.
            _textureType = TextureType.DuplicateId
            _hasError = True
            _isSupported = False
        ElseIf duplicateIdCheck = DuplicateIdCheck.Checksum Then
            _textureType = TextureType.DuplicateIdChecksum
            _hasError = True
            _isSupported = False
        End If

    End Sub
    Public ReadOnly Property IsMissingTFC As Boolean Implements ITextureData.IsMissingTFC
        Get
            Return _isMissingTFC
        End Get
    End Property
    Public ReadOnly Property IsMainGame As Boolean Implements ITextureData.IsMainGame
        Get
            Return _isMainGame
        End Get
    End Property
    Public ReadOnly Property PixelFormat As UPixelFormat
        Get
            Return _texture.PixelFormat
        End Get
    End Property
    Public ReadOnly Property PixelFormatName As String
        Get
            Return _texture.PixelFormatName
        End Get
    End Property
    Public ReadOnly Property TextureType As TextureType Implements ITextureData.TextureType
        Get
            Return _textureType
        End Get
    End Property
    Public ReadOnly Property TFC As String Implements ITextureData.TFC
        Get
            Return _tfc
        End Get
    End Property
    Public ReadOnly Property HasError As Boolean Implements ITextureData.HasError
        Get
            Return _hasError
        End Get
    End Property
    Public ReadOnly Property HasWarning As Boolean Implements ITextureData.HasWarning
        Get
            Return _hasWarning
        End Get
    End Property
    Public ReadOnly Property IsSupported As Boolean Implements ITextureData.IsSupported
        Get
            Return _isSupported
        End Get
    End Property
    Public ReadOnly Property FirstUsedMipmap As IMipmapAdapter Implements ITextureData.FirstUsedMipmap
        Get
            Return _firstUsedMipmap
        End Get
    End Property
End Class
End Namespace
