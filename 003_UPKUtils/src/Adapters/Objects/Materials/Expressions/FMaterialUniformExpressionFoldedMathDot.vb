' Adds nothing to FMaterialUniformExpressionFoldedMath; it reuses the two-operand-plus-byte layout
' under its own type.
Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionFoldedMathDot
        Inherits FMaterialUniformExpressionFoldedMath

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name, adapterFactory)
        End Sub

    End Class
End Namespace
