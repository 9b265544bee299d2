' Shared material interface that yields unique texture references; the material instance constant
' variant adds its name adapters and its own validation.
Namespace Adapters.Objects.Materials
    Public Interface IMaterialBaseAdapter : Inherits IObjectAdapter
        Function GetUniqueTextureReferences() As IEnumerable(Of IObjectReferenceAdapter)
    End Interface

    Public Interface IMaterialInstanceConstantAdapter : Inherits IMaterialBaseAdapter
        Function GetNameAdapters() As IEnumerable(Of INameAdapter)
        Sub ValidateReferences()
    End Interface
End Namespace
