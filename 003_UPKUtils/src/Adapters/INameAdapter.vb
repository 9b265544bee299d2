' Wraps one UNameIndex, reports whether it is the none name or valid, and can be repointed through
' Update.
Imports UPK.Utils.Core

Namespace Adapters
    Public Interface INameAdapter
        ReadOnly Property IsNone As Boolean
        ReadOnly Property NameIndex As UNameIndex
        Function GetIsValid() As Boolean
        Sub Update(nameIndex As UNameIndex)
    End Interface
End Namespace
