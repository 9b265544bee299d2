' Switches for optional fields in a texture mip map record, under IProfile's support check.
Namespace PackageProfiles
Public Interface IFTexture2DMipMapProfile
    Inherits IProfile

    ReadOnly Property HasUnknownInt64 As Boolean
	ReadOnly Property HasIndex As Boolean
    ReadOnly Property HasX360GammaData As Boolean
    ReadOnly Property HasUnknownZeroSizeStorage As Boolean

End Interface
End Namespace
