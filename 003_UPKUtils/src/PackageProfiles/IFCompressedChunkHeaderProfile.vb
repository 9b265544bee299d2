' Read-only switches describing a compressed chunk header's layout, plus IProfile's support check.
Namespace PackageProfiles
Public Interface IFCompressedChunkHeaderProfile
	Inherits IProfile

    ReadOnly Property IsEqualSizeUncompressedData As Boolean

	ReadOnly Property HasPadInt32 As Boolean
    ReadOnly Property HasBlockSize64 As Boolean
End Interface
End Namespace
