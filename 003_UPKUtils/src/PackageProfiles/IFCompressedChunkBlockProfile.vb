' Declares whether compressed chunk blocks store their uncompressed and disk sizes as 64-bit
' values.
Namespace PackageProfiles
    Public Interface IFCompressedChunkBlockProfile
        Inherits IProfile

#Region "Properties"
        ReadOnly Property HasUncompressedSize64 As Boolean
        ReadOnly Property HasDiskSize64 As Boolean
#End Region

    End Interface
End Namespace
