' Minimal lookup from a numeric name index to its string; HasIndex lets callers test an index
' before calling GetName.
Imports UPK.Utils.BinaryExports

Namespace Adapters
    Public Interface INameProvider
        Function HasIndex(nameIndex As Integer) As Boolean
        Function [GetName](nameIndex As Integer) As String
    End Interface
End Namespace
