' Holds the data chunks of a PSF file. Exactly one chunk is created per definition, in the
' definitions' order, and the list is handed to DiskDataBase.ChainBlocks. Blocks inside a chunk
' are read or replaced by chunk id and block index. Writing streams the chunks back to back and
' checks the writer position before and after each chunk against that chunk's disk range.
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Data.Chunks
Imports UPK.Utils.Packages
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Data.PSF

    Public Class PSFStorage
        Implements IPSFStorage

        Private ReadOnly _fileInfo As FileInfo
        Private ReadOnly _chunDefinitionCollection As IEnumerable(Of FExtraTableEntry)
        Private ReadOnly _chunks As New List(Of IPSFDataChunk)

        Public Sub New(ByVal fileInfo As FileInfo, ByVal chunDefinitionCollection As IEnumerable(Of FExtraTableEntry), ByVal profile As IPackageProfile)
            _fileInfo = fileInfo
            _chunDefinitionCollection = chunDefinitionCollection

            For Each chunDef In _chunDefinitionCollection
                Dim chunk As New PSFDataChunk(fileInfo, chunDef, $"PSF data chunk '{chunDef.Name}', Id={chunDef.Id}", profile)
                _chunks.Add(chunk)
            Next

            ' Chaining runs only after the whole list is built.
            DiskDataBase.ChainBlocks(_chunks)
        End Sub

        Public ReadOnly Property IsDirty As Boolean Implements IPSFStorage.IsDirty
            Get
                ' The storage counts as dirty as soon as one chunk is.
                Return _chunks.Any(Function(x) x.IsDirty)
            End Get
        End Property

        Public Sub RecompressDirtyBlocks() Implements IPSFStorage.RecompressDirtyBlocks
            ' Every chunk is passed to RecompressData, not only the dirty ones.
            For Each chunk In _chunks
                ' Kept unknown because data chunks are not decompressed, so the flag is not handled in our program
                chunk.RecompressData(CompressionFlag.Unknown)
            Next
        End Sub

        Public Sub WritePSFFile(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile) Implements IPSFStorage.WritePSFFile
            ' The writer must already stand at the first chunk's disk offset. Each chunk's
            ' EndOffset + 1 must also equal the next chunk's offset, or the next check fails.
            For index = 0 To _chunks.Count - 1
                Dim chunk = _chunks(index)
                Validation.ValidateWriterPos(Me.GetType(), writer.Position, chunk.DiskDataRange.Offset)

                chunk.WriteDiskData(writer, profile)

                Validation.ValidateWriterPos(Me.GetType(), writer.Position, chunk.DiskDataRange.EndOffset + 1)
            Next
        End Sub

        Public Function ReadDataBlock(ByVal id As ULong, ByVal index As Integer) As Byte() Implements IPSFStorage.ReadDataBlock
            ' Throws InvalidOperationException through GetChunk when no chunk has this id. The
            ' index is interpreted by the chunk.
            Return GetChunk(id).ReadDataBlock(index)
        End Function

        Public Sub WriteDataBlock(ByVal id As ULong, ByVal index As Integer, ByVal data() As Byte) Implements IPSFStorage.WriteDataBlock
            GetChunk(id).WriteDataBlock(index, data)
        End Sub

        Private Function GetChunk(ByVal id As ULong) As IPSFDataChunk
            ' Only the first chunk with a matching id is reachable; later duplicates are never
            ' returned.
            Dim chunk = _chunks.FirstOrDefault(Function(x) x.Id = id)

            If chunk Is Nothing Then
                Throw New InvalidOperationException($"PSF data chunk with id {id} not found")
            End If

            Return chunk
        End Function

    End Class

End Namespace
