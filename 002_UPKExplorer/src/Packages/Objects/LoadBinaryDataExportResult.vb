' Carries loaded import data, the original property names to keep, and the chosen target name.
Imports UPK.Utils.Adapters.Objects

Namespace Packages.Objects
Public Class LoadBinaryDataExportResult
    Public Property LoadImportResult As LoadObjectImportResult
    Public Property PreservedPropertyNames As IEnumerable(Of String)
    Public Property TargetObjectName As String
End Class
End Namespace
