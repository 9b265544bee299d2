Namespace PackageProfiles.Meshes
''' <summary>
''' Optional UV item fields.
''' </summary>
Public Interface IFStaticMeshUVItemProfile
    Inherits IProfile

    'BX Decl
    ReadOnly Property HasUnknownIntBeforeNormals As Boolean
    ''' <summary>
    ''' Position, two colors and binormals each have their own flag.
    ''' </summary>
    ReadOnly Property HasPos As Boolean
    ReadOnly Property HasColor As Boolean
    ReadOnly Property HasColor2 As Boolean

    'SoulsVertexType [HasUnknownIntBeforeNormals:0x280]
    ReadOnly Property HasBinormals As Boolean
    'BX Decl Extra FVector with Factor int16

    ReadOnly Property ForceDisableStaticNormals As Boolean
    'Do the opposite.
    ReadOnly Property ForceEnableStaticNormals As Boolean


End Interface
End Namespace
