Namespace PackageProfiles
''' <summary>
''' Export table entry layout per release. Has members are presence flags, and ByteCount members are
''' byte counts.
''' </summary>
Public Interface IFObjectExportProfile
    Inherits IProfile

    ReadOnly Property HasArchetypeReference As Boolean
    ReadOnly Property UnknownByteCount_AfterArchetypeReference As Integer
    ''' <summary>
    ''' When set, object flags are 64-bit.
    ''' </summary>
    ReadOnly Property HasObjectFlags64 As Boolean

    ''' <summary>
    ''' Mortal Kombat X 
    ''' </summary>
    ReadOnly Property HasComponentMap As Boolean 'Mortal Kombat X (Name Index, Int32)

    ReadOnly Property HasExportFlags As Boolean

    '[Mafia2,XCOM Declassified Int16], Mass Effect Andromeda Byte
    ReadOnly Property HasExportFlags2 As Boolean
    ReadOnly Property HasExportFlags2AsByte As Boolean

    ''' <summary>
    ''' Mass Effect: 1 (BioTlkFileSet)
    ''' </summary>
    ReadOnly Property HasGuidAfterFlags As Boolean

	ReadOnly Property HasNetObjectCount As Boolean
    'Only BianshockInfinite:Linux:I did the proper check to enable the parser to export in a editable format compatible with international languages lang=Alt
    'this species includes engineVersion, so feel free to investigate how much other engine versions already have a guid in each object entry in order to edit the bi.xdelta patch files properly.
	ReadOnly Property HasGuid As Boolean 'Bureau: XCOM Declassified
    ReadOnly Property UnknownByteCount_AfterGuid As Integer

    ''' <summary>
    ''' Legacy serial offset layout, with an extra Int32 after it when export flag 8 is set.
    ''' </summary>
    ReadOnly Property HasLegacySerialOffset As Boolean
	ReadOnly Property UnknownByteCount_AfterSerialOffset As Integer
	ReadOnly Property HasUnknownInt32IfExportFlag8_AfterSerialOffset As Boolean

    ''' <summary>
    ''' When set, the parent class comes right after the object name, which changes the field order.
    ''' </summary>
    ReadOnly Property IsParentClassAfterObjectName As Boolean


    ReadOnly Property HasMainPackageName As Boolean

    '[Mafia 3 (1553)]
    ReadOnly Property HasSerialDataOffset64 As Boolean

End Interface
End Namespace
