' Switches for a texture object's optional parts: source art, a TFC guid, cached mip sets for
' several formats, a source path, and how size, format and the TFC name are stored.
Namespace PackageProfiles
Public Interface ITexture2DProfile
	Inherits IProfile

	ReadOnly Property HasSourceArt As Boolean
	ReadOnly Property HasSourceArt2 As Boolean
	ReadOnly Property HasTFCguid As Boolean
	ReadOnly Property HasCachedPVRTCMips As Boolean
	ReadOnly Property HasSourceFilePath As Boolean
    ReadOnly Property HasUnknownIntArrayBeforeMipmaps As Boolean
    ''' <summary>
    ''' These two members are counts rather than flags, for unknown bytes after source art and after
    ''' mip maps.
    ''' </summary>
    ReadOnly Property UnknownByteCount_AfterSourceArt As Integer
	ReadOnly Property UnknownByteCount_AfterMipmaps As Integer
	ReadOnly Property HasCachedFlashMips As Boolean

    ReadOnly Property HasCachedETCMips As Boolean

    ReadOnly Property HasTFCNameAsStringWithExtension As Boolean 'Ex: BX Decl
    ReadOnly Property IsBC7StoredAsEnum22 As Boolean
    ReadOnly Property HasSizeAndFormatAsProperties As Boolean 'BX DECL CON
End Interface
End Namespace
