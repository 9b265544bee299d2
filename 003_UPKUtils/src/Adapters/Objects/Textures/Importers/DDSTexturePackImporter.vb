' Turns imported mipmaps into export mipmaps for a texture. The planner is
' TextureImporterBase.GetExportMips, which copies each new mip's storage and compression from the
' old texture's mips. DDSTexturePackImporter sends the planned mips to two TFC factories: one for
' local or empty mips and one for external mips. It then wraps both registration results in an
' FTextureEntry. ExternalPackageTextureImporter plans from earlier update results instead. It
' wraps each mip as an ExternalPackageMipmap or a LocalMipmap, and TextureInjectionUpdateData
' later walks those mips in order to build FTexture2DMipMap records with running data offsets.
Imports System.IO
Imports UPK.Utils.Core
Imports UPK.Utils.TexturePacks
Imports UPK.Utils.TexturePacks.TFCs
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.Images

Namespace Adapters.Objects.Textures.Importers
    ''' <summary>
    ''' Imports DDS mip data as TFC file mips and registers them through a local or an external TFC
    ''' factory, depending on where each planned mip is stored.
    ''' </summary>
    Public Class DDSTexturePackImporter
        Inherits DDSTextureImporterBase(Of ITFCDDSFileMip)

        Private ReadOnly _textureId As IObjectIdentifier
        Private ReadOnly _localTFCFactory As ITFCFactory
        Private ReadOnly _externalTFCFactory As ITFCFactory
        ''' <summary>
        ''' Gives the texture encoding to the base class and is passed to every created mip and to
        ''' both factory registrations.
        ''' </summary>
        Private ReadOnly _profile As IPackageProfile

        ''' <summary>
        ''' The base constructor call reads profile.TextureEncoding before the null checks below
        ''' run, so a Nothing profile fails there with a NullReferenceException, not an
        ''' ArgumentNullException.
        ''' </summary>
        Public Sub New(ByVal textureId As IObjectIdentifier, ByVal pixelFormat As UPixelFormat, ByVal localTFCFactory As ITFCFactory, ByVal externalTFCFactory As ITFCFactory, ByVal profile As IPackageProfile)
            MyBase.New(pixelFormat, profile.TextureEncoding)
            If textureId Is Nothing Then Throw New ArgumentNullException(NameOf(textureId))
            If localTFCFactory Is Nothing Then Throw New ArgumentNullException(NameOf(localTFCFactory))
            If externalTFCFactory Is Nothing Then Throw New ArgumentNullException(NameOf(externalTFCFactory))
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))
            _textureId = textureId
            _localTFCFactory = localTFCFactory
            _externalTFCFactory = externalTFCFactory
            _profile = profile
        End Sub

        ''' <summary>
        ''' Plans the export mips from the old mip layout, splits them by storage, and registers
        ''' each group with its own factory. The two filters are exact complements, so each planned
        ''' mip goes to exactly one factory. An empty mip counts as internal even when it is marked
        ''' external.
        ''' </summary>
        Public Function CreateFTextureEntry(ByVal allOldMips As IEnumerable(Of IMipmapStorage), ByVal dds As IDDSFile, ByVal outputDir As DirectoryInfo, ByVal packageFolder As IPackageFolder, ByVal version As Integer, ByVal enableExternalStorage As Boolean) As FTextureEntry
            If outputDir Is Nothing Then Throw New ArgumentNullException(NameOf(outputDir))
            If packageFolder Is Nothing Then Throw New ArgumentNullException(NameOf(packageFolder))
            ' Unlike outputDir and packageFolder, dds is not null-checked here; dds.Mips supplies
            ' the import side of the plan.
            Dim added As IEnumerable(Of ITFCDDSFileMip) = GetExportMips(allOldMips, dds.Mips, enableExternalStorage)
            If Not added.Any() Then Throw New InvalidOperationException($"Exporting textures for {_textureId} generated no mipmaps")
            Dim tfcExternalResult As TFCRegisterResult = Nothing
            Dim tfcLocalResult As TFCRegisterResult = Nothing
            Dim internalMips As ITFCDDSFileMip() = added.Where(Function(x) x.StorageType <> BulkDataStorageType.ExternalFile OrElse x.IsEmpty).ToArray()
            ' A factory is called only when its group has mips, so the matching result stays
            ' Nothing when the group is empty, and FTextureEntry.Create receives that Nothing.
            If internalMips.Any() Then tfcLocalResult = _localTFCFactory.RegisterMips(_textureId.Id, internalMips, outputDir, packageFolder, _profile)
            Dim externalMips As ITFCDDSFileMip() = added.Where(Function(x) x.StorageType = BulkDataStorageType.ExternalFile AndAlso Not x.IsEmpty).ToArray()
            If externalMips.Any() Then tfcExternalResult = _externalTFCFactory.RegisterMips(_textureId.Id, externalMips, outputDir, packageFolder, _profile)
            Return FTextureEntry.Create(_textureId, tfcExternalResult, tfcLocalResult, version)
        End Function

        ''' <summary>
        ''' Builds one TFC file mip from already-encoded data, carrying the compression and external
        ''' flag that GetExportMips chose for it.
        ''' </summary>
        Protected Overrides Function CreateExportMipMap(ByVal sizeX As UInt32, ByVal sizeY As UInt32, ByVal textureData As Byte(), ByVal compressionFlag As Compressions.CompressionFlag, ByVal isExternalFile As Boolean) As ITFCDDSFileMip
            Return New TFCDDSFileMip(sizeX, sizeY, textureData, compressionFlag, isExternalFile, _profile)
        End Function
    End Class


    ''' <summary>
    ''' Exposes the result of an earlier mipmap update as an external mip whose bytes already sit on
    ''' disk, so no data is copied, only located.
    ''' </summary>
    Public Class ExternalPackageMipmap
        Implements IExternalMipmap

        Private ReadOnly _updateResult As IMipmapUpdateResult

        Public Sub New(ByVal updateResult As IMipmapUpdateResult)
            If updateResult Is Nothing Then Throw New ArgumentNullException(NameOf(updateResult))
            _updateResult = updateResult
        End Sub

        Public ReadOnly Property SizeX As UInt32 Implements Images.IMipmap.SizeX
            Get
                Return _updateResult.SizeX
            End Get
        End Property

        Public ReadOnly Property SizeY As UInt32 Implements Images.IMipmap.SizeY
            Get
                Return _updateResult.SizeY
            End Get
        End Property

        ''' <summary>
        ''' Always True, so TextureInjectionUpdateData and other IsExternal checks treat this mip as
        ''' stored outside the package.
        ''' </summary>
        Public ReadOnly Property IsExternal As Boolean Implements IExternalMipmap.IsExternal
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CompressionFlag As Compressions.CompressionFlag Implements IExternalMipmap.CompressionFlag
            Get
                Return _updateResult.Compression
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds a mip record that points at the existing on-disk bulk data from the update
        ''' result. Recompression is impossible because the stored bytes are reused as they are, so
        ''' any request for a different compression throws.
        ''' </summary>
        Public Function GetMipmap(ByVal mipIndex As Integer, ByVal offset As Long, ByVal profile As Utils.PackageProfiles.IPackageProfile, ByVal compressionFlag As Utils.Compressions.CompressionFlag) As Utils.Core.FTexture2DMipMap Implements IExternalMipmap.GetMipmap
            If compressionFlag <> Me._updateResult.Compression Then Throw New InvalidOperationException($"ExternalPackageMipmap compression cannot be changed from {Me._updateResult.Compression} to {compressionFlag}.")
            Dim compression As Compressions.CompressionFlag = _updateResult.Compression
            Dim onDiskDataOffset As Int64 = _updateResult.BulkDataOnDisk.Offset
            ' CInt throws an OverflowException if the stored on-disk size exceeds Int32.MaxValue.
            Dim onDiskDataSize As Int32 = CInt(_updateResult.BulkDataOnDisk.Size)
            Dim uncompressedSize As Int32 = _updateResult.UncompressedSize
            Dim bulkData As FByteBulkData = FByteBulkData.Create(compression, onDiskDataOffset, onDiskDataSize, uncompressedSize, True, False, profile)
            Return New FTexture2DMipMap(bulkData, Me.SizeX, Me.SizeY, profile)
        End Function
    End Class

    ''' <summary>
    ''' Plans export mips from the mips of a previous texture update, so the import and processed
    ''' mip types are both IMipmapUpdateResult.
    ''' </summary>
    Public Class ExternalPackageTextureImporter
        Inherits TextureImporterBase(Of IMipmapUpdateResult, IMipmapUpdateResult, IExternalMipmap)

        Private ReadOnly _value As ITextureUpdateResult
        Private ReadOnly _pixelFormat As UPixelFormat

        Public Sub New(ByVal externalTextureUpdateResult As ITextureUpdateResult, ByVal pixelFormat As UPixelFormat)
            If externalTextureUpdateResult Is Nothing Then Throw New ArgumentNullException(NameOf(externalTextureUpdateResult))
            _value = externalTextureUpdateResult
            _pixelFormat = pixelFormat
        End Sub

        Public Function CreateTextureUpdateEntry(ByVal allOldMips As IEnumerable(Of IMipmapStorage)) As ITextureUpdateData
            ' External storage is always enabled here, so every new mip at or above the smallest
            ' old external resolution is planned as external.
            Dim added As IEnumerable(Of IExternalMipmap) = GetExportMips(allOldMips, _value.NewMips, True)
            Return New TextureInjectionUpdateData(_value.ObjectId, added)
        End Function

        ''' <summary>
        ''' External mips reuse the update result's on-disk data. Local mips only record size and
        ''' compression and take their bytes later from the previous update's texture entry.
        ''' </summary>
        Protected Overrides Function CreateExportMipMap(ByVal mipmap As IMipmapUpdateResult, ByVal compressionFlag As Compressions.CompressionFlag, ByVal isExternalFile As Boolean, ByVal maxParentMipSize As Integer?) As IExternalMipmap
            Dim mip As IExternalMipmap
            If isExternalFile Then
                mip = New ExternalPackageMipmap(mipmap)
            Else
                mip = New LocalMipmap(mipmap.SizeX, mipmap.SizeY, compressionFlag, _value.TextureEntry)
            End If
            Return mip
        End Function

        ''' <summary>
        ''' Passes each imported mip through unchanged, so the planning loop receives exactly the
        ''' update results it iterates over.
        ''' </summary>
        Protected Overrides Function GetNextMipmap(ByVal previousMipMap As IMipmapUpdateResult, ByVal mipmap As IMipmapUpdateResult) As IMipmapUpdateResult
            Return mipmap
        End Function
    End Class

    ''' <summary>
    ''' A mip that owns no data: GetMipmap forwards to another ITextureUpdateData at the same index,
    ''' so that entry must have a mip at every index this mip is used with.
    ''' </summary>
    Public Class LocalMipmap
        Implements IExternalMipmap

        Private ReadOnly _sizeX As UInt32
        Private ReadOnly _sizeY As UInt32
        Private ReadOnly _entry As ITextureUpdateData
        Private ReadOnly _compressionFlag As Compressions.CompressionFlag


        Public Sub New(ByVal sizeX As UInt32, ByVal sizeY As UInt32, ByVal compressionFlag As Compressions.CompressionFlag, ByVal entry As ITextureUpdateData)
            If entry Is Nothing Then Throw New ArgumentNullException(NameOf(entry))
            _sizeX = sizeX
            _sizeY = sizeY
            _entry = entry
            _compressionFlag = compressionFlag
        End Sub

        Public ReadOnly Property SizeX As UInt32 Implements Images.IMipmap.SizeX
            Get
                Return _sizeX
            End Get
        End Property

        Public ReadOnly Property SizeY As UInt32 Implements Images.IMipmap.SizeY
            Get
                Return _sizeY
            End Get
        End Property

        Public ReadOnly Property IsExternal As Boolean Implements IExternalMipmap.IsExternal
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CompressionFlag As Compressions.CompressionFlag Implements IExternalMipmap.CompressionFlag
            Get
                Return _compressionFlag
            End Get
        End Property

        Public Function GetMipmap(ByVal mipIndex As Integer, ByVal offset As Long, ByVal profile As Utils.PackageProfiles.IPackageProfile, ByVal compressionFlag As Utils.Compressions.CompressionFlag) As Utils.Core.FTexture2DMipMap Implements IExternalMipmap.GetMipmap
            Return _entry.GetMip(mipIndex, offset, profile, compressionFlag)
        End Function
    End Class

    ''' <summary>
    ''' Wraps a DDS mip and links it to a parent and to child mips; size and image data come
    ''' straight from the wrapped mip.
    ''' </summary>
    Public Class ProcessedDDSFileMip
        Implements IProcessedDDSFileMip

        Private ReadOnly _mip As IDDSFileMip
        Private ReadOnly _parent As IProcessedDDSFileMip
        Private ReadOnly _childMips As New List(Of IProcessedDDSFileMip)

        Public Sub New(ByVal mip As IDDSFileMip, ByVal parent As IProcessedDDSFileMip)
            If mip Is Nothing Then Throw New ArgumentNullException(NameOf(mip))
            _mip = mip
            _parent = parent
        End Sub
        Public ReadOnly Property SizeX As UInt32 Implements IProcessedDDSFileMip.SizeX
            Get
                Return _mip.SizeX
            End Get
        End Property
        Public ReadOnly Property SizeY As UInt32 Implements IProcessedDDSFileMip.SizeY
            Get
                Return _mip.SizeY
            End Get
        End Property
        Public ReadOnly Property ParentMip As IProcessedDDSFileMip Implements IProcessedDDSFileMip.ParentMip
            Get
                Return _parent
            End Get
        End Property
        ''' <summary>
        ''' Returns the backing list itself, so callers see children added later through AddChild.
        ''' </summary>
        Public ReadOnly Property ChildMips As IEnumerable(Of IProcessedDDSFileMip) Implements IProcessedDDSFileMip.ChildMips
            Get
                Return _childMips
            End Get
        End Property
        Public ReadOnly Property RawImageData As Byte() Implements IProcessedDDSFileMip.RawImageData
            Get
                Return _mip.RawImageData
            End Get
        End Property

        Public ReadOnly Property RawImageDataSize As Integer Implements IProcessedDDSFileMip.RawImageDataSize
            Get
                Return _mip.RawImageDataSize
            End Get
        End Property

        ''' <summary>
        ''' Only appends to this mip's child list; the child's own ParentMip is set by its
        ''' constructor, not here.
        ''' </summary>
        Public Sub AddChild(ByVal mip As IProcessedDDSFileMip) Implements IProcessedDDSFileMip.AddChild
            _childMips.Add(mip)
        End Sub
    End Class

    ''' <summary>
    ''' Decides, for each output mip, whether it is stored externally and how it is compressed. The
    ''' choice copies the layout of the old mips; subclasses supply how mips are derived and
    ''' wrapped.
    ''' </summary>
    Public MustInherit Class TextureImporterBase(Of TImportMip As IMipmap, TProcessedImport As IMipmap, TExportMip)
        Protected MustOverride Function CreateExportMipMap(ByVal mipmap As TProcessedImport, ByVal compressionFlag As Compressions.CompressionFlag, ByVal isExternalFile As Boolean, ByVal maxParentMipSize As Integer?) As TExportMip
        Protected MustOverride Function GetNextMipmap(ByVal previousMipMap As TProcessedImport, ByVal mipmap As TImportMip) As TProcessedImport

        ''' <summary>
        ''' The old mips set the layout: empty top-level mips are dropped, submips are kept, and the
        ''' number of remaining old mips picks between a one-mip path and a full mip chain.
        ''' </summary>
        Public Function GetExportMips(ByVal allOldMips As IEnumerable(Of IMipmapStorage), ByVal importMips As IEnumerable(Of TImportMip), ByVal enableExternalStorage As Boolean) As IEnumerable(Of TExportMip)
            Dim nonEmptyMips As TImportMip() = importMips.Where(Function(x) x.SizeX <> 0 AndAlso x.SizeY <> 0).ToArray()
            Dim added As New List(Of TExportMip)
            ' An old mip is kept if it has data or is a submip, so empty submips still count
            ' toward count below.
            Dim validOldMips As IMipmapStorage() = allOldMips.Where(Function(x) Not x.IsEmpty OrElse x.IsSubmip).ToArray()
            Dim validTopOldMips As IMipmapStorage() = validOldMips.Where(Function(x) Not x.IsSubmip).ToArray()
            Dim maxParentMipSize As Integer? = Nothing
            ' maxParentMipSize is set only when submips exist. It is the uncompressed size of the
            ' last non-submip old mip, or Nothing if there is none, and is passed to every export
            ' mip in the chain path.
            If validOldMips.Any(Function(x) x.IsSubmip) Then
                Dim lastSubmip As IMipmapStorage = validTopOldMips.LastOrDefault()
                maxParentMipSize = If(lastSubmip Is Nothing, Nothing, CType(lastSubmip.UncompressedSize, Integer?))
            End If
            Dim count As Integer = validOldMips.Count
            'There has to be at least one mipmap in the output texture entry
            If count = 0 Then Throw New InvalidOperationException("Attempting to update a texture without any used mipmaps")
            ' With one valid old mip, only the first non-empty import mip is exported, using that
            ' old mip's compression and storage. First throws if there is no non-empty import mip.
            If count = 1 Then
                Dim texturePackMip As TProcessedImport = Me.GetNextMipmap(Nothing, nonEmptyMips.First())
                added.Add(Me.CreateExportMipMap(texturePackMip, validTopOldMips.First().CompressionFlag, validTopOldMips.First().StorageType = BulkDataStorageType.ExternalFile, Nothing))
            Else
                Dim lastOldCompression As Compressions.CompressionFlag = validTopOldMips.Last().CompressionFlag
                Dim lastProcessedMip As TProcessedImport = Nothing
                Dim i As Integer = 0
                Dim nonEmptyCount As Integer = nonEmptyMips.Count()
                Dim importMip As TImportMip
                ' The chain length comes from the first import mip's larger side, empty or not,
                ' halving each pass. 2048 gives 2048, 1024, and so on down to 1, which is 12 mips;
                ' at 1, 1 / 2 is 0.5, which CUInt rounds to 0 and ends the loop.
                Dim nextMipSize As UInt32 = Math.Max(importMips.First().SizeX, importMips.First().SizeY)
                ' The thresholds are the larger side of the last old external mip and of the last
                ' old local mip with a non-zero compression flag, in sequence order. For old mips
                ' 2048 external, 1024 external, 512 local compressed and 256 uncompressed, they
                ' are 1024 and 512.
                Dim lastExternalMipSettings As MipSettings = Me.GetLastMipSettings(validTopOldMips, Function(x) x.StorageType = BulkDataStorageType.ExternalFile)
                Dim lastMipSettings As MipSettings = Me.GetLastMipSettings(validTopOldMips, Function(x) x.StorageType <> BulkDataStorageType.ExternalFile AndAlso x.CompressionFlag <> 0)
                Dim processedMips As New List(Of MipData)
                While nextMipSize > 0
                    ' Once the non-empty import mips run out, importMip is Nothing, and the mip
                    ' for this step depends only on what GetNextMipmap makes from
                    ' lastProcessedMip.
                    If i <= nonEmptyCount - 1 Then
                        importMip = nonEmptyMips(i)
                    Else
                        importMip = Nothing
                    End If
                    Dim processedMip As TProcessedImport = Me.GetNextMipmap(lastProcessedMip, importMip)
                    Dim resultMipSize As UInt32 = Math.Max(processedMip.SizeX, processedMip.SizeY)
                    Dim compressionFlag As Compressions.CompressionFlag = Compressions.CompressionFlag.None
                    Dim isExternal As Boolean = False
                    ' External wins first: with the thresholds above, new mips of 2048 and 1024 go
                    ' external with the old external compression, 512 stays local with the old
                    ' local compression, and 256 and below fall through as local with
                    ' CompressionFlag.None.
                    If enableExternalStorage AndAlso lastExternalMipSettings IsNot Nothing AndAlso resultMipSize >= lastExternalMipSettings.Resolution Then
                        isExternal = True
                        compressionFlag = lastExternalMipSettings.Compression
                    ElseIf lastMipSettings IsNot Nothing AndAlso resultMipSize >= lastMipSettings.Resolution Then
                        isExternal = False
                        compressionFlag = lastMipSettings.Compression
                    End If
                    processedMips.Add(New MipData(processedMip, compressionFlag, isExternal))
                    lastProcessedMip = processedMip
                    i += 1
                    nextMipSize = CUInt(nextMipSize / 2)
                End While
                ' Export mips are created only after the whole chain is planned, in the same
                ' largest-first order as the loop.
                For Each data As MipData In processedMips
                    Dim exportMip As TExportMip = CreateExportMipMap(data.Value, data.CompressionFlag, data.IsExternalFile, maxParentMipSize)
                    added.Add(exportMip)
                Next
            End If
            Return added
        End Function

        ''' <summary>
        ''' Returns Nothing when no mip matches, which turns off that storage option in
        ''' GetExportMips; otherwise it returns the larger side and compression of the last matching
        ''' mip.
        ''' </summary>
        Private Function GetLastMipSettings(ByVal mips As IEnumerable(Of IMipmapStorage), ByVal selector As Func(Of IMipmapStorage, Boolean)) As MipSettings
            Dim settings As MipSettings = Nothing
            Dim lastMip As IMipmapStorage = mips.LastOrDefault(selector)
            If lastMip IsNot Nothing Then
                settings = New MipSettings(Math.Max(lastMip.SizeX, lastMip.SizeY), lastMip.CompressionFlag)
            End If
            Return settings
        End Function

        ''' <summary>
        ''' Holds one planned mip with the storage and compression chosen for it until the export
        ''' pass.
        ''' </summary>
        Private Class MipData
            Public Sub New(ByVal mip As TProcessedImport, ByVal compressionFlag As Compressions.CompressionFlag, ByVal isExternalFile As Boolean)
                _Value = mip
                _CompressionFlag = compressionFlag
                _IsExternalFile = isExternalFile
            End Sub
            Public ReadOnly Property Value As TProcessedImport
            Public ReadOnly Property CompressionFlag As Compressions.CompressionFlag
            Public ReadOnly Property IsExternalFile As Boolean
        End Class

        ''' <summary>
        ''' A resolution threshold and the compression to apply to mips at or above it.
        ''' </summary>
        Private Class MipSettings
            Public Sub New(ByVal resolution As UInt32, ByVal compression As Compressions.CompressionFlag)
                _Resolution = resolution
                _Compression = compression
            End Sub
            Public ReadOnly Property Resolution As UInt32
            Public ReadOnly Property Compression As Compressions.CompressionFlag
        End Class
    End Class

    ''' <summary>
    ''' Collects export mips for a texture whose data lives in, or points to, external packages, and
    ''' turns them into FTexture2DMipMap records in order.
    ''' </summary>
    Public Class TextureInjectionUpdateData
        Implements ITextureUpdateData

        Private ReadOnly _mips As IEnumerable(Of IExternalMipmap)

        ''' <summary>
        ''' The texture size and mip count come from the mips passed in, with the first mip taken as
        ''' the full-size one; an empty sequence makes First throw.
        ''' </summary>
        Public Sub New(ByVal id As IObjectIdentifier, ByVal mips As IEnumerable(Of IExternalMipmap))
            If mips Is Nothing Then Throw New ArgumentNullException(NameOf(mips))
            _TextureId = id
            _TFCName = Nothing 'Not important for external packages
            _TFCIndex = 0 'Not important for external packages
            For i As Integer = 0 To mips.Count - 1
                Dim mip As IExternalMipmap = mips(i)
                If Not mip.IsExternal Then Exit For
            Next
            _SizeX = mips.First().SizeX
            _SizeY = mips.First().SizeY
            _MipCount = mips.Count
            _mips = mips
        End Sub

        Public ReadOnly Property TextureId As IObjectIdentifier Implements ITextureUpdateData.TextureId

        Public ReadOnly Property TFCName As String Implements ITextureUpdateData.TFCName

        Public ReadOnly Property TFCIndex As Integer Implements ITextureUpdateData.TFCIndex

        Public ReadOnly Property SizeX As UInt32 Implements ITextureUpdateData.SizeX

        Public ReadOnly Property SizeY As UInt32 Implements ITextureUpdateData.SizeY

        Public ReadOnly Property MipCount As Integer Implements ITextureUpdateData.MipCount

        ''' <summary>
        ''' Passes the caller's offset and compression straight to the mip at that index, without
        ''' adding up the sizes of earlier mips.
        ''' </summary>
        Public Function GetMip(ByVal mipIndex As Integer, ByVal nextMipOffset As Long, ByVal profile As Utils.PackageProfiles.IPackageProfile, ByVal compressionFlag As Utils.Compressions.CompressionFlag) As Utils.Core.FTexture2DMipMap Implements ITextureUpdateData.GetMip
            Return _mips(mipIndex).GetMipmap(mipIndex, nextMipOffset, profile, compressionFlag)
        End Function

        ''' <summary>
        ''' Builds every mip in order, giving each its own stored compression. The offset is a
        ''' running total: starting at 1000, if mip 0 has a calculated local size of 400, mip 1 is
        ''' given offset 1400.
        ''' </summary>
        Public Function GetMips(ByVal nextMipOffset As Long, ByVal profile As Utils.PackageProfiles.IPackageProfile) As IEnumerable(Of Utils.Core.FTexture2DMipMap) Implements ITextureUpdateData.GetMips
            Dim mips As New List(Of FTexture2DMipMap)
            For index As Integer = 0 To Me._mips.Count - 1
                Dim mip As IExternalMipmap = Me._mips(index)
                Dim mipmap As FTexture2DMipMap = mip.GetMipmap(index, nextMipOffset, profile, mip.CompressionFlag)
                mips.Add(mipmap)
                ' Without this step every mip would be given the same starting offset; the
                ' calculated local data size depends on the profile, so the same profile must be
                ' used for both.
                nextMipOffset += mipmap.GetCalculatedLocalDataSize(profile)
            Next index
            Return mips
        End Function
    End Class
End Namespace
