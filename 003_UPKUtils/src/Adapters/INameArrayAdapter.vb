' A package's name table: lookup by string, adding and removing entries, and a replaceable
' INameProvider used to turn indices into strings.
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.Packages

Namespace Adapters
    Public Interface INameArrayAdapter
        ReadOnly Property Names As IEnumerable(Of String)
        ReadOnly Property NameEntries As IEnumerable(Of FNameEntry)
        ReadOnly Property NameProvider As INameProvider
        Sub AddNameEntry(entry As FNameEntry)
        Sub RemoveNameEntry(index As Integer)
        Function HasName(name As String) As Boolean
        Function GetIndex(name As String) As Integer
        Function GetUNameIndex(name As String) As UNameIndex
        Function GetNameEntryExport(index As Integer) As NameEntryExport
        ''' <summary>
        ''' SetNameProvider and the parameterless ResetNameProvider form a pair for temporarily
        ''' replacing how indices are turned into names.
        ''' </summary>
        Sub SetNameProvider(nameProvider As INameProvider)
        Sub ResetNameProvider()
    End Interface
End Namespace
