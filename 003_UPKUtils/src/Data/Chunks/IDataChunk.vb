Namespace Data.Chunks
    ''' <summary>
    ''' One chunk of package data on disk (compressed, uncompressed, a chunk group or a PSF entry).
    ''' It adds nothing to IUncompressedData.
    ''' </summary>
    Public Interface IDataChunk
        Inherits IUncompressedData

    End Interface
End Namespace
