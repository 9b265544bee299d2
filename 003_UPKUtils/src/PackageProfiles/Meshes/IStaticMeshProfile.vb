' Top-level static mesh switches: bounds and body setup, extra LOD data, an internal version
' number, and which kDOP node format and triangle list appear.
Namespace PackageProfiles.Meshes
Public Interface IStaticMeshProfile
    Inherits IProfile

    ReadOnly Property HasBoundsAndBodySetup As Boolean
    ReadOnly Property HasExtraBodySetup As Boolean
    ReadOnly Property HasLegacyKDOPNodes As Boolean
    'BioshockTrue:
    ReadOnly Property HasNameArrayIfInternalVersionAbove16 As Boolean

    ReadOnly Property HasExtraLod As Boolean

    ReadOnly Property HasExtraLodIntArray As Boolean

    ReadOnly Property HasExtraLodFStaticMeshUnk5Array As Boolean
    ReadOnly Property HasUnknownIntBeforeLods As Boolean

    ReadOnly Property HasInternalVersion As Boolean

    ''' <summary>
    ''' Alternative node formats named next to HasLegacyKDOPNodes.
    ''' </summary>
    ReadOnly Property HaskDOPNodesMK As Boolean
    ReadOnly Property HaskDOPNodesBioshock As Boolean
    ReadOnly Property HasKDOPTriangles As Boolean
End Interface
End Namespace
