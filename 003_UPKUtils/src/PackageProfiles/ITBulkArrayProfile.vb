' One switch telling whether a bulk array carries its element size.
Namespace PackageProfiles
Public Interface ITBulkArrayProfile
	Inherits IProfile

	ReadOnly Property HasElementSize As Boolean

End Interface
End Namespace
