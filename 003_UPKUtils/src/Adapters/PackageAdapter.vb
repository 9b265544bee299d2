' PackageAdapter wraps one UPKPackage and exposes its name, import and export tables, storage and
' typed objects (textures, static and skeletal meshes, materials, material instance constants)
' through lazily built, cached adapter arrays. Export entries come first, built from the package's
' export table, and objects are deserialized from them on demand through LoadObject. Each loaded
' object is kept in a dictionary keyed by its export index, so repeated requests return the same
' adapter. The add and remove methods first change the underlying package, then patch only the
' caches that are already built; any cache still Nothing is later built from the updated tables.
' Object references follow the signed convention where positive values point into exports and
' negative values into imports.
Imports System.IO

Namespace Adapters
    Public Class PackageAdapter
        Implements IPackageAdapter

#Region "Private Fields"
        ''' <summary>
        ''' The wrapped package. Table edits are applied to it first, and the adapter caches are
        ''' then patched to match.
        ''' </summary>
        Private ReadOnly _value As Packages.UPKPackage
        ''' <summary>
        ''' Maps all linked objects in order to increment/decrement indexes
        ''' </summary>
        Private ReadOnly _packageUpdater As Updaters.IPackageUpdater
        Private ReadOnly _packageNameWithoutExtension As String
        Private ReadOnly _packageNameWithoutExtensionLowerCase As String
        ''' <summary>
        ''' Stays Nothing when the game profile has no remappings or when no entry's Path equals
        ''' this package's lower-case relative path; it is passed to every export adapter the
        ''' factory creates.
        ''' </summary>
        Private ReadOnly _packageIdRemapping As GameProfiles.IdRemappings.IPackageRemapping
        Private ReadOnly _names As INameArrayAdapter
        Private ReadOnly _adapterFactory As IAdapterFactory
        Private ReadOnly _gameProfile As GameProfiles.IGame
        ''' <summary>
        ''' Built on first read of PackagePatchFileName; a Nothing or empty value means "not
        ''' computed yet".
        ''' </summary>
        Private _packagePatchFileName As String

#Region "ShaderCache"
        ''' <summary>
        ''' Needed besides the nullable value because Nothing is also a valid result (no ShaderCache
        ''' export), so the Long? alone cannot tell "computed" from "not computed".
        ''' </summary>
        Private _isShaderCacheFirstOffsetResolved As Boolean
        Private _shaderCacheFirstOffset As Long?
#End Region

#Region "First Object"
        ''' <summary>
        ''' Same pattern as the ShaderCache pair: the flag marks the Long? as computed even when it
        ''' stayed Nothing.
        ''' </summary>
        Private _isFirstObjectSerializedOffsetResolved As Boolean
        Private _firstObjectSerializedOffset As Long?
#End Region

        ''' <summary>
        ''' Cache of deserialized objects keyed by export Index. LoadObject fills it, AddObject and
        ''' RemoveObject edit it, and every typed getter goes through it, so one export yields one
        ''' adapter instance.
        ''' </summary>
        Private _objectDico As New Dictionary(Of Integer, Objects.IObjectAdapter)

#Region "Imports/Exports adapters"
        ''' <summary>
        ''' Each of the lazy IEnumerable fields below uses Nothing as "not built yet"; once built it
        ''' holds an array that Add/Remove methods replace with a new array.
        ''' </summary>
        Private _parentPackageNames As IEnumerable(Of String)
        Private _objectImports As IEnumerable(Of IObjectImportAdapter) 'Linked to package file imports
        Private _objectExports As IEnumerable(Of IObjectExportAdapter) 'Linked to package file exports
#End Region

#Region "External tfc file"
        ''' <summary>
        ''' Nothing until CanUseTFC is first read; then holds the cached answer.
        ''' </summary>
        Private _canUseTFC As Boolean?
        Private _tfcNames As IEnumerable(Of String)
#End Region

#Region "Textures"
        ''' <summary>
        ''' The per-type export lists and the loaded-object lists are kept separately: the export
        ''' lists are filtered from ObjectExports, the object lists are produced by loading those
        ''' exports.
        ''' </summary>
        Private _textureIds As IEnumerable(Of IGlobalObjectIdentifier)
        Private _sourceTextures As IEnumerable(Of Objects.Textures.ITexture2DAdapter)
        Private _proxyTextures As IEnumerable(Of Objects.Textures.ITexture2DAdapter)
        Private _textures As IEnumerable(Of Objects.Textures.ITexture2DAdapter)
        Private _textureObjectExports As IEnumerable(Of IObjectExportAdapter)
#End Region

#Region "Static meshes"
        Private _staticMeshes As IEnumerable(Of Objects.Meshes.IStaticMeshAdapter)
        Private _staticMeshObjectExports As IEnumerable(Of IObjectExportAdapter)
#End Region

#Region "Materials"
        Private _materials As IEnumerable(Of Objects.Materials.IMaterialAdapter)
        Private _materialObjectExports As IEnumerable(Of IObjectExportAdapter)
        Private _materialInstanceConstants As IEnumerable(Of Objects.Materials.IMaterialInstanceConstantAdapter)
        Private _materialInstanceConstantObjectExports As IEnumerable(Of IObjectExportAdapter)
#End Region

#Region "Skeletal meshes"
        Private _skeletalMeshes As IEnumerable(Of Objects.Meshes.ISkeletalMeshAdapter)
        Private _skeletalMeshObjectExports As IEnumerable(Of IObjectExportAdapter)
#End Region

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Throws ArgumentNullException when the package or the game profile is Nothing;
        ''' objectDescriptors is not checked here and is passed straight to the adapter factory.
        ''' </summary>
        Public Sub New(value As Packages.UPKPackage, objectDescriptors As ObjectDescriptors.IObjectDescriptors, gameProfile As GameProfiles.IGame)
            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            End If
            If gameProfile Is Nothing Then
                Throw New ArgumentNullException("gameProfile")
            End If
            _value = value
            _names = New NameArrayAdapter(value)
            ' Strips the extension by length, e.g. Name "Foo.upk" (7 chars) with Extension ".upk"
            ' (4 chars) keeps Substring(0, 3) = "Foo"; with no extension the whole name is kept.
            _packageNameWithoutExtension = value.FileInfo.Name.Substring(0, value.FileInfo.Name.Length - value.FileInfo.Extension.Length)
            _packageNameWithoutExtensionLowerCase = _packageNameWithoutExtension.ToLower()
            ' The updater and the factory both receive this adapter, so they are created after
            ' _value, _names and the package names are assigned.
            _packageUpdater = New Updaters.PackageUpdater(Me, value, _packageNameWithoutExtension)

            If gameProfile.IdRemappings IsNot Nothing Then
                ' Match is an exact comparison against the lower-case relative path, so remapping
                ' paths must be stored in lower case to be found.
                _packageIdRemapping = gameProfile.IdRemappings.Packages.FirstOrDefault(Function(x) x.Path = _value.RelativePathFileNameLowerCase)
            End If

            _adapterFactory = New AdapterFactory(Me, objectDescriptors)
            _gameProfile = gameProfile
        End Sub
#End Region

#Region "Properties"

        Public ReadOnly Property PackagePatchFileName As String Implements IPackageAdapter.PackagePatchFileName
            Get
                If String.IsNullOrEmpty(_packagePatchFileName) Then
                    ' Both backslash and the platform separator become dots, e.g. relative path
                    ' "CookedPC\Maps\Foo.upk" becomes "CookedPC.Maps.Foo.upk" followed by the
                    ' patch extension.
                    _packagePatchFileName = _value.RelativePathFileName.Replace("\", ".").Replace(Path.DirectorySeparatorChar, "."c) & UConstants.PackagePatchExtension
                End If
                Return _packagePatchFileName
            End Get
        End Property

#Region "Package Properties"
        ''' <summary>
        ''' Gets the file information
        ''' </summary>
        Public ReadOnly Property FileInfo As FileInfo Implements IPackageAdapter.FileInfo
            Get
                Return _value.FileInfo
            End Get
        End Property

        ''' <summary>
        ''' Gets the folder of the package
        ''' </summary>
        Public ReadOnly Property PackageFolder As GameProfiles.IPackageFolder Implements IPackageAdapter.PackageFolder
            Get
                Return _value.PackageFolder
            End Get
        End Property

        Public ReadOnly Property PackageStorage As Data.Packages.IPackageStorage Implements IPackageAdapter.PackageStorage
            Get
                Return _value.Storage
            End Get
        End Property

        Public ReadOnly Property PackageData As IEnumerable(Of Packages.Info.IPackageDataInfo) Implements IPackageAdapter.PackageData
            Get
                Return _value.PackageData
            End Get
        End Property

        Public ReadOnly Property Names As INameArrayAdapter Implements IPackageAdapter.Names
            Get
                Return _names
            End Get
        End Property

        Public ReadOnly Property ObjectImports As IEnumerable(Of IObjectImportAdapter) Implements IPackageAdapter.ObjectImports
            Get
                If _objectImports Is Nothing Then
                    ' Built once with ToArray so the import adapters are created a single time and
                    ' keep their identity across reads.
                    _objectImports = _value.ObjectImports.Select(Function(x) _adapterFactory.CreateObjectImportAdapter(x)).ToArray()
                End If
                Return _objectImports
            End Get
        End Property

        Public ReadOnly Property ObjectExports As IEnumerable(Of IObjectExportAdapter) Implements IPackageAdapter.ObjectExports
            Get
                If _objectExports Is Nothing Then
                    Dim adapters As New List(Of IObjectExportAdapter)()
                    ' The loop index is handed to the factory as the export's position, so the
                    ' adapter at array slot i carries Index i.
                    For i As Integer = 0 To _value.ObjectExports.Count() - 1
                        Dim value As Packages.FObjectExport = _value.ObjectExports(i)
                        adapters.Add(_adapterFactory.CreateObjectExportAdapter(value, _packageIdRemapping, i))
                    Next
                    _objectExports = adapters.ToArray()
                End If
                Return _objectExports
            End Get
        End Property

        ''' <summary>
        ''' Determines whether the package contains at least one texture
        ''' </summary>
        Public ReadOnly Property HasTextures As Boolean Implements IPackageAdapter.HasTextures
            Get
                ' Looks at every Texture2D export, including those in the default texture group
                ' that GetTextureObjectExports leaves out.
                Return ObjectExports.Any(Function(x) x.ClassName = UConstants.Texture2D)
            End Get
        End Property

        Public ReadOnly Property IsFullyCompressed As Boolean Implements IPackageAdapter.IsFullyCompressed
            Get
                Return _value.Id.IsFullyCompressed
            End Get
        End Property

        Public ReadOnly Property IsCompressed As Boolean Implements IPackageAdapter.IsCompressed
            Get
                Return _value.IsCompressed
            End Get
        End Property

        Public ReadOnly Property CompressionFlag As Compressions.CompressionFlag Implements IPackageAdapter.CompressionFlag
            Get
                Return _value.CompressionFlag
            End Get
        End Property

        ''' <summary>
        ''' Determines whether the package can use external tfc file to load Texture2D mipmaps
        ''' </summary>
        Public ReadOnly Property CanUseTFC As Boolean Implements IPackageAdapter.CanUseTFC
            Get
                If Not _canUseTFC.HasValue Then
                    ' True only when the name table holds both the texture file cache name and the
                    ' first-resource mip name; the second scan runs only if the first one
                    ' succeeded.
                    _canUseTFC = _value.Names.Any(Function(x) x.Value = UConstants.Texture2DProperties.TextureFileCacheName)
                    If _canUseTFC.Value Then
                        _canUseTFC = _value.Names.Any(Function(x) x.Value = UConstants.Texture2DProperties.FirstResourceMemMip)
                    End If
                End If
                Return _canUseTFC.Value
            End Get
        End Property

        Public ReadOnly Property ObjectsDataRange As IO.IDataRange Implements IPackageAdapter.ObjectsDataRange
            Get
                Return _value.ObjectsDataRange
            End Get
        End Property

        Public ReadOnly Property Profile As PackageProfiles.IPackageProfile Implements IPackageAdapter.Profile
            Get
                Return _value.Profile
            End Get
        End Property

        Public ReadOnly Property RelativePathFileName As String Implements IPackageAdapter.RelativePathFileName
            Get
                Return _value.RelativePathFileName
            End Get
        End Property

        Public ReadOnly Property RelativePathFileNameLowerCase As String Implements IPackageAdapter.RelativePathFileNameLowerCase
            Get
                Return _value.RelativePathFileNameLowerCase
            End Get
        End Property

        Public ReadOnly Property PackageNameWithoutExtension As String Implements IPackageAdapter.PackageNameWithoutExtension
            Get
                Return _packageNameWithoutExtension
            End Get
        End Property

        Public ReadOnly Property PackageNameWithoutExtensionLowerCase As String Implements IPackageAdapter.PackageNameWithoutExtensionLowerCase
            Get
                Return _packageNameWithoutExtensionLowerCase
            End Get
        End Property

        Public ReadOnly Property ParentPackageNames As IEnumerable(Of String) Implements IPackageAdapter.ParentPackageNames
            Get
                If _parentPackageNames Is Nothing Then
                    ' Distinct package names of the imports minus this package's own name, e.g.
                    ' imports from "Core", "Engine" and "Foo" in package Foo give {"Core",
                    ' "Engine"}; the exclusion uses the default case-sensitive string comparison.
                    _parentPackageNames = ObjectImports.Select(Function(x) x.PackageName.ToString()).Distinct().Except(New String() {PackageNameWithoutExtension}).ToArray()
                End If
                Return _parentPackageNames
            End Get
        End Property

        Public ReadOnly Property ProxyTextures As IEnumerable(Of Objects.Textures.ITexture2DAdapter) Implements IPackageAdapter.ProxyTextures
            Get
                If _proxyTextures Is Nothing Then
                    ' Proxy textures are the loaded textures that report an external storage
                    ' offset; GetSourceTextures takes the complementary set, so together they
                    ' split GetTextures.
                    _proxyTextures = GetTextures().Where(Function(x) x.GetPackageExternalStorageOffset().HasValue).ToArray()
                End If
                Return _proxyTextures
            End Get
        End Property

        Public ReadOnly Property TFCNames As IEnumerable(Of String) Implements IPackageAdapter.TFCNames
            Get
                If _tfcNames Is Nothing Then
                    ' Empty and Nothing cache names are skipped and duplicates removed, so each
                    ' referenced cache file name appears once.
                    _tfcNames = GetTextures().Where(Function(x) Not String.IsNullOrEmpty(x.TextureFileCacheName)).Select(Function(x) x.TextureFileCacheName).Distinct().ToArray()
                End If
                Return _tfcNames
            End Get
        End Property

        Public ReadOnly Property IdRemappings As GameProfiles.IdRemappings.IPackageRemapping Implements IPackageAdapter.IdRemappings
            Get
                Return _packageIdRemapping
            End Get
        End Property

        Public ReadOnly Property UncompressedSize As Long Implements IPackageAdapter.UncompressedSize
            Get
                ' EndOffset is inclusive, hence the +1: a last uncompressed block ending at 9999
                ' gives a size of 10000. Returns 0 when there is no storage or no block.
                Return If(_value?.Storage?.UncompressedDataBlocks?.LastOrDefault() Is Nothing, 0, _value.Storage.UncompressedDataBlocks.Last().UncompressedDataRange.EndOffset + 1)
            End Get
        End Property

        Public ReadOnly Property ShaderCacheLastOffset As Long? Implements IPackageAdapter.ShaderCacheLastOffset
            Get
                If Not _isShaderCacheFirstOffsetResolved Then
                    If ObjectExports.Any(Function(x) x.ClassName = UConstants.ShaderCache) Then
                        ' The result is the largest EndOffset among all ShaderCache exports, i.e.
                        ' the end of the furthest shader cache data; it stays Nothing when the
                        ' package has none.
                        _shaderCacheFirstOffset = ObjectExports.Where(Function(x) x.ClassName = UConstants.ShaderCache).Max(Function(x) x.SerializedData.EndOffset)
                    End If
                    _isShaderCacheFirstOffsetResolved = True
                End If
                Return _shaderCacheFirstOffset
            End Get
        End Property

#Region "First object"

        ''' <summary>
        ''' Gets the serialized data offset of the first serialized object located in the Objects chunk
        ''' </summary>
        Public ReadOnly Property FirstObjectSerializedOffset As Long? Implements IPackageAdapter.FirstObjectSerializedOffset
            Get
                If Not _isFirstObjectSerializedOffsetResolved Then
                    If ObjectExports.Any() Then
                        ' Exports with a zero offset or zero size are ignored, so only exports
                        ' that actually have serialized data compete for the smallest offset.
                        _firstObjectSerializedOffset = ObjectExports.Where(Function(x) x.SerializedData.Offset > 0 AndAlso x.SerializedData.Size > 0).Min(Function(x) x.SerializedData.Offset)
                    End If
                    _isFirstObjectSerializedOffsetResolved = True
                End If
                Return _firstObjectSerializedOffset
            End Get
        End Property
#End Region

        Public ReadOnly Property Updater As Updaters.IPackageUpdater Implements IPackageAdapter.Updater
            Get
                Return _packageUpdater
            End Get
        End Property

        Public ReadOnly Property GameProfile As GameProfiles.IGame Implements IPackageAdapter.GameProfile
            Get
                Return _gameProfile
            End Get
        End Property

        Public ReadOnly Property PSFStorage As Data.PSF.IPSFStorage Implements IPackageAdapter.PSFStorage
            Get
                Return _value.PSFStorage
            End Get
        End Property
#End Region

#End Region

#Region "Methods"

#Region "Add/Remove from Imports/Exports"
        Public Function CreateObjectImportEntry(value As Packages.FObjectImport) As IObjectImportAdapter Implements IPackageAdapter.CreateObjectImportEntry
            Return _adapterFactory.CreateObjectImportAdapter(value)
        End Function

        Public Function CreateObjectExportEntry(value As Packages.FObjectExport) As IObjectExportAdapter Implements IPackageAdapter.CreateObjectExportEntry
            ' The index given is the current export count, the slot the entry takes when
            ' AddObjectExportEntry appends it next; creating a second entry before adding the
            ' first would give both the same index.
            Return _adapterFactory.CreateObjectExportAdapter(value, _packageIdRemapping, ObjectExports.Count())
        End Function

        Public Function CreateObjectAdapter(objectExport As IObjectExportAdapter) As Objects.IObjectAdapter Implements IPackageAdapter.CreateObjectAdapter
            Return _adapterFactory.CreateObjectAdapter(objectExport, False)
        End Function

        Public Sub AddObjectImportEntry(entry As IObjectImportAdapter) Implements IPackageAdapter.AddObjectImportEntry
            ' The package table is updated first; reading ObjectImports then builds the adapter
            ' list if needed before the entry is appended.
            _value.AddObjectImportEntry(entry.Value)
            _objectImports = ObjectImports.Append(entry).ToArray()
        End Sub

        Public Sub AddObjectExportEntry(entry As IObjectExportAdapter) Implements IPackageAdapter.AddObjectExportEntry
            _value.AddObjectExportEntry(entry.Value)
            ' The class name decides which per-type export cache receives the entry; a cache still
            ' Nothing is left alone because it will be filtered from ObjectExports later.
            Select Case entry.ClassName.ToArray()
                Case UConstants.Texture2D
                    If _textureObjectExports IsNot Nothing Then
                        _textureObjectExports = _textureObjectExports.Append(entry).ToArray()
                    End If
                Case UConstants.Material
                    If _materialObjectExports IsNot Nothing Then
                        _materialObjectExports = _materialObjectExports.Append(entry).ToArray()
                    End If
                Case UConstants.MaterialInstanceConstant
                    If _materialInstanceConstantObjectExports IsNot Nothing Then
                        _materialInstanceConstantObjectExports = _materialInstanceConstantObjectExports.Append(entry).ToArray()
                    End If
                Case UConstants.SkeletalMesh, UConstants.SkeletalMeshSkeleton
                    If _skeletalMeshObjectExports IsNot Nothing Then
                        _skeletalMeshObjectExports = _skeletalMeshObjectExports.Append(entry).ToArray()
                    End If
                Case UConstants.StaticMesh
                    If _staticMeshObjectExports IsNot Nothing Then
                        _staticMeshObjectExports = _staticMeshObjectExports.Append(entry).ToArray()
                    End If
            End Select
            ' Appended last so the new export sits at the slot whose index CreateObjectExportEntry
            ' assigned.
            _objectExports = ObjectExports.Append(entry).ToArray()
        End Sub

        Public Sub RemoveObjectExportEntry(entry As IObjectExportAdapter) Implements IPackageAdapter.RemoveObjectExportEntry
            ' Exports after the removed one are shifted down first, e.g. removing index 3 of 6
            ' turns indexes 4 and 5 into 3 and 4, so indexes keep matching array positions.
            Dim objectExportsToUpdate As IEnumerable(Of IObjectExportAdapter) = _objectExports.Where(Function(x) x.Index > entry.Index).ToArray()
            For Each export As IObjectExportAdapter In objectExportsToUpdate
                export.DecrementIndex()
            Next
            ' The underlying table is edited after the index shift and before the caches are
            ' trimmed.
            _value.RemoveObjectExportEntry(entry.Value)

            ' Mirrors the class name switch in AddObjectExportEntry, removing the entry only from
            ' caches that are already built.
            Select Case entry.ClassName.ToArray()
                Case UConstants.Texture2D
                    If _textureObjectExports IsNot Nothing Then
                        _textureObjectExports = _textureObjectExports.Except(New IObjectExportAdapter() {entry}).ToArray()
                    End If
                Case UConstants.Material
                    If _materialObjectExports IsNot Nothing Then
                        _materialObjectExports = _materialObjectExports.Except(New IObjectExportAdapter() {entry}).ToArray()
                    End If
                Case UConstants.MaterialInstanceConstant
                    If _materialInstanceConstantObjectExports IsNot Nothing Then
                        _materialInstanceConstantObjectExports = _materialInstanceConstantObjectExports.Except(New IObjectExportAdapter() {entry}).ToArray()
                    End If
                Case UConstants.SkeletalMesh, UConstants.SkeletalMeshSkeleton
                    If _skeletalMeshObjectExports IsNot Nothing Then
                        _skeletalMeshObjectExports = _skeletalMeshObjectExports.Except(New IObjectExportAdapter() {entry}).ToArray()
                    End If
                Case UConstants.StaticMesh
                    If _staticMeshObjectExports IsNot Nothing Then
                        _staticMeshObjectExports = _staticMeshObjectExports.Except(New IObjectExportAdapter() {entry}).ToArray()
                    End If
            End Select
            ' Except compares by reference here, so the exact adapter instance passed in is what
            ' gets dropped.
            _objectExports = ObjectExports.Except(New IObjectExportAdapter() {entry}).ToArray()
        End Sub

        Public Sub AddObject(value As Objects.IObjectAdapter) Implements IPackageAdapter.AddObject
            ' Keyed by the export index, so adding an object whose index is already loaded throws
            ' from Dictionary.Add.
            _objectDico.Add(value.ExportObject.Index, value)
            ' The DirectCast in each branch expects the object to implement the adapter interface
            ' of its class name; only already built object caches are extended.
            Select Case value.ExportObject.ClassName.ToArray()
                Case UConstants.Texture2D
                    If _textures IsNot Nothing Then
                        _textures = _textures.Append(DirectCast(value, Objects.Textures.ITexture2DAdapter)).ToArray()
                    End If
                Case UConstants.Material
                    If _materials IsNot Nothing Then
                        _materials = _materials.Append(DirectCast(value, Objects.Materials.IMaterialAdapter)).ToArray()
                    End If
                Case UConstants.MaterialInstanceConstant
                    If _materialInstanceConstants IsNot Nothing Then
                        _materialInstanceConstants = _materialInstanceConstants.Append(DirectCast(value, Objects.Materials.IMaterialInstanceConstantAdapter)).ToArray()
                    End If
                Case UConstants.SkeletalMesh, UConstants.SkeletalMeshSkeleton
                    If _skeletalMeshes IsNot Nothing Then
                        _skeletalMeshes = _skeletalMeshes.Append(DirectCast(value, Objects.Meshes.ISkeletalMeshAdapter)).ToArray()
                    End If
                Case UConstants.StaticMesh
                    If _staticMeshes IsNot Nothing Then
                        _staticMeshes = _staticMeshes.Append(DirectCast(value, Objects.Meshes.IStaticMeshAdapter)).ToArray()
                    End If
            End Select
        End Sub

        Public Sub RemoveObject(value As Objects.IObjectAdapter) Implements IPackageAdapter.RemoveObject
            ' Removing from the dictionary means a later LoadObject for that index deserializes
            ' the export again.
            _objectDico.Remove(value.ExportObject.Index)
            Select Case value.ExportObject.ClassName.ToArray()
                Case UConstants.Texture2D
                    If _textures IsNot Nothing Then
                        _textures = _textures.Except(New Objects.Textures.ITexture2DAdapter() {DirectCast(value, Objects.Textures.ITexture2DAdapter)}).ToArray()
                    End If
                Case UConstants.Material
                    If _materials IsNot Nothing Then
                        _materials = _materials.Except(New Objects.Materials.IMaterialAdapter() {DirectCast(value, Objects.Materials.IMaterialAdapter)}).ToArray()
                    End If
                Case UConstants.MaterialInstanceConstant
                    If _materialInstanceConstants IsNot Nothing Then
                        _materialInstanceConstants = _materialInstanceConstants.Except(New Objects.Materials.IMaterialInstanceConstantAdapter() {DirectCast(value, Objects.Materials.IMaterialInstanceConstantAdapter)}).ToArray()
                    End If
                Case UConstants.SkeletalMesh, UConstants.SkeletalMeshSkeleton
                    If _skeletalMeshes IsNot Nothing Then
                        _skeletalMeshes = _skeletalMeshes.Except(New Objects.Meshes.ISkeletalMeshAdapter() {DirectCast(value, Objects.Meshes.ISkeletalMeshAdapter)}).ToArray()
                    End If
                Case UConstants.StaticMesh
                    If _staticMeshes IsNot Nothing Then
                        _staticMeshes = _staticMeshes.Except(New Objects.Meshes.IStaticMeshAdapter() {DirectCast(value, Objects.Meshes.IStaticMeshAdapter)}).ToArray()
                    End If
            End Select
        End Sub
#End Region

        Public Sub RemoveObjectImportEntry(index As Integer) Implements IPackageAdapter.RemoveObjectImportEntry
            _value.RemoveObjectImportEntry(index)
            ' Uses the _objectImports field directly. When it is not built yet, it is later built
            ' from the updated import table. The cached list is trimmed only when the index lies within it.
            If _objectImports IsNot Nothing AndAlso index <= _objectImports.Count() - 1 Then
                Dim [imports] As List(Of IObjectImportAdapter) = _objectImports.ToList()
                [imports].RemoveAt(index)
                _objectImports = [imports].ToArray()
            End If
        End Sub

        Public Function GetTextureIds() As IEnumerable(Of IGlobalObjectIdentifier) Implements IPackageAdapter.GetTextureIds
            ' Ids are taken from the filtered texture exports, so default-group textures have no
            ' id here.
            If _textureIds Is Nothing Then
                _textureIds = GetTextureObjectExports().Select(Function(x) x.ObjectId).ToArray()
            End If
            Return _textureIds
        End Function

        ''' <summary>
        ''' Gets the list of Texture2D export objects contained within this package file
        ''' </summary>
        Private Function GetTextureObjectExports() As IEnumerable(Of IObjectExportAdapter)
            If _textureObjectExports Is Nothing Then
                ' Keeps Texture2D exports outside the default texture group path; this list feeds
                ' GetTextureIds and both GetTextures overloads.
                _textureObjectExports = ObjectExports.Where(Function(x) x.ClassName = UConstants.Texture2D AndAlso x.GroupPath <> UConstants.DefaultTexture2DGroupPath).ToArray()
            End If
            Return _textureObjectExports
        End Function

        Public Function GetTextures(ids As IEnumerable(Of String)) As IEnumerable(Of Objects.Textures.ITexture2DAdapter) Implements IPackageAdapter.GetTextures
            ' Not cached as a whole, but each export goes through LoadObject, so textures already
            ' loaded are reused; OfType silently drops any loaded object that is not a texture
            ' adapter.
            Return LoadObjects(GetTextureObjectExports().Where(Function(x) ids.Contains(x.ObjectId.Id)).ToArray(), True).OfType(Of Objects.Textures.ITexture2DAdapter)().ToArray()
        End Function

        Public Function GetTextures() As IEnumerable(Of Objects.Textures.ITexture2DAdapter) Implements IPackageAdapter.GetTextures
            If _textures Is Nothing Then
                _textures = LoadObjects(GetTextureObjectExports(), True).OfType(Of Objects.Textures.ITexture2DAdapter)().ToArray()
                ' Textures with a zero width or height are dropped, e.g. 10 texture exports of
                ' which 2 report SizeX = 0 leave 8 cached textures; the dropped ones still stay in
                ' the object dictionary.
                _textures = _textures.Where(Function(x) x.SizeX > 0 AndAlso x.SizeY > 0).ToArray()
            End If
            Return _textures
        End Function

        Private Function GetStaticMeshObjectExports() As IEnumerable(Of IObjectExportAdapter) Implements IPackageAdapter.GetStaticMeshObjectExports
            If _staticMeshObjectExports Is Nothing Then
                ' Static meshes in the default static mesh group path are left out.
                _staticMeshObjectExports = ObjectExports.Where(Function(x) x.ClassName = UConstants.StaticMesh AndAlso x.GroupPath <> UConstants.DefaultStaticMeshGroupPath).ToArray()
            End If
            Return _staticMeshObjectExports
        End Function

        ''' <summary>
        ''' Gets all static meshes
        ''' </summary>
        Public Function GetStaticMeshes() As IEnumerable(Of Objects.Meshes.IStaticMeshAdapter) Implements IPackageAdapter.GetStaticMeshes
            If _staticMeshes Is Nothing Then
                _staticMeshes = LoadObjects(GetStaticMeshObjectExports(), True).OfType(Of Objects.Meshes.IStaticMeshAdapter)().ToArray()

            End If
            Return _staticMeshes
        End Function

        ''' <summary>
        ''' Gets the list of Material export objects contained within this package file
        ''' </summary>
        Private Function GetMaterialExports() As IEnumerable(Of IObjectExportAdapter)
            If _materialObjectExports Is Nothing Then
                ' Material exports in the default material group path are left out.
                _materialObjectExports = ObjectExports.Where(Function(x) x.ClassName = UConstants.Material AndAlso x.GroupPath <> UConstants.DefaultMaterialGroupPath).ToArray()
            End If
            Return _materialObjectExports
        End Function

        Public Function GetMaterials() As IEnumerable(Of Objects.Materials.IMaterialAdapter) Implements IPackageAdapter.GetMaterials
            If _materials Is Nothing Then
                _materials = LoadObjects(GetMaterialExports(), True).OfType(Of Objects.Materials.IMaterialAdapter)().ToArray()
            End If
            Return _materials
        End Function

        ''' <summary>
        ''' Gets the list of MaterialInstanceConstant export objects contained within this package file
        ''' </summary>
        Private Function GetMaterialInstanceConstantExports() As IEnumerable(Of IObjectExportAdapter)
            If _materialInstanceConstantObjectExports Is Nothing Then
                ' Uses the same default material group path as plain materials to exclude
                ' engine-default instances.
                _materialInstanceConstantObjectExports = ObjectExports.Where(Function(x) x.ClassName = UConstants.MaterialInstanceConstant AndAlso x.GroupPath <> UConstants.DefaultMaterialGroupPath).ToArray()
            End If
            Return _materialInstanceConstantObjectExports
        End Function

        Public Function GetMaterialInstanceConstants() As IEnumerable(Of Objects.Materials.IMaterialInstanceConstantAdapter) Implements IPackageAdapter.GetMaterialInstanceConstants
            If _materialInstanceConstants Is Nothing Then
                _materialInstanceConstants = LoadObjects(GetMaterialInstanceConstantExports(), True).OfType(Of Objects.Materials.IMaterialInstanceConstantAdapter)().ToArray()
            End If
            Return _materialInstanceConstants
        End Function

        Private Function GetSkeletalMeshObjectExports() As IEnumerable(Of IObjectExportAdapter) Implements IPackageAdapter.GetSkeletalMeshObjectExports
            If _skeletalMeshObjectExports Is Nothing Then
                ' Matches any class listed in SkeletalMeshClasses and excludes any of several
                ' default group paths, unlike the single-path filters of the other types.
                _skeletalMeshObjectExports = ObjectExports.Where(Function(x) UConstants.SkeletalMeshClasses.Contains(x.ClassName) AndAlso Not UConstants.DefaultSkeletalMeshGroupPaths.Contains(x.GroupPath)).ToArray()
            End If
            Return _skeletalMeshObjectExports
        End Function

        ''' <summary>
        ''' Gets all skeletal meshes
        ''' </summary>
        Public Function GetSkeletalMeshes() As IEnumerable(Of Objects.Meshes.ISkeletalMeshAdapter) Implements IPackageAdapter.GetSkeletalMeshes
            If _skeletalMeshes Is Nothing Then
                _skeletalMeshes = LoadObjects(GetSkeletalMeshObjectExports(), True).OfType(Of Objects.Meshes.ISkeletalMeshAdapter)().ToArray()
            End If
            Return _skeletalMeshes
        End Function

        Public Function GetObjects() As IEnumerable(Of Objects.IObjectAdapter) Implements IPackageAdapter.GetObjects
            ' Reads through the ObjectExports property, which builds the export list when needed.
            Return LoadObjects(ObjectExports, False)
        End Function

        ''' <summary>
        ''' Gets the source textures
        ''' </summary>
        Public Function GetSourceTextures(textureObjectNameLowerCase As String) As IEnumerable(Of Objects.Textures.ITexture2DAdapter) Implements IPackageAdapter.GetSourceTextures
            If _sourceTextures Is Nothing Then
                ' Source textures are computed once; later calls only rerun the name filter below.
                _sourceTextures = GetTextures().Where(Function(x) Not x.GetPackageExternalStorageOffset().HasValue).ToArray()
            End If

            ' Compared with = against the stored lower-case name, so the argument must already be
            ' lower case to match.
            Return _sourceTextures.Where(Function(x) x.ExportObject.ObjectId.ObjectLowerCaseName = textureObjectNameLowerCase).ToArray()
        End Function

        ''' <summary>
        ''' Gets deserialized object
        ''' </summary>
        Public Function GetObject(objectExport As IObjectExportAdapter) As Objects.IObjectAdapter Implements IPackageAdapter.GetObject
            ' Loads with the generic adapter choice; if the export was loaded before, the cached
            ' adapter is returned whatever flag was used then.
            Return LoadObject(objectExport, False)
        End Function

        ''' <summary>
        ''' Gets the export at the passed index
        ''' </summary>
        ''' <returns>The loaded adapter</returns>
        Public Function GetObject(objectIndex As Integer) As Objects.IObjectAdapter Implements IPackageAdapter.GetObject
            Dim objectAdapter As Objects.IObjectAdapter = Nothing
            ' Returns Nothing for negative or too large positions instead of throwing.
            If objectIndex >= 0 AndAlso objectIndex <= ObjectExports.Count() - 1 Then
                Dim objectExport As IObjectExportAdapter = ObjectExports(objectIndex)
                objectAdapter = LoadObject(objectExport, False)
            End If
            Return objectAdapter
        End Function

        Public Function GetTexture(objectIndex As Integer) As Objects.Textures.ITexture2DAdapter Implements IPackageAdapter.GetTexture
            Dim objectAdapter As Objects.Textures.ITexture2DAdapter = Nothing
            If objectIndex >= 0 AndAlso objectIndex <= ObjectExports.Count() - 1 Then
                Dim objectExport As IObjectExportAdapter = ObjectExports(objectIndex)
                ' Forces the dedicated adapter on first load so the cast to a texture adapter can
                ' apply to a Texture2D export.
                objectAdapter = DirectCast(LoadObject(objectExport, True), Objects.Textures.ITexture2DAdapter)
            End If
            Return objectAdapter
        End Function

        ''' <summary>
        ''' Gets the classname of the object identified by the reference.
        ''' </summary>
        Public Function GetClassname(reference As Core.UObjectReference) As String Implements IPackageAdapter.GetClassname
            Dim classname As String = Nothing
            ' Signed reference convention: 5 means export slot 4, -3 means import slot 2 (-(−3 +
            ' 1) = 2), and 0 or an out-of-range value returns Nothing.
            If reference.Index > 0 Then 'Getting name from export table
                Dim index As Integer = reference.Index - 1
                If index >= 0 AndAlso index <= ObjectExports.Count() - 1 Then
                    Dim export As IObjectExportAdapter = ObjectExports(index)
                    Return export.ClassName
                End If
            ElseIf reference.Index < 0 Then 'Getting value from import table
                Dim index As Integer = -(reference.Index + 1)
                If index >= 0 AndAlso index <= ObjectImports.Count() - 1 Then
                    Dim import As IObjectImportAdapter = ObjectImports(index)
                    Return import.TypeName.ToString()
                End If
            End If

            Return classname
        End Function

        Public Function CreateReader(offset As Long) As IO.Readers.IUBinaryReader Implements IPackageAdapter.CreateReader
            Return _value.CreateDataReader(offset)
        End Function

        Public Function CreateWriter(offset As Long) As IO.Writers.IUBinaryWriter Implements IPackageAdapter.CreateWriter
            Return _value.CreateDataWriter(offset)
        End Function

        ''' <summary>
        ''' Only the storage's cache is cleared; the adapter's own export, object and type caches
        ''' are kept.
        ''' </summary>
        Public Sub ClearCache() Implements IPackageAdapter.ClearCache
            _value.Storage.ClearCache()
        End Sub


        Public Function GetStorageName(uncompressedOffset As Long) As String Implements IPackageAdapter.GetStorageName
            Return _value.GetStorageName(uncompressedOffset)
        End Function

        ''' <summary>
        ''' Gets the data under the specified offset whose content length is specified by the diskSize
        ''' </summary>
        Public Function GetData(data As Core.IBulkDataStorage) As Byte() Implements IPackageAdapter.GetData
            Dim content As Byte() = New Byte() {}
            ' The compression flag is validated before any reading is done.
            Compressions.CompressionFlags.Validate(data.CompressionFlag)

            Using reader As IO.Readers.IUBinaryReader = _value.CreateDataReader(data.Offset)
                If data.CompressionFlag = Compressions.CompressionFlag.None Then
                    ' Uncompressed data is read as DiskSize raw bytes from Offset; compressed data
                    ' is decoded as a compressed chunk using the package profile.
                    content = reader.ReadBytes(data.DiskSize)
                Else
                    content = Compressions.CompressedChunk.ReadUncompressedData(reader, Profile, data.CompressionFlag)
                End If
            End Using

            Return content
        End Function

        Public Function GetObjectReferenceEntryExport(ref As Integer) As BinaryExports.ObjectReferenceEntryExport Implements IPackageAdapter.GetObjectReferenceEntryExport
            Dim exp As BinaryExports.ObjectReferenceEntryExport = Nothing
            ' Same signed mapping as GetClassname; the entry pairs the reference with the ASCII
            ' name and class (or import type) name, and stays Nothing for 0 or out-of-range
            ' references.
            If ref > 0 Then
                Dim index As Integer = ref - 1
                If index <= ObjectExports.Count() - 1 Then
                    Dim export As IObjectExportAdapter = ObjectExports(index)
                    exp = New BinaryExports.ObjectReferenceEntryExport(ref, Core.FString.CreateASCIISTring(export.ObjectName.ToString()), Core.FString.CreateASCIISTring(export.ClassName.ToString()))
                End If
            ElseIf ref < 0 Then
                Dim index As Integer = -1 * ref - 1
                If index <= ObjectImports.Count() - 1 Then
                    Dim import As IObjectImportAdapter = ObjectImports(index)
                    exp = New BinaryExports.ObjectReferenceEntryExport(ref, Core.FString.CreateASCIISTring(import.Name.ToString()), Core.FString.CreateASCIISTring(import.TypeName.ToString()))
                End If
            End If

            Return exp
        End Function

        Public Function GetObjectReferenceString(reference As Integer) As String Implements IPackageAdapter.GetObjectReferenceString
            ' Produces text such as "Exports[4]: ..." for reference 5 or "Imports[2]: ..." for
            ' reference -3, using each adapter's Description.
            If reference > 0 Then
                Dim index As Integer = reference - 1
                If index <= ObjectExports.Count() - 1 Then
                    Dim objectReference As IObjectExportAdapter = ObjectExports(index)
                    Return $"Exports[{index}]: {objectReference.Description}"
                Else
                    Return Nothing
                End If
            ElseIf reference < 0 Then
                ' Integer.MinValue is excluded because negating it does not fit in an Integer.
                If reference > Integer.MinValue Then
                    Dim index As Integer = -1 * reference - 1
                    If index <= ObjectImports.Count() - 1 Then
                        Dim objectReference As IObjectImportAdapter = ObjectImports(index)
                        Return $"Imports[{index}]: {objectReference.Description}"
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                ' A zero reference is the null object reference and returns the UConstants.Null
                ' text.
                Return UConstants.Null
            End If
        End Function

        Public Function GetBulkDataStorage(id As ULong, index As Integer) As Core.IBulkDataStorage Implements IPackageAdapter.GetBulkDataStorage
            Return _value.GetBulkDataStorage(id, index)
        End Function

        'DEBUG
        Private Sub PrintObjectExports()
            For Each objectExport As IObjectExportAdapter In ObjectExports

            Next
        End Sub
#End Region

#Region "Helpers"
        Private Function LoadObjects(exportEntries As IEnumerable(Of IObjectExportAdapter), forceLoadDedicatedAdapter As Boolean) As IEnumerable(Of Objects.IObjectAdapter)
            ' Each export is loaded in order, so the result lines up one-to-one with
            ' exportEntries.
            Dim result As New List(Of Objects.IObjectAdapter)()

            For Each objectExport As IObjectExportAdapter In exportEntries
                result.Add(LoadObject(objectExport, forceLoadDedicatedAdapter))
            Next

            Return result
        End Function

        Private Function LoadObject(objectExport As IObjectExportAdapter, forceLoadDedicatedAdapter As Boolean) As Objects.IObjectAdapter
            Dim result As Objects.IObjectAdapter
            ' A cached adapter wins, so forceLoadDedicatedAdapter only affects the first load of
            ' an export.
            If _objectDico.ContainsKey(objectExport.Index) Then
                result = _objectDico(objectExport.Index)
            Else
                ' A new adapter is created by the factory and deserialized from the export's
                ' serialized data offset with the package profile, and the reader is disposed
                ' before the adapter is cached.
                Dim objAdapter As Objects.IObjectAdapter = _adapterFactory.CreateObjectAdapter(objectExport, forceLoadDedicatedAdapter)
                Using reader As IO.Readers.IUBinaryReader = _value.CreateDataReader(objectExport.SerializedData.Offset)
                    objAdapter.Read(reader, _value.Profile)
                End Using
                ' Cached only after a successful Read; if reading throws, nothing is stored and
                ' the next call tries again.
                _objectDico.Add(objectExport.Index, objAdapter)
                result = objAdapter
            End If

            Return result
        End Function

#End Region

    End Class
End Namespace
