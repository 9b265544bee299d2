' Root of a package's layout description: one object that gathers the sub-profiles for the
' package's serialized structures, from the summary and compressed chunks through names, imports,
' exports, objects, textures, meshes and materials. It inherits ICompressionProfile rather than
' IProfile directly.
Namespace PackageProfiles

Public Interface IPackageProfile
    Inherits ICompressionProfile

    ReadOnly Property Id As PackageProfileId

    ReadOnly Property Summary As IPackageSummaryProfile
    ReadOnly Property FCompressedChunkDefinition As IFCompressedChunkDefinitionProfile
    ReadOnly Property FCompressedChunkHeader As IFCompressedChunkHeaderProfile
    ReadOnly Property FCompressedChunkBlock As IFCompressedChunkBlockProfile
    ReadOnly Property FNameEntry As IFNameEntryProfile
    ReadOnly Property FObjectImport As IFObjectImportProfile
    ReadOnly Property FObjectExport As IFObjectExportProfile
    ''' <summary>
    ''' Bracketed because Object is a Visual Basic keyword.
    ''' </summary>
    ReadOnly Property [Object] As IObjectProfile

    ReadOnly Property Texture2D As ITexture2DProfile
    ReadOnly Property FTexture2DMipMap As IFTexture2DMipMapProfile
    ReadOnly Property FByteBulkData As IFByteBulkDataProfile
    ReadOnly Property UNameIndex As IUNameIndexProfile
    ReadOnly Property TBulkArray As ITBulkArrayProfile

    ReadOnly Property Mesh As Meshes.IMeshProfile
    ReadOnly Property Material As IMaterialProfile
    ReadOnly Property MaterialInstanceConstant As IMaterialInstanceConstantProfile

    ''' <summary>
    ''' ITextureEncodingProfile does not inherit IProfile, so this member has no IsSupported check.
    ''' </summary>
    ReadOnly Property TextureEncoding As ITextureEncodingProfile

    ''' <summary>
    ''' Compares against another package profile; it takes IPackageProfile, not IProfile.
    ''' </summary>
    Function AreEqual(other As IPackageProfile) As Boolean
End Interface
End Namespace
