Namespace PackageProfiles
''' <summary>
''' Optional material fields per release. Has members are presence flags, and ByteCount and
''' ArraySize members are counts.
''' </summary>
Public Interface IMaterialProfile
    Inherits IProfile

    ReadOnly Property HasLegacyMaterialExpressions As Boolean 'packages prior to midway version 145 ( 2009-02-24 )
    ReadOnly Property LegacyMaterialExpressionsExtraByteCount As Integer

    'Always -1
    ReadOnly Property LegacyMaterialExpressionTimeExtraByteCount As Integer 'packages prior to midway version 141 ( 2008-12-01 ) ex: Cliffy Mesh
    ReadOnly Property HasUnknownMaskInt32 As Boolean

    'bioshock, bioshock2
    ReadOnly Property HasMaterialExpressionWithStrings As Boolean

    'mk10, Bureau Xcom Declassifed
    ReadOnly Property HasReferencedTextures As Boolean

    ''' <summary>
    ''' Main material resource parts. The string array, reference map and params each have their own
    ''' flag.
    ''' </summary>
    ReadOnly Property HasMaterialResource As Boolean
    ReadOnly Property HasMaterialResourceStringArray As Boolean
    ReadOnly Property HasMaterialResourceReferenceMap As Boolean
    ReadOnly Property HasMaterialResourceParam1_24 As Boolean
    ''' <summary>
    ''' An element count, not a flag.
    ''' </summary>
    ReadOnly Property MaterialResourceParam2_ArraySize As Integer

    ''' <summary>
    ''' A byte count after the first resource param.
    ''' </summary>
    ReadOnly Property AfterMaterialResourceParam1_ByteCount As Integer
    ReadOnly Property HasMaterialResourceStructureUnkInt32 As Boolean

    ''' <summary>
    ''' An optional second resource, with its own reference map, params and string array flags.
    ''' </summary>
    ReadOnly Property HasOptionalMaterialResource As Boolean
    ReadOnly Property HasOptionalMaterialResourceReferenceMap As Boolean
    ReadOnly Property HasOptionalMaterialResourceParam4_24 As Boolean 'ME SOW IK
    ReadOnly Property HasOptionalMaterialResourceStringArray2 As Boolean 'ME SOW IK

    ''' <summary>
    ''' A byte count for the optional resource.
    ''' </summary>
    ReadOnly Property OptionalMaterialResourceByteCount As Integer

    ReadOnly Property HasOptionalMaterialParameters As Boolean 'BX DECL Female
    ReadOnly Property HasOptionalMaterialParametersInt32 As Boolean 'BX DECL Female
    ReadOnly Property HasOptionalMaterialParametersParam5_24 As Boolean
    ''' <summary>
    ''' An element count for the sixth param array.
    ''' </summary>
    ReadOnly Property OptionalMaterialResourceParam6_ArraySize As Integer

    ReadOnly Property OptionalMaterialParametersByteCount As Integer

    'up to bi middle earth, final release
    ReadOnly Property HasOptionalLegacyMaterialExpressions As Boolean

    'Used by BX Decl, MKX, batman
    ReadOnly Property HasOptionalReferencedTextures As Boolean

    ReadOnly Property ExtraExpressionCollectionCount As Integer 'Unknown per package
    ReadOnly Property AfterExpressionCollectionExtra2ByteCount As Integer 'Unknown per package

    ''' <summary>
    ''' Extra data size, in bytes.
    ''' </summary>
    ReadOnly Property ExtraDataSize As Integer 'Unknown per package
End Interface
End Namespace
