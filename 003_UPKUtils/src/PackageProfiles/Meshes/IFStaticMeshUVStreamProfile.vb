' UV stream header switches, plus DefaultUseFullPrecisionUVs, a value rather than a presence
' switch.
Namespace PackageProfiles.Meshes
Public Interface IFStaticMeshUVStreamProfile
    Inherits IProfile

    'UT3
    ReadOnly Property HasUseFullPrecisionUVs As Boolean

    ''' <summary>
    ''' The doubled Has reads as: the record has a HasNormals Int32.
    ''' </summary>
    ReadOnly Property HasHasNormalsInt32 As Boolean

    'BX Decl?
    ReadOnly Property HasUnknownInt32AfterHasNormals As Boolean

    'ME
    ReadOnly Property DefaultUseFullPrecisionUVs As Boolean

End Interface
End Namespace
