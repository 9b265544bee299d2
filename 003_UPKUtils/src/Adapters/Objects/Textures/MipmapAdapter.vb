' Wraps one texture mipmap record and turns its bulk data into image bytes, whether the bytes sit
' in the package, in a local separate store or in an external file. Image data is fetched lazily
' by GetImageData and cached, along with any error, until ClearImageData drops it; the checksum is
' cached for the adapter's lifetime. Each adapter holds the mip read before it, so on XBox360 an
' empty mip can follow that chain back to an earlier mip for its size, index and pixels. Reading
' with isImporting set keeps loaded bulk bytes in memory instead of clearing them after use.
Imports Microsoft.VisualBasic.CompilerServices
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.Compressions
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Textures
    Public Class MipmapAdapter
        Inherits FileDataBase
        Implements IMipmapAdapter

        Private ReadOnly _value As Core.FTexture2DMipMap
        Private ReadOnly _isSupportedSize As Boolean
        Private ReadOnly _externalDataResolver As IExternalDataResolver
        Private ReadOnly _package As IPackageAdapter

        ''' <summary>
        ''' Mip read just before this one in the same texture, or Nothing for the first; submip
        ''' logic recurses through this chain.
        ''' </summary>
        Private ReadOnly _previousMip As IMipmapAdapter

        ''' <summary>
        ''' Cached result of GetImageData, including error results, so a failed load is not retried
        ''' until ClearImageData resets it.
        ''' </summary>
        Private _imageData As IMipmapImageData

        Private _imageDataCheckSum As String = Nothing
        ''' <summary>
        ''' Once set by Read it stays set, which blocks ClearImageData and the post-decode clear in
        ''' GetImageData.
        ''' </summary>
        Private _isImporting As Boolean

        Public Sub New(mip As FTexture2DMipMap, previousMip As IMipmapAdapter, package As IPackageAdapter, externalDataResolver As IExternalDataResolver)

            If mip Is Nothing Then
                Throw New ArgumentNullException("mip")
            End If

            If package Is Nothing Then
                Throw New ArgumentNullException("package")
            End If

            If externalDataResolver Is Nothing Then
                Throw New ArgumentNullException("externalDataResolver")
            End If

            _value = mip

            _externalDataResolver = externalDataResolver
            _package = package

            _previousMip = previousMip

        End Sub

        Public ReadOnly Property SizeX As UInt32 Implements IMipmapStorage.SizeX
            Get
                Return _value.SizeX
            End Get
        End Property

        Public ReadOnly Property SizeY As UInt32 Implements IMipmapStorage.SizeY
            Get
                Return _value.SizeY
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IMipmapStorage.IsEmpty
            Get
                Return _value.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' For a submip, walks back to the first non-submip in the chain and reports its size;
        ''' otherwise reports its own.
        ''' </summary>
        Public ReadOnly Property LastMipSizeX As UInt32 Implements IMipmapAdapter.LastMipSizeX
            Get
                If IsSubmip Then
                    Return _previousMip.LastMipSizeX
                End If

                Return _value.SizeX
            End Get

        End Property

        Public ReadOnly Property LastMipSizeY As UInt32 Implements IMipmapAdapter.LastMipSizeY
            Get
                If IsSubmip Then
                    Return _previousMip.LastMipSizeY
                End If

                Return _value.SizeY
            End Get

        End Property

        ''' <summary>
        ''' Counts submips after the last real mip: a non-empty mip followed by two empty XBox360
        ''' mips gives 0, 1, 2.
        ''' </summary>
        Public ReadOnly Property SubMipIndex As Integer Implements IMipmapAdapter.SubMipIndex
            Get
                If Me.IsSubmip Then
                    Return _previousMip.SubMipIndex + 1
                End If

                Return 0
            End Get

        End Property

        Public ReadOnly Property StorageType As BulkDataStorageType Implements IMipmapStorage.StorageType
            Get
                Return _value.StorageType
            End Get
        End Property

        Public ReadOnly Property CompressionFlag As CompressionFlag Implements IMipmapStorage.CompressionFlag
            Get
                Return _value.CompressionFlag
            End Get
        End Property

        Public ReadOnly Property IsExternalFile As Boolean Implements IMipmapStorage.IsExternalFile
            Get
                Return StorageType = BulkDataStorageType.ExternalFile
            End Get
        End Property

        ''' <summary>
        ''' Both dimensions must lie in 1..MaxSupportedTextureSize inclusive, so a 0-wide mip or one
        ''' past the limit is unsupported.
        ''' </summary>
        Public ReadOnly Property IsSupportedSize As Boolean Implements IMipmapAdapter.IsSupportedSize
            Get
                Return (_value.SizeX > 0 AndAlso _value.SizeX <= UConstants.MaxSupportedTextureSize) AndAlso
                        (_value.SizeY > 0 AndAlso _value.SizeY <= UConstants.MaxSupportedTextureSize)
            End Get
        End Property

        Public ReadOnly Property BulkDataOnDisk As UDataBlockRange Implements IMipmapAdapter.BulkDataOnDisk
            Get
                Return _value.ByteBulkData.BulkDataOnDisk
            End Get
        End Property

        Public ReadOnly Property UncompressedSize As Integer Implements IMipmapStorage.UncompressedSize
            Get
                Return _value.ByteBulkData.UncompressedSize
            End Get
        End Property

        Public ReadOnly Property ByteBulkData As Core.FByteBulkData Implements IMipmapAdapter.ByteBulkData
            Get
                Return _value.ByteBulkData
            End Get
        End Property

        Public ReadOnly Property UsesTFC As Boolean Implements IMipmapStorage.UsesTFC
            Get
                Return _value.UsesTFC
            End Get
        End Property

        ''' <summary>
        ''' True only for an empty XBox360 mip whose predecessor is either non-empty or itself a
        ''' submip, so a run of empty mips after a real one all count as submips.
        ''' </summary>
        Public ReadOnly Property IsSubmip As Boolean Implements IMipmapStorage.IsSubmip
            Get
                Return _value.IsEmpty AndAlso _package.Profile.Id.Platform = GameProfiles.Platforms.XBox360 AndAlso
                       _previousMip IsNot Nothing AndAlso
                       (_previousMip.IsSubmip OrElse Not _previousMip.IsEmpty)
            End Get
        End Property

        ''' <summary>
        ''' Shifts the base class offsets first, then the wrapped record's own offsets by the same
        ''' increment.
        ''' </summary>
        Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
            MyBase.ShiftLocalOffsets(increment, profile)
            _value.ShiftLocalOffsets(increment, profile)
        End Sub

        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            Return _value.GetLocalOffsetRecords(profile)
        End Function

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return _value.GetCalculatedLocalDataSize(profile)
        End Function

        Public Sub UpdateLocalOffsets(increment As Long, minOffset As Long?) Implements IMipmapAdapter.UpdateLocalOffsets
            _value.UpdateLocalDataOffsets(increment, minOffset, _package)
        End Sub

        Public Sub Print(Optional prefix As String = "") Implements IMipmapAdapter.Print
            _value.Print(prefix)
        End Sub

        ''' <summary>
        ''' Returns the cached result if present; otherwise picks a source by size, emptiness and
        ''' storage type, wraps the bytes or the error message in MipmapImageData and caches it.
        ''' </summary>
        Public Function GetImageData(resolver As ExternalStorages.IExternalStorageResolver, throwErrors As Boolean) As IMipmapImageData Implements IMipmapAdapter.GetImageData
            If _imageData IsNot Nothing Then
                Return _imageData
            End If

            ' Oversized or zero-sized mips produce an error result instead of being loaded.
            If Not IsSupportedSize Then
                _imageData = New MipmapImageData($" Mipmap {SizeX}x{SizeY} has invalid size")
                Return _imageData
            End If

            If _value.IsEmpty Then

                ' An empty XBox360 mip borrows its predecessor's image; the recursion ends at the
                ' first non-empty mip or at an "Empty mipmap" error.
                If _package.Profile.Id.Platform = GameProfiles.Platforms.XBox360 AndAlso _previousMip IsNot Nothing Then 'submip
                    _imageData = _previousMip.GetImageData(resolver, throwErrors)
                    Return _imageData
                End If

                _imageData = New MipmapImageData("Empty mipmap")
                Return _imageData
            End If

            If StorageType = BulkDataStorageType.ExternalFile Then
                ' Any exception from the external resolver becomes a cached error result unless
                ' the resolver itself throws past this handler.
                Try
                    Dim imageData = _externalDataResolver.GetExternalData(_value.ByteBulkData, resolver, _value.Index, throwErrors)

                    If imageData Is Nothing Then
                        _imageData = New MipmapImageData($"external data could not be loaded")
                        Return _imageData
                    End If

                    _imageData = New MipmapImageData(imageData)
                Catch ex As Exception
                    _imageData = New MipmapImageData(ex.Message)
                End Try

            ElseIf StorageType = Core.BulkDataStorageType.AlwaysLoad Then
                If _imageData Is Nothing Then

                    ' Positions the reader at the bulk data header, which lies before the data
                    ' offset by the header's calculated size, so the read parses the header and
                    ' then the local data.
                    If Not _value.ByteBulkData.IsDataLoaded Then
                        Using reader = _package.CreateReader(_value.ByteBulkData.BulkDataOnDisk.Offset - _value.ByteBulkData.GetCalculatedHeaderSize(_package.Profile))
                            _value.ByteBulkData.Read(reader, _package.Profile, FByteBulkDataLoadMode.HeaderWithLocalData)
                        End Using
                    End If

                    Dim data = _value.ByteBulkData.GetUncompressedData(_package.Profile)
                    _imageData = New MipmapImageData(data)

                    ' Raw bytes are dropped after decompression to free memory, except while
                    ' importing, when they are kept in the record.
                    If Not _isImporting Then
                        _value.ByteBulkData.ClearData()
                    End If
                End If
            Else
                ' Any storage type other than external file or always-load is treated as local
                ' separate data looked up by the mip's index.
                Dim imageData = _externalDataResolver.GetLocalSeparateData(_value.Index)

                If imageData Is Nothing Then
                    _imageData = New MipmapImageData($"local separate data could not be loaded")
                    Return _imageData
                End If

                _imageData = New MipmapImageData(imageData)
            End If

            Return _imageData
        End Function

        ''' <summary>
        ''' Loads image data without throwing, hashes its bytes to a hex string and caches that
        ''' string, so later calls skip loading entirely; clearImageDataCache frees the loaded bytes
        ''' right after hashing.
        ''' </summary>
        Public Function GetImageDataChecksum(resolver As ExternalStorages.IExternalStorageResolver, clearImageDataCache As Boolean, Optional maxDataSize As Integer? = Nothing) As String Implements IMipmapAdapter.GetImageDataChecksum
            If _imageDataCheckSum Is Nothing Then
                GetImageData(resolver, False)

                _imageDataCheckSum = MD5.GetChecksumHexString(_imageData.Data)

                If clearImageDataCache Then
                    ClearImageData(resolver, False)
                End If

            End If

            Return _imageDataCheckSum
        End Function

        Public Sub ClearImageData(resolver As ExternalStorages.IExternalStorageResolver, throwErrors As Boolean) Implements IMipmapAdapter.ClearImageData
            ' Does nothing while importing or when nothing is cached; external data is released
            ' through the resolver, other non-empty mips clear their own bulk bytes.
            If Not _isImporting AndAlso _imageData IsNot Nothing Then
                If Not IsEmpty Then
                    If StorageType = BulkDataStorageType.ExternalFile Then
                        _externalDataResolver.ClearExternalData(_value.ByteBulkData, resolver, throwErrors)
                    Else
                        _value.ByteBulkData.ClearData()
                    End If
                End If
                _imageData = Nothing
            End If
        End Sub

        ''' <summary>
        ''' isImporting can only switch importing on; passing False later leaves an earlier True in
        ''' place.
        ''' </summary>
        Public Overloads Sub Read(reader As IO.Readers.IUBinaryReader, loadMode As FByteBulkDataLoadMode, isImporting As Boolean) Implements IMipmapAdapter.Read

            If isImporting Then
                _isImporting = True
            End If

            _value.Read(reader, _package.Profile, loadMode)
        End Sub

        ''' <summary>
        ''' Replaces stored pixel bytes in place by index: local separate data and external files go
        ''' to their resolver writers, any other storage type throws.
        ''' </summary>
        Public Sub WriteImageDiskData(diskData() As Byte) Implements IMipmapAdapter.WriteImageDiskData
            If StorageType = BulkDataStorageType.LocalSeparateData Then
                _externalDataResolver.WriteLocalSeparateData(diskData, _value.Index)
            ElseIf StorageType = BulkDataStorageType.ExternalFile Then
                _externalDataResolver.WritePSFData(diskData, _value.Index)
            Else
                Throw New NotSupportedException($"Storage type '{StorageType}' not supported for texture injection")
            End If
        End Sub

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As IPackageProfile)
            _value.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As IPackageProfile)
            _value.Write(writer, profile)
        End Sub
    End Class

End Namespace
