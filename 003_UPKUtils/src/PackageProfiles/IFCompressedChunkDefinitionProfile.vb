' Read-only layout switches for compressed chunk definitions, with IProfile's support check,
' message and comparison.
Namespace PackageProfiles
Public Interface IFCompressedChunkDefinitionProfile
	Inherits IProfile

    ReadOnly Property HasOffsets64 As Boolean
    ReadOnly Property HasSize64 As Boolean
    ReadOnly Property HasUnknownInt32AfterCompressedSize As Boolean
    ReadOnly Property HasGroups As Boolean
End Interface
End Namespace
