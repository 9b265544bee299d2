' Material interface that adds a full list of object references and a reference validation step to
' the base material interface.
Namespace Adapters.Objects.Materials
    Public Interface IMaterialAdapter : Inherits IMaterialBaseAdapter
        Function GetObjectReferenceMap() As IEnumerable(Of IObjectReferenceAdapter)
        Sub ValidateReferences()
    End Interface
End Namespace
