' Switches for optional fields inside a static mesh section, including a conditional PS3 data
' block that may be preceded or followed by an unknown string.
Namespace PackageProfiles.Meshes
Public Interface IFStaticMeshSectionProfile
    Inherits IProfile

    'Midway Ps3 Packages
    ReadOnly Property HasEnableShadowCasting As Boolean

    'BX Decl
    ReadOnly Property HasIndex As Boolean

    'BX Decl
    ReadOnly Property HasUnk30 As Boolean
    ReadOnly Property HasUnk34 As Boolean
    ReadOnly Property HasUnk38 As Boolean

    'MK10
    ReadOnly Property HasArrayOfInt32Pair As Boolean

    'MK10 ?
    ReadOnly Property HasUnknownObjectRefAfterArrayOfInt32Pair As Boolean


    ''' <summary>
    ''' The two string switches below are placed relative to this PS3 data block.
    ''' </summary>
    ReadOnly Property HasConditionalPS3StaticMeshData As Boolean

    'MK10
    ReadOnly Property HasUnknownFGuidArrayAfterF28 As Boolean

    'AN1
    ReadOnly Property HasUnknownStringBeforePS3Data As Boolean

    'AN1
    ReadOnly Property HasUnknownStringAfterPS3Data As Boolean

End Interface
End Namespace
