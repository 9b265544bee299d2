' Declares renaming, adding, removing, deleting and restoring an export, each given as an
' IObjectExportAdapter; RenameExport takes the new name as a UNameIndex.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core

Namespace Packages
    Public Interface IObjectExportManager

        Sub RenameExport(ByVal adapter As IObjectExportAdapter, ByVal name As UNameIndex)
        Sub AddExport(ByVal adapter As IObjectExportAdapter)
        Sub RemoveExport(ByVal adapter As IObjectExportAdapter)
        Sub DeleteExport(ByVal adapter As IObjectExportAdapter)
        Sub RestoreExport(ByVal adapter As IObjectExportAdapter)

    End Interface
End Namespace
