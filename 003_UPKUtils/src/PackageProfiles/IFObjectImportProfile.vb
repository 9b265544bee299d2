' Two switches for optional fields read after an imported object's name.
Namespace PackageProfiles
Public Interface IFObjectImportProfile
	Inherits IProfile

    ReadOnly Property HasUnknownGuidAfterObjectName As Boolean
    ReadOnly Property HasTypeAndPackageShortNamesAfterName As Boolean
End Interface
End Namespace
