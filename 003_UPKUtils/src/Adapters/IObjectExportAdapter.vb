' One export table entry: its identity, group, name and serialized data range, plus edits that
' rename, delete, renumber or shift it and write the changes back through a package adapter.
Imports UPK.Utils.Core
Imports UPK.Utils.Packages

Namespace Adapters
    Public Interface IObjectExportAdapter
        ReadOnly Property ObjectId As IGlobalObjectIdentifier
        ReadOnly Property Index As Integer
        ReadOnly Property Group As IObjectReferenceAdapter
        ReadOnly Property ObjectName As INameAdapter
        ReadOnly Property SerializedData As UDataBlockRange
        ReadOnly Property GroupPath As String
        ReadOnly Property ClassName As String
        ReadOnly Property ForcedExport As Boolean
        ReadOnly Property Description As String
        ReadOnly Property Value As FObjectExport
        Sub Shift(increment As Long, minOffset As Long)
        Sub Rename(nameIndex As UNameIndex)
        Sub Delete(package As IPackageAdapter)
        Sub UpdateAndSaveName(package As IPackageAdapter)
        ''' <summary>
        ''' Both shift arguments are optional, so a call that passes only the package uses an
        ''' increment of 0 and no minimum offset; in Shift, by contrast, minOffset is required and
        ''' not nullable.
        ''' </summary>
        Sub UpdateAndSaveSerializedDataOffset(package As IPackageAdapter, Optional increment As Long = 0, Optional minOffset As Long? = Nothing)
        Sub DecrementIndex()
    End Interface
End Namespace
