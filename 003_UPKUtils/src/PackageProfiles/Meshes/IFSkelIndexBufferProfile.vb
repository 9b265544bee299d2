Namespace PackageProfiles.Meshes
''' <summary>
''' Index buffer layout: index width, an item size byte and extra Int32 fields.
''' </summary>
Public Interface IFSkelIndexBufferProfile
    Inherits IProfile

    ReadOnly Property HasUnknownInt32 As Boolean
    ReadOnly Property HasItemSizeByte As Boolean

    ReadOnly Property HasIndices16 As Boolean

    ''' <summary>
    ''' Force Enable Indices32 if Indices16 Are Not Found ( ex: PS3 Packages )
    ''' </summary>
    ReadOnly Property ForceEnableIndices32 As Boolean

    'BioShock/Serialized.FByteBulkData (ITEMS: ByteCount = 0)
    ReadOnly Property Has4UnknownInt32IfItemSizeEqualsZero As Boolean
End Interface
End Namespace
