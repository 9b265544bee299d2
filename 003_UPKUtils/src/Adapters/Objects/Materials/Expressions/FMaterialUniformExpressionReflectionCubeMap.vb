' Adds nothing to FMaterialUniformExpressionReflectionCubeMapBase; it shares that class's
' reference-plus-byte layout under its own type.
Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionReflectionCubeMap
        Inherits FMaterialUniformExpressionReflectionCubeMapBase

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name, adapterFactory)
        End Sub
    End Class
End Namespace
