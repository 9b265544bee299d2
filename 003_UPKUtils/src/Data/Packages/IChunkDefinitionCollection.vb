' Declares the chunk definitions of a package as a data block. It reads the chunks with a reader
' and profile, and creates a new chunk from uncompressed bytes with a callback for adding it.
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.Data.Chunks
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Data.Packages
    Public Interface IChunkDefinitionCollection
        Inherits IUncompressedData, IDataBlock

#Region "Methods"
        Function ReadChunks(reader As IUBinaryReader, profile As IPackageProfile) As IEnumerable(Of IDataChunk)
        Function CreateNewChunk(uncompressedData As Byte(), profile As IPackageProfile, addChunk As Action(Of IDataChunk)) As IDataChunk
#End Region

    End Interface
End Namespace
