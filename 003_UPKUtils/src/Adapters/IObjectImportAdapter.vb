' One import table entry, exposing its package, type and object names as name adapters and its
' owner as a reference adapter.
Imports UPK.Utils.Core
Imports UPK.Utils.Packages

Namespace Adapters
    Public Interface IObjectImportAdapter
        ReadOnly Property PackageName As INameAdapter
        ReadOnly Property TypeName As INameAdapter
        ReadOnly Property Name As INameAdapter
        ReadOnly Property Owner As IObjectReferenceAdapter
        ReadOnly Property Description As String
        ReadOnly Property Value As FObjectImport
        ''' <summary>
        ''' Update takes all four parts together as raw values, not as adapters.
        ''' </summary>
        Sub Update(package As UNameIndex, type As UNameIndex, name As UNameIndex, owner As UObjectReference)
    End Interface
End Namespace
