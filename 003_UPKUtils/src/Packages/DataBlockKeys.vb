' Keys naming the package's five main data blocks: names, imports, exports, depends and serialized
' data.
Namespace Packages
Public Enum DataBlockKeys
    NameArray
    ImportArray
    ExportArray
    DependsData
    SerializedData
End Enum
End Namespace
