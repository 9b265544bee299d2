' Applies patches and texture edits to a loaded package and writes it back out, using the package
' (_value) and its adapter as shared mutable state. ApplyPatch remaps and patches the name, import
' and export tables and loads each object update. It then passes the results to UpdateObjects and
' the table size changes to UpdateTables, in that order. Changed object data is either rewritten
' in place, inserting bytes and shifting the offsets of the other objects, or cleared and appended
' after the end of uncompressed data; tables are expanded in place or moved to the end in the same
' way. Write recompresses dirty blocks and saves the file.
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Debug
Imports UPK.Utils.GamePatches
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Packages

Namespace Adapters.Updaters

  Public Class PackageUpdater
    Implements IPackageUpdater

    Private ReadOnly _adapter As IPackageAdapter
    Private ReadOnly _value As UPKPackage
    Private ReadOnly _packageNameWithoutExtension As String

    Public Sub New(adapter As IPackageAdapter, value As UPKPackage, packageNameWithoutExtension As String)
      If adapter Is Nothing Then Throw New ArgumentNullException(NameOf(adapter))
      If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
      If String.IsNullOrEmpty(packageNameWithoutExtension) Then Throw New ArgumentNullException(NameOf(packageNameWithoutExtension))

      _value = value
      _adapter = adapter
      _packageNameWithoutExtension = packageNameWithoutExtension
    End Sub

    ''' <summary>
    ''' Grows or relocates each listed table, where the dictionary value is the byte size change
    ''' (ApplyPatch passes each table's SizeDiff). Tables chosen for moving are collected and
    ''' handled after the loop, so the end-of-data offset that MoveTables starts from already
    ''' includes bytes inserted by in-place expansions.
    ''' </summary>
    Public Sub UpdateTables(tables As IReadOnlyDictionary(Of DataBlockKeys, Integer)) Implements IPackageUpdater.UpdateTables
      Dim tablesToMove As New Dictionary(Of DataBlockKeys, Integer)

      For Each table In tables
        Dim tableKey = table.Key
        Dim tableCount = table.Value
        ' A value of zero or less keeps None: the table is rewritten at its current offset with no
        ' shifting or insertion.
        Dim processing = TableProcessing.None
        Dim tableRange = _value.GetDataBlockRange(tableKey)

        If tableCount > 0 Then
          ' Choice order: a table ending before the shader cache's last offset is moved; otherwise
          ' it is expanded when the game profile allows it and there is no bulk data table;
          ' otherwise a table ending before the first serialized object is moved; anything else is
          ' expanded.
          If _adapter.ShaderCacheLastOffset IsNot Nothing AndAlso tableRange.EndOffset < _adapter.ShaderCacheLastOffset Then
            processing = TableProcessing.Move
          ElseIf _adapter.GameProfile.EnableExpandTables AndAlso Not _adapter.Profile.Summary.HasBulkDataTable Then
            processing = TableProcessing.Expand
          ElseIf _adapter.FirstObjectSerializedOffset IsNot Nothing AndAlso tableRange.EndOffset < _adapter.FirstObjectSerializedOffset Then
            processing = TableProcessing.Move
          Else
            processing = TableProcessing.Expand
          End If
        End If

        If processing = TableProcessing.Move Then
          tablesToMove.Add(table.Key, table.Value)
        Else

          If processing = TableProcessing.Expand Then
            ' Objects lying past the table's end are shifted by the growth before the bytes are
            ' inserted there; then the header offset and count are saved, the data block ranges
            ' are updated and the table is rewritten from its start.
            ShiftAllObjects(tableCount, tableRange.EndOffset)
          End If

          _value.UpdateAndWriteTableOffsetAndCount(tableKey, tableRange.Offset)

          If processing = TableProcessing.Expand Then
            _value.InsertInDataBlock(tableCount, tableRange.EndOffset)
          End If

          _value.UpdateDataBlocks(tableKey, tableCount, tableRange.EndOffset)

          Using writer = _value.CreateDataWriter(tableRange.Offset)
            _value.WriteTable(writer, tableKey, tableCount)
          End Using

        End If
      Next

      MoveTables(tablesToMove)
    End Sub

    ''' <summary>
    ''' Deleted objects have their original bytes zeroed where they lie, and existing objects are
    ''' tried in place through TryUpdateObject. New objects, and those that TryUpdateObject returns
    ''' False for, are collected and appended together by MoveObjects after the loop.
    ''' </summary>
    Public Sub UpdateObjects(updates As IEnumerable(Of ObjectUpdateResult)) Implements IPackageUpdater.UpdateObjects
      Dim movedObjects As New List(Of IObjectAdapter)
      For Each update In updates

        If update.IsObjectDeleted Then
          ClearObjectSerializedData(update)

        ElseIf Not update.Adapter.IsNew AndAlso TryUpdateObject(update) Then
          Continue For
        Else
          movedObjects.Add(update.Adapter)
        End If
      Next

      If movedObjects.Any Then
        MoveObjects(movedObjects)
      End If
    End Sub

    ''' <summary>
    ''' Order matters: tables are patched first so the remapper and the wrapped name provider can
    ''' resolve patch indices. Object updates are then loaded and sized and export names refreshed,
    ''' and finally object data and table sizes are written through UpdateObjects and UpdateTables.
    ''' </summary>
    Public Sub ApplyPatch(patch As PackagePatch) Implements IPackageUpdater.ApplyPatch

      ' Sometimes there are duplicated names in the name table
      ' Check if the original name table size matches with the remapped
      ' The method .GetRemappedNameIndex will map duplicated names to previously assigned names even when the added name is not such one
      Dim remapper As New TableReferenceRemapper(
        patch.Names.OriginalTableCount,
        _value.Names.Count,
        patch.ObjectImports.OriginalTableCount,
        _value.ObjectImports.Count,
        patch.ObjectExports.OriginalTableCount,
        _value.ObjectExports.Count
      )

      ' The three table patches share one TableUpdater and the same remapper, and each returns a
      ' diff whose UpdateCount and SizeDiff later decide which tables must grow.
      Dim tableUpdater As New TableUpdater(_value, _adapter)

      Dim diffNames = tableUpdater.ApplyNameTablePatch(patch.Names, _adapter.Profile, remapper)

      Dim diffImports = tableUpdater.ApplyObjectImportsPatch(patch.ObjectImports, _adapter.Profile, remapper)

      Dim diffExports = tableUpdater.ApplyObjectExportsPatch(patch.ObjectExports, _adapter.Profile, remapper)

      Dim nameProvider As New PackagePatchNameProvider(_adapter.Names.NameProvider, remapper)

      ' Update existing object exports
      Dim maxOriginalExportIndex = patch.ObjectExports.OriginalTableCount - 1
      Dim maxExportIndex = _adapter.ObjectExports.Count - 1

      Dim updatedObjects As New List(Of ObjectUpdateResult)()

      For Each update In patch.ObjectUpdates
        ' Patch export indices beyond the patch's original export count refer to exports the patch
        ' added, so those get a newly created adapter instead of the existing object.
        Dim newObject = update.ObjectExportIndex > maxOriginalExportIndex

        ' The zero-based index is turned into a one-based object reference for remapping and then
        ' back: index 4 becomes reference 5, and if the remapper yields 7 the target index is 6.
        Dim targetIndex = remapper.GetRemappedObjectReference(update.ObjectExportIndex + 1) - 1

        If targetIndex > maxExportIndex Then
          Throw New InvalidOperationException($"Invalid object export index {targetIndex}. Max index is {maxExportIndex}")
        End If

        Dim objectExport = _adapter.ObjectExports.ElementAtOrDefault(targetIndex)

        Dim objectAdapter As IObjectAdapter = Nothing
        Dim originalSize As Long = 0

        If newObject Then
          objectAdapter = _adapter.CreateObjectAdapter(objectExport)
          ' IsNew makes UpdateObjects send this object straight to MoveObjects; originalSize stays
          ' 0, so its whole calculated size counts as growth.
          objectAdapter.IsNew = True
        Else
          objectAdapter = _adapter.GetObject(objectExport)
          originalSize = objectExport.SerializedData.Size
        End If

        objectAdapter.LoadObjectUpdate(update, nameProvider, remapper)

        Dim size = objectAdapter.GetCalculatedLocalDataSize(_adapter.Profile)

        ' The property increment is passed as 0, so when the object is rewritten in place,
        ' TryUpdateObject treats all of its growth as extra bytes inserted near the end of its
        ' data rather than between its properties.
        updatedObjects.Add(New ObjectUpdateResult(objectAdapter, False, True, False, 0, originalSize, size))
      Next

      ' Only tables whose patch reported at least one update are resized, keyed by their data
      ' block and valued with the size difference.
      Dim updatedTables As New Dictionary(Of DataBlockKeys, Integer)

      If diffNames.UpdateCount > 0 Then

        updatedTables.Add(DataBlockKeys.NameArray, diffNames.SizeDiff)
      End If

      If diffImports.UpdateCount > 0 Then

        updatedTables.Add(DataBlockKeys.ImportArray, diffImports.SizeDiff)
      End If

      If diffExports.UpdateCount > 0 Then

        updatedTables.Add(DataBlockKeys.ExportArray, diffExports.SizeDiff)
      End If
      ' updated names should use added names appended when they are not used or remapped to an equivalent string
      For Each updatedExportEntry In patch.ObjectExports.Entries
        If updatedExportEntry.IsNew Then
          ' This name was added in the name table patch, it used from there
          Continue For
        End If
        ' The entry is looked up by the patch entry's own Index, without passing it through the
        ' remapper.
        Dim exportAdapter = _adapter.ObjectExports.ElementAtOrDefault(updatedExportEntry.Index)
        exportAdapter.UpdateAndSaveName(_adapter)
      Next

      ' Object data is written before tables are resized, so any later table expansion shifts the
      ' offsets of objects already rewritten or appended.
      If updatedObjects.Any Then
        UpdateObjects(updatedObjects)
      End If

      If updatedTables.Any Then
        UpdateTables(updatedTables)
      End If

    End Sub

    ''' <summary>
    ''' Each texture is first tried in place, and the ones that cannot be are appended together.
    ''' Results are built in a second pass after all moves, so the mipmaps read back carry their
    ''' final positions, paired with the offsets recorded before the update.
    ''' </summary>
    Public Function UpdateTextures(textureUpdates As IEnumerable(Of TextureUpdate)) As IPackageUpdateResult Implements IPackageUpdater.UpdateTextures
      Dim movedObjects As New List(Of ITexture2DAdapter)
      For Each textureUpdate In textureUpdates
        Dim propertyUpdate = textureUpdate.Texture.Update(textureUpdate.TextureEntry)

        If Not TryUpdateObject(propertyUpdate) Then
          movedObjects.Add(textureUpdate.Texture)
        End If
      Next

      If movedObjects.Any Then
        MoveObjects(movedObjects)
      End If

      Dim textureResults As New List(Of ITextureUpdateResult)

      For Each textureUpdate In textureUpdates
        Dim result = New TextureUpdateResult(textureUpdate.Texture.ExportObject.ObjectId, textureUpdate.TextureEntry,
                                             textureUpdate.OriginalMipOffsets,
                                             textureUpdate.Texture.GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly, False))
        textureResults.Add(result)
      Next

      Return New PackageUpdateResult(_packageNameWithoutExtension, textureResults)
    End Function

    Public Sub Write(targetFile As System.IO.FileInfo, Optional psfFile As System.IO.FileInfo = Nothing) Implements IPackageUpdater.Write
      ' A PSF storage is written only when it is dirty: its blocks are recompressed and saved to
      ' psfFile or, when none is given, to a file beside the target with the PSF extension. The
      ' package's extra data is written after that.
      If _value.PSFStorage IsNot Nothing AndAlso _value.PSFStorage.IsDirty Then
        _value.PSFStorage.RecompressDirtyBlocks()
        If psfFile Is Nothing Then
          Dim psfFilename = System.IO.Path.ChangeExtension(targetFile.FullName, UConstants.PSFExtension)
          psfFile = New System.IO.FileInfo(psfFilename)
        End If

        ' FileMode.Create truncates any existing file, so the writer's range starts empty at
        ' offset 0.
        Using psfFileStream As New System.IO.FileStream(psfFile.FullName, System.IO.FileMode.Create)
          Using psfFileWriter As New UUncompressedBinaryWriter(psfFileStream, DataRange.FromSize(0, psfFileStream.Length), _value.Profile.Id.Endianness)
            _value.PSFStorage.WritePSFFile(psfFileWriter, _value.Profile)
          End Using
        End Using


        _value.WritePackageExtraData()
      End If


      ' The profile may map the current compression flag to another method; the package's flag is
      ' changed only when they differ, and dirty blocks are then recompressed with the mapped
      ' method.
      Dim recompressionFlag = _value.Profile.GetRecompressionMethod(_value.CompressionFlag)

      If recompressionFlag <> _value.CompressionFlag Then
        _value.UpdateCompressionFlag(recompressionFlag)
      End If

      ' compress dirty blocks with the specified compression code
      _value.Storage.RecompressDirtyBlocks(recompressionFlag)

      ' write every block (dirty and clean ones) to the target file
      Using fileStream As New System.IO.FileStream(targetFile.FullName, System.IO.FileMode.Create)
        Using writer As New UUncompressedBinaryWriter(fileStream, DataRange.FromSize(0, fileStream.Length), _value.Profile.Id.Endianness)
          _value.Storage.WriteDiskData(writer, _value.Profile)
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Applies a size change at minOffset to everything that stores offsets: each object adapter
    ''' except the excluded one, then every export's saved serialized data offset, then each
    ''' export's own ranges through Shift. An exception from an object is rethrown only when that
    ''' object is marked as updated.
    ''' </summary>
    Private Sub ShiftAllObjects(increment As Integer, minOffset As Long, Optional excludedObject As IObjectAdapter = Nothing)
      For Each objectAdapter In _adapter.GetObjects()
        If excludedObject IsNot Nothing AndAlso ReferenceEquals(objectAdapter, excludedObject) Then
          Continue For
        End If

        Try
          objectAdapter.UpdateAndSaveOffsets(increment, minOffset)
        Catch ex As Exception
          If objectAdapter.MarkedAsUpdated Then
            Throw
          End If
          ' Some shader objects are not updated (they can't be detected)
        End Try

      Next

      For Each exportObject In _adapter.ObjectExports
        exportObject.UpdateAndSaveSerializedDataOffset(_adapter, increment, minOffset)
      Next

      For Each exportObject In _adapter.ObjectExports
        exportObject.Shift(increment, minOffset)
      Next


    End Sub

    ''' <summary>
    ''' Appends each object after the end of uncompressed data, one after another. With the end at
    ''' 999 the first object goes to 1000, and if it was at 200 the increment is 800. That increment
    ''' shifts its internal offsets and its saved serialized offset before it is serialized into a
    ''' buffer based at the new offset and appended. The next object starts one past this object's
    ''' new end offset.
    ''' </summary>
    Private Sub MoveObjects(objectsToMove As IEnumerable(Of IObjectAdapter))

      Dim minOffset = _value.Storage.UncompressedDataEndOffset + 1

      For Each objectAdapter In objectsToMove
        Dim size = objectAdapter.GetCalculatedLocalDataSize(_value.Profile)
        Dim oldOffset = objectAdapter.ExportObject.SerializedData.Offset
        Dim increment = minOffset - oldOffset

        objectAdapter.ShiftLocalOffsets(increment, _adapter.Profile)

        Dim oldSize = objectAdapter.ExportObject.SerializedData.Size
        objectAdapter.ExportObject.SerializedData.Size = size

        objectAdapter.ExportObject.UpdateAndSaveSerializedDataOffset(_adapter, increment)

        Dim debugLevel = CurrentDebugLevel.Value

        Dim tempArray = ByteArrays.Create(size)

        Using dataWriter As New UUncompressedBinaryWriter(tempArray, objectAdapter.ExportObject.SerializedData.Offset, _value.Profile.Id.Endianness)
          objectAdapter.Write(dataWriter, _value.Profile)
        End Using

        minOffset = objectAdapter.ExportObject.SerializedData.EndOffset + 1
        ' New compressed chunks are used only when the game profile enables them and the package
        ' has no bulk data table.
        Dim useNewCompressedChunks = _adapter.GameProfile.EnableNewCompressedChunks AndAlso
                                     Not _value.Profile.Summary.HasBulkDataTable

        _value.Storage.AppendData(tempArray, _value.Profile, useNewCompressedChunks)

      Next

    End Sub

    ''' <summary>
    ''' Does nothing unless sizeDiff is positive. Otherwise it shifts every object except obj past
    ''' offset, then inserts sizeDiff bytes at offset in storage.
    ''' </summary>
    Private Sub InsertObjectData(obj As IObjectAdapter, sizeDiff As Integer, offset As Long, Optional excludedObject As IObjectAdapter = Nothing)
      If sizeDiff > 0 Then
        ShiftAllObjects(sizeDiff, offset, obj)
        _value.Storage.InsertData(offset, sizeDiff, _adapter.Profile)
      End If
    End Sub

    ''' <summary>
    ''' Zeroes the object's original byte count at its current serialized offset, leaving the space
    ''' in place but blank.
    ''' </summary>
    Private Sub ClearObjectSerializedData(objectUpdate As ObjectUpdateResult)
      Using writer = _value.CreateDataWriter(objectUpdate.Adapter.ExportObject.SerializedData.Offset)
        writer.WriteNullBytes(objectUpdate.OriginalSize)
      End Using
    End Sub

    ''' <summary>
    ''' Returns True when the object was rewritten where it lies, and False after zeroing its old
    ''' bytes so the caller appends it elsewhere. False is returned only when the object grows, data
    ''' shifting is enabled, there is no bulk data table and the object starts before the shader
    ''' cache's last offset. If that offset has no value, the nullable comparison is not True, so
    ''' the in-place path is used.
    ''' </summary>
    Private Function TryUpdateObject(objectUpdate As ObjectUpdateResult) As Boolean
      Dim objectAdapter = objectUpdate.Adapter
      Dim moved = False
      If objectUpdate.TotalSizeIncrement > 0 AndAlso _adapter.GameProfile.EnableObjectDataShift AndAlso
        Not _adapter.Profile.Summary.HasBulkDataTable AndAlso
        objectAdapter.SerializedDataRange.Offset < _adapter.ShaderCacheLastOffset Then
        ClearObjectSerializedData(objectUpdate)

      Else
        If objectUpdate.PropertySizeIncrement > 0 Then
          'Insert space between properties and the rest
          InsertObjectData(objectAdapter, objectUpdate.PropertySizeIncrement, objectAdapter.SerializedDataRange.Offset - 1, Nothing)
        End If

        ' Growth beyond the property part goes in just before the object's end: a total of 40 with
        ' properties at 16 leaves 24 bytes inserted there.
        Dim extraBytesExists = objectUpdate.TotalSizeIncrement > objectUpdate.PropertySizeIncrement

        If extraBytesExists Then
          ' Raw Data Diff
          Dim extraSize = objectUpdate.TotalSizeIncrement - objectUpdate.PropertySizeIncrement
          InsertObjectData(objectAdapter, extraSize, objectAdapter.ExportObject.SerializedData.EndOffset - 1, objectAdapter)
        End If


        Using writer = _value.CreateDataWriter(objectAdapter.ExportObject.SerializedData.Offset)
          objectAdapter.Write(writer, _value.Profile)

          ' When the object shrank, zeros fill the freed tail; going from 120 to 100 bytes writes
          ' 20 zero bytes after the new data, and no bytes are removed from storage.
          If objectUpdate.TotalSizeIncrement < 0 Then
            'Use reduced size
            writer.WriteNullBytes(-1 * objectUpdate.TotalSizeIncrement)
          End If
        End Using

        ' The size and saved offset are updated only when the total size changed.
        If objectUpdate.TotalSizeIncrement <> 0 Then
          objectAdapter.ExportObject.SerializedData.Size = objectUpdate.UpdatedSize
          objectAdapter.ExportObject.UpdateAndSaveSerializedDataOffset(_adapter)
        End If

        moved = True
      End If

      Return moved
    End Function

    ''' <summary>
    ''' Each table's old bytes are zeroed and its header offset is set to one past the end of
    ''' uncompressed data. Its data block ranges are updated, and the table is serialized into a
    ''' buffer sized from its new range and appended. The end offset is re-read from storage after
    ''' each append, so the next table follows directly.
    ''' </summary>
    Private Sub MoveTables(tables As IReadOnlyDictionary(Of DataBlockKeys, Integer))
      Dim minOffset = _value.Storage.UncompressedDataEndOffset + 1
      For Each table In tables
        Dim tableKey = table.Key
        Dim tableCount = table.Value
        Dim tableRange = _value.GetDataBlockRange(tableKey)

        Using writer = _value.CreateDataWriter(tableRange.Offset)
          writer.WriteNullBytes(tableRange.Size)
        End Using

        _value.UpdateAndWriteTableOffsetAndCount(tableKey, minOffset)

        _value.UpdateDataBlocks(tableKey, tableCount, tableRange.EndOffset)

        Dim tempArray = ByteArrays.Create(_value.GetDataBlockRange(tableKey).Size)


        Using writer As New UUncompressedBinaryWriter(tempArray, tableRange.Offset, _value.Profile.Id.Endianness)
          _value.WriteTable(writer, tableKey, tableCount)
        End Using

        Dim useNewCompressedChunks = _adapter.GameProfile.EnableNewCompressedChunks AndAlso
                                     Not _value.Profile.Summary.HasBulkDataTable

        _value.Storage.AppendData(tempArray, _value.Profile, useNewCompressedChunks)
        minOffset = _value.Storage.UncompressedDataEndOffset + 1
      Next
    End Sub

    ''' <summary>
    ''' None marks a table with no growth, which is rewritten in place.
    ''' </summary>
    Private Enum TableProcessing
      None
      Expand
      Move
    End Enum

  End Class

End Namespace
