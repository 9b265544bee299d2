' Two switches for how a name index stores its suffix.
Namespace PackageProfiles
Public Interface IUNameIndexProfile
	Inherits IProfile

    ReadOnly Property HasSuffixInt32 As Boolean
    ReadOnly Property Has13BitSuffix19BitOffset As Boolean
End Interface
End Namespace
