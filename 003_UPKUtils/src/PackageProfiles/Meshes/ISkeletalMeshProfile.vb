Namespace PackageProfiles.Meshes
''' <summary>
''' Optional fields of a skeletal mesh object. Each flag says whether that field is present for this
''' release.
''' </summary>
Public Interface ISkeletalMeshProfile
    Inherits IProfile

    ''' <summary>
    ''' All members are read-only Booleans, so an implementing profile fixes each answer and callers
    ''' can only query it.
    ''' </summary>
    ReadOnly Property HasUnknowIntBeforeBoneName As Boolean
    ReadOnly Property HasBounds As Boolean
    ReadOnly Property HasBoneName As Boolean
    ''' <summary>
    ''' The interface sets no link between flags, so HasConservativeBounds and HasBounds can be true
    ''' or false independently, as each implementation decides.
    ''' </summary>
    ReadOnly Property HasConservativeBounds As Boolean
    ReadOnly Property HasBoneBounds As Boolean
    ReadOnly Property HasOffset As Boolean
    ReadOnly Property HasRadius As Boolean
    ReadOnly Property HasEdgeSkeleton As Boolean
    ReadOnly Property HasUnknownInt32BeforeProperties As Boolean
    ReadOnly Property HasExtraNameAfterLods As Boolean
    ReadOnly Property HasNameArrayAfterLods As Boolean
    ReadOnly Property HasMaterials As Boolean
    ReadOnly Property HasMeshOrigin As Boolean
    ReadOnly Property HasRotOrigin As Boolean
    ReadOnly Property HasRefSkeleton As Boolean
    ReadOnly Property HasSkeletalDepth As Boolean
    ''' <summary>
    ''' HasReferenceSkeleton_MK is a separate flag beside HasRefSkeleton, and nothing here makes the
    ''' two exclusive.
    ''' </summary>
    ReadOnly Property HasReferenceSkeleton_MK As Boolean
    ReadOnly Property HasMaterialBones As Boolean
    ReadOnly Property HasUnknownObjectReferenceArrayAfterMaterials As Boolean
    ReadOnly Property HasSectionDepthBias As Boolean
End Interface
End Namespace
