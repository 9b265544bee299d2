''' <summary>
''' Lists table, texture, material and mesh kinds for package scanning.
''' </summary>
Public Enum ScanPackageType
    Tables
    Textures
    Materials
    MaterialInstanceConstants
    StaticMeshes
    SkeletalMeshes
End Enum
