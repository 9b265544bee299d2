' Models a stretch of the package that is stored uncompressed, so its disk bytes and uncompressed
' bytes have the same size. The constructor cuts the definition's ranges into blocks. InsertData
' then widens the containing block and moves later blocks. Every size or offset change is also
' written back into the definition, which keeps the chunk header in step with the blocks.
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO
Imports UPK.Utils.PackageProfiles

Namespace Data.Chunks
    ''' <summary>
    ''' Represents a data who's data is not compressed.
    ''' </summary>
    ''' <remarks>like all tchunks the division of data in blocks 
    ''' is arbitrary. Unlike compressed chunks the maximum block size is
    ''' not limited to 0x2000000, though there is little gain in increasing it</remarks>
    Public Class PackageUncompressedDataChunk
        Inherits DataChunkBase

        ''' <summary>
        ''' Kept and mutated by InsertData, the shift overrides and OnDiskSizeUpdated, so its ranges
        ''' always describe the current blocks.
        ''' </summary>
        Private ReadOnly _definition As FCompressedChunkDefinition
        Private ReadOnly _storageName As String
        Private ReadOnly _profile As IPackageProfile

        Public Sub New(ByVal fileInfo As FileInfo, ByVal definition As FCompressedChunkDefinition,
                       ByVal storageName As String, ByVal profile As IPackageProfile)
            If definition Is Nothing Then Throw New ArgumentNullException("definition")
            If fileInfo Is Nothing Then Throw New ArgumentNullException("fileInfo")

            _definition = definition
            _storageName = storageName
            _profile = profile


            ' The blocks start at the definition's disk and uncompressed offsets and cover its
            ' uncompressed size.
            Initalize(DataBlockFactory.CreateUncompressedDataBlocks(definition.DiskDataRange.Offset, _
                                                                    definition.UncompressedDataRange.Offset, _
                                                                    definition.UncompressedDataRange.Size, _
                                                                    fileInfo, _
                                                                    profile, _
                                                                    storageName))
            InitDiskDataRange(definition.DiskDataRange.Offset, definition.DiskDataRange.Size)
        End Sub

        Public Overrides ReadOnly Property UncompressedDataRange As IDataRange
            Get
                Return _definition.UncompressedDataRange
            End Get
        End Property

        Public Overrides ReadOnly Property CompressionFlag As CompressionFlag
            Get
                ' Always reports no compression, whatever the package's flag is.
                Return CompressionFlag.None
            End Get
        End Property

        Public Overrides ReadOnly Property StorageName As String
            Get
                Return _storageName
            End Get
        End Property

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' No header bytes of its own; the definition lives in the chunk definition table.
            Return 0
        End Function

        Public Overrides Sub InsertData(ByVal uncompressedOffset As Long, ByVal size As Integer, ByVal profile As IPackageProfile)
            For i = 0 To DataBlocks.Count - 1
                Dim block = DataBlocks(i)

                ' The block containing the offset receives a new array of size bytes at that
                ' point. For example, with blocks 0 to 0xFFFF and 0x10000 to 0x1FFFF, inserting
                ' 0x10 bytes at 0x8000 grows the first block.
                If (block.UncompressedDataRange.Contains(uncompressedOffset)) Then
                    block.InsertData(uncompressedOffset, ByteArrays.Create(size), Nothing)
                ElseIf (block.UncompressedDataRange.Offset > uncompressedOffset) Then
                    ' In that same example, the second block starts after the offset and moves to
                    ' 0x10010.
                    block.ShiftUncompressedOffset(size)
                End If
            Next

            ' Data here is stored uncompressed, so the disk size grows by the same amount.
            ' UpdateDiskSize then also shifts every chained block that follows.
            UpdateDiskSize(DiskDataRange.Size + size)
            ' Keeps the definition's uncompressed size equal to the new total.
            _definition.UncompressedDataRange.Size += size
        End Sub

        Public Overrides Sub AppendData(ByVal uncompressedData As Byte(), _
                                        ByVal profile As IPackageProfile)
            Throw New InvalidOperationException("Cannot append data to an uncompressed data chunk")
        End Sub

        Protected Overrides Sub ReadData(ByVal reader As Readers.IUBinaryReader, ByVal profile As IPackageProfile)
            'Nothing to do, we instantiated them in the constructor
        End Sub

        Public Overrides Sub WriteDiskData(ByVal writer As Writers.IUBinaryWriter, ByVal profile As IPackageProfile)
            ' The blocks must exactly fill the disk range, starting at its offset and ending one
            ' byte past its end.
            Validation.ValidateWriterPos(Me.GetType(), writer.Position, DiskDataRange.Offset)

            For i = 0 To DataBlocks.Count - 1
                DataBlocks(i).WriteDiskData(writer, profile)
            Next

            Validation.ValidateWriterPos(Me.GetType(), writer.Position, DiskDataRange.EndOffset + 1)
        End Sub

        Protected Overrides Sub ShiftDefinitionUncompressedOffset(ByVal shiftOffset As Long)
            ' Mirrors chunk moves into the definition so the rewritten header points to the new
            ' location.
            _definition.UncompressedDataRange.ShiftLocalOffsets(shiftOffset, _profile)
        End Sub

        Protected Overrides Sub ShiftDefinitionDiskOffset(ByVal shiftOffset As Long)
            _definition.DiskDataRange.ShiftLocalOffsets(shiftOffset, _profile)
        End Sub

        Protected Overrides Sub OnDiskSizeUpdated(ByVal oldSize As Long, ByVal newSize As Long, ByVal increment As Long)
            ' The base hook runs first, then the definition's disk size takes the same increment
            ' as the chunk's range.
            MyBase.OnDiskSizeUpdated(oldSize, newSize, increment)
            _definition.DiskDataRange.Size += increment
        End Sub
    End Class
End Namespace
