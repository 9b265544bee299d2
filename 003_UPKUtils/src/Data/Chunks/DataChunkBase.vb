' Base types for chunks built from an ordered, linked list of parts, where the parts are blocks
' for a compressed chunk or whole chunks for a group. Initalize or AppendBlock fill _chainedBlocks
' and link each part to its neighbour. Dirty checks, cache clearing, recompression and
' uncompressed shifts run over each part in turn, and shifts then reach the derived class's
' definition through the two abstract shift hooks. The non-generic form fixes the part type to
' IDataBlock and exposes the list directly as DataBlocks.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO

Namespace Data.Chunks
    Public MustInherit Class DataChunkBase
        Inherits DataChunkBase(Of IDataBlock)

        Public Overrides ReadOnly Property DataBlocks As IEnumerable(Of Data.Blocks.IDataBlock)
            Get
                Return _chainedBlocks
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A data chunk that is made up of N <see cref="IDataBlock"/> and maintains links to adjacent chunks
    ''' </summary>
    Public MustInherit Class DataChunkBase(Of TDataBlock As IUncompressedData)
        Inherits DiskDataBase
        Implements IDataChunk

        '''<summary>Chained blocks do not sum by their <see cref="DiskDataBase.ChainBlocks"/> method</summary>
        Protected _chainedBlocks As New List(Of TDataBlock)

        'Allow child classes to override
        Public MustOverride ReadOnly Property UncompressedDataRange As IDataRange Implements IDataChunk.UncompressedDataRange
        Public MustOverride ReadOnly Property DataBlocks As IEnumerable(Of IDataBlock) Implements IDataChunk.DataBlocks
        Public MustOverride ReadOnly Property CompressionFlag As CompressionFlag Implements IDataChunk.CompressionFlag

        ''' <summary>
        ''' Dirty when any part is dirty, and false when there are no parts. Setting it is refused
        ''' because the state belongs to the individual parts.
        ''' </summary>
        Public Property IsDirty As Boolean Implements IUncompressedData.IsDirty
            Get
                Return Me._chainedBlocks.Any(Function(x) x.IsDirty)
            End Get
            Set(value As Boolean)
                Throw New InvalidOperationException("Cannot set is dirty on an entire data chunk")
            End Set
        End Property

        ''' <summary>Local offset</summary>
        Public MustOverride Sub InsertData(uncompressedOffset As Long, size As Integer, profile As PackageProfiles.IPackageProfile) Implements IDataChunk.InsertData
        ''' <summary>Local offset</summary>
        Public MustOverride Sub AppendData(uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile) Implements IDataChunk.AppendData

        ''' <summary>
        ''' Adds up each part's disk size change so the chunk size, and any sums hooked to
        ''' OnDiskSizeUpdated, are updated once; e.g. blocks shrinking by 20 and growing by 5 give
        ''' one update of -15. Nothing is updated when the net change is zero.
        ''' </summary>
        Public Overridable Sub RecompressData(compressionFlag As Compressions.CompressionFlag) Implements IUncompressedData.RecompressData
            Dim diskDataSizeChange As Long = 0

            For Each block In Me._chainedBlocks
                Dim origDiskSize = block.DiskDataRange.Size
                block.RecompressData(compressionFlag)
                Dim newDiskSize = block.DiskDataRange.Size
                diskDataSizeChange += newDiskSize - origDiskSize
            Next

            If diskDataSizeChange <> 0 Then
                Me.UpdateDiskSize(Me.DiskDataRange.Size + diskDataSizeChange)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return $"{Me.GetType.Name}: Disk {Me.DiskDataRange}, Uncomp {Me.UncompressedDataRange}, Compression {Me.CompressionFlag}, {Me.StorageName}"
        End Function

        ''' <summary>
        ''' Parts are shifted first, then the definition range through
        ''' ShiftDefinitionUncompressedOffset.
        ''' </summary>
        Public Sub ShiftUncompressedOffset(increment As Integer) Implements IUncompressedData.ShiftUncompressedOffset
            For Each block In Me._chainedBlocks
                block.ShiftUncompressedOffset(increment)
            Next
            Me.ShiftDefinitionUncompressedOffset(increment)
        End Sub

        Public Sub ClearCache() Implements IUncompressedData.ClearCache
            _chainedBlocks.ForEach(Sub(x) x.ClearCache())
        End Sub

#Region "Linking"
        ''' <summary>
        ''' A chunk can be initialized once only; ChainBlocks from DiskDataBase is given the parts
        ''' before they are stored.
        ''' </summary>
        Protected Sub Initalize(blocks As IEnumerable(Of TDataBlock))
            If _chainedBlocks.Any Then Throw New InvalidOperationException("Chunk already initialized")

            'Attach
            Me.ChainBlocks(blocks)

            'Add reference
            Me._chainedBlocks.Clear()
            Me._chainedBlocks.AddRange(blocks)
        End Sub

        ''' <summary>Adds a new block to the chunk</summary>
        Protected Sub AppendBlock(block As TDataBlock)
            'Update the links
            Me._chainedBlocks.Last.AssignNextBlock(block)
            ' The previous last part is linked to the new one before it is added; with no parts
            ' yet, Last throws, so Initalize must run first.
            Me._chainedBlocks.Add(block)
        End Sub
#End Region

        ''' <summary>
        ''' The definition and only the first part are shifted directly; later parts are not visited
        ''' here.
        ''' </summary>
        Protected Overrides Sub OnShiftDiskOffset(shiftOffset As Long)
            'Update the definitions local offsets
            Me.ShiftDefinitionDiskOffset(shiftOffset)

            'Shift the list of blocks - not all of them just the first
            Me._chainedBlocks.First.ShiftDiskOffset(shiftOffset)
        End Sub

        '''<summary>Only used for parrelization</summary>
        Protected MustOverride Sub ShiftDefinitionUncompressedOffset(shiftOffset As Long)
        '''<summary>Only used for parrelization</summary>
        Protected MustOverride Sub ShiftDefinitionDiskOffset(shiftOffset As Long)
    End Class
End Namespace
