' Treats a group of compressed chunks as one chunk whose parts are the chunks themselves. A
' ChunkDefinitionCollection built from the group definition reads the existing chunks or creates
' new ones, and each chunk is linked after the one before it. Inserts and appends are passed to
' the affected chunk, and the change in that chunk's disk size is carried up into the group's disk
' size, while the group definition's uncompressed size grows by the data added. The group has no
' header of its own, so writing only writes each chunk in order.
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.Data.Packages
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Data.Chunks
    Public Class DataChunkGroup
        Inherits DataChunkBase(Of IDataChunk)
        Implements IDataChunk

        ''' <summary>
        ''' Its uncompressed size is grown directly by InsertData and AppendData, and its ranges
        ''' move with the shift hooks.
        ''' </summary>
        Private ReadOnly _definition As FCompressedChunkGroupDefinition
        Private ReadOnly _chunkCollection As ChunkDefinitionCollection
        Private ReadOnly _compressionFlag As CompressionFlag
        Private ReadOnly _storageName As String
        Private ReadOnly _profile As PackageProfiles.IPackageProfile
        'Used to left in the offset into the chunks
        Private _nextBlock As IDiskData
        ''' <summary>
        ''' Set while a chunk's disk size change is passed up, so OnDiskSizeUpdated leaves the
        ''' definition's disk size unchanged.
        ''' </summary>
        Private _lockHeaderSumIncrement As Boolean

#Region "Properties"
        Public Overrides ReadOnly Property UncompressedDataRange As IDataRange
            Get
                Return _definition.UncompressedDataRange
            End Get
        End Property

        Public Overrides ReadOnly Property CompressionFlag As CompressionFlag
            Get
                Return _compressionFlag
            End Get
        End Property

        Public Overrides ReadOnly Property DataBlocks As IEnumerable(Of IDataBlock)
            Get
                ' Flattens the blocks of every chunk, in order, into a new array, so each call
                ' gives a snapshot that later appends do not change.
                Return _chainedBlocks.SelectMany(Function(x) x.DataBlocks).ToArray
            End Get
        End Property

        Public Overrides ReadOnly Property StorageName As String
            Get
                Return _storageName
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Chunks are not read here; ReadChunks or CreateNewChunk fills the group later, and the
        ''' disk range comes from the group definition.
        ''' </summary>
        Public Sub New(group As FCompressedChunkGroupDefinition, diskOffset As Long, groupIndex As Integer, fileInfo As FileInfo, compressionFlag As CompressionFlag, profile As PackageProfiles.IPackageProfile)
            If group Is Nothing Then Throw New ArgumentNullException(NameOf(group))
            Me._definition = group
            Me._chunkCollection = New ChunkDefinitionCollection(group.CompressedChunkDefinitions, diskOffset, groupIndex, fileInfo, compressionFlag, profile)
            Me._storageName = $"Group {groupIndex} Compressed chunk"
            Me._profile = profile

            'Init disk data
            Me.InitDiskDataRange(group.DiskDataRange.Offset, group.DiskDataRange.Size)
            Me._compressionFlag = compressionFlag
        End Sub

        ''' <summary>
        ''' Can run only once, because Initalize refuses a group that already has chunks; the list
        ''' returned is the group's own live list.
        ''' </summary>
        Public Function ReadChunks(reader As Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile) As IEnumerable(Of IDataChunk)
            Dim chunks As IEnumerable(Of IDataChunk) = Me._chunkCollection.ReadChunks(reader, profile)

            Me.Initalize(chunks)

            Return Me._chainedBlocks
        End Function

        ''' <summary>
        ''' The collection builds the chunk and hands it back through AddChunk, which links it after
        ''' the current last chunk.
        ''' </summary>
        Public Function CreateNewChunk(uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile) As IDataChunk
            Return Me._chunkCollection.CreateNewChunk(uncompressedData, profile, AddressOf Me.AddChunk)
        End Function

        Private Sub AddChunk(newChunk As IDataChunk)
            'Add the new chunk onto the big list - define its link
            Me._chainedBlocks.Last.AssignNextBlock(newChunk)
            Me._chainedBlocks.Add(newChunk)
        End Sub

        ''' <inheritdoc cref="IFileData.GetCalculatedLocalDataSize"/>
        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            ' The group adds no bytes of its own around its chunks.
            Return 0
        End Function

        ''' <summary>Local offset</summary>
        Public Overrides Sub InsertData(uncompressedOffset As Long, size As Integer, profile As PackageProfiles.IPackageProfile)
            ' Picks the first chunk whose uncompressed range ends at or after the offset; if the
            ' offset lies past every chunk, nothing is inserted and no size changes.
            Dim chunk As IDataChunk = Me._chainedBlocks.FirstOrDefault(Function(x) uncompressedOffset <= x.UncompressedDataRange.EndOffset)
            If chunk IsNot Nothing Then
                Dim prevDiskSize As Long = chunk.DiskDataRange.Size
                chunk.InsertData(uncompressedOffset, size, profile)

                ' Example: a chunk growing from 1000 to 1200 disk bytes raises the group disk size
                ' by 200, while the uncompressed size grows by the full inserted size.
                Dim diskSizeIncrement = chunk.DiskDataRange.Size - prevDiskSize
                Me._definition.UncompressedDataRange.Size += size
                Me._lockHeaderSumIncrement = True
                Me.UpdateDiskSize(Me.DiskDataRange.Size + diskSizeIncrement)
                Me._lockHeaderSumIncrement = False
            End If
        End Sub

        ''' <summary>Local offset</summary>
        Public Overrides Sub AppendData(uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile)
            ' Data always goes to the last chunk, which decides for itself whether to fill its
            ' last block or add new ones; the group only measures the disk growth.
            Dim prevDiskSize As Long = Me._chainedBlocks.Last.DiskDataRange.Size
            Me._chainedBlocks.Last.AppendData(uncompressedData, profile)
            Dim diskSizeIncrement = Me._chainedBlocks.Last.DiskDataRange.Size - prevDiskSize
            Me._definition.UncompressedDataRange.Size += uncompressedData.Length
            Me._lockHeaderSumIncrement = True
            Me.UpdateDiskSize(Me.DiskDataRange.Size + diskSizeIncrement)
            Me._lockHeaderSumIncrement = False
        End Sub

        ''' <summary>Local offset</summary>
        Public Overrides Sub WriteDiskData(writer As IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            For Each chunk In Me._chainedBlocks
                chunk.WriteDiskData(writer, profile)
            Next
        End Sub

        ''' <summary>
        ''' Moves the group definition's range along with its parts, using the profile stored at
        ''' construction.
        ''' </summary>
        Protected Overrides Sub ShiftDefinitionUncompressedOffset(shiftOffset As Long)
            Me._definition.UncompressedDataRange.ShiftLocalOffsets(shiftOffset, Me._profile)
        End Sub

        Protected Overrides Sub ShiftDefinitionDiskOffset(shiftOffset As Long)
            Me._definition.DiskDataRange.ShiftLocalOffsets(shiftOffset, Me._profile)
        End Sub

        ''' <summary>
        ''' Chunks are read through ReadChunks instead, so there is nothing to read for the group
        ''' itself.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            'Noop
        End Sub

        ''' <summary>
        ''' Outside the locked paths the definition's disk size is set to the new total instead of
        ''' being incremented.
        ''' </summary>
        Protected Overrides Sub OnDiskSizeUpdated(oldSize As Long, newSize As Long, increment As Long)
            MyBase.OnDiskSizeUpdated(oldSize, newSize, increment)
            If Not Me._lockHeaderSumIncrement Then
                Me._definition.DiskDataRange.Size = newSize
            End If
        End Sub

    End Class
End Namespace
