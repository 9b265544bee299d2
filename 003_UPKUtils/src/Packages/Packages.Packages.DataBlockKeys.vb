Namespace Packages
''' <summary>
''' One key per package data block: the name, import and export tables, depends data and serialized
''' data.
''' </summary>
Public Enum DataBlockKeys
    NameArray
    ImportArray
    ExportArray
    DependsData
    SerializedData
    ''' <summary>
    ''' The short names the explorer uses for the three tables.
    ''' </summary>
    Names = NameArray
    Import = ImportArray
    Export = ExportArray
End Enum
End Namespace
